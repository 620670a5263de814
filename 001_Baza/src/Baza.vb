' Loads a fixed-width exchange-rate list into the local SQLite Tecaj table, builds a quantity
' journal for one item over a date range, and serves filtered, sorted pages of
' kGlavna.TablaArtikli. AutoTecajna takes the list text in its constructor. ProcitajTecaj reads
' the header date and passes each following line to ProcitajRedak, which fills an in-memory table.
' UBazu then stores every rate not already saved for that currency and date. UslugaDnevnik refills
' its Tablica through Popuni when the item or a date changes, placing the period's document rows
' between a carry-forward row and a total row.
Option Compare Text

Imports System.ComponentModel

Public Class AutoTecajna
    ''' <summary>
    ''' Raw list text split on carriage returns: the first line is a header carrying the date, and
    ''' each later line holds one currency.
    ''' </summary>
    Private StrTecaj As String
    Private _Tablica As DataTable
    ''' <summary>
    ''' Set once from the header and used as the date for every row UBazu writes.
    ''' </summary>
    Private datumPrimjene As Date
    Public Sub New(m_str_tecaj As String)
        StrTecaj = m_str_tecaj
        InicijalizirajTablicu()
    End Sub
    ''' <summary>
    ''' ID holds the currency's ID from kGlavna.TablicaValute, not the three-letter code from the
    ''' list.
    ''' </summary>
    Private Function InicijalizirajTablicu() As Byte
        _Tablica = New DataTable("Tecaj")
        With _Tablica.Columns
            .Add("ID", GetType(Integer))
            .Add("Jedinica", GetType(Decimal))
            .Add("Iznos", GetType(Decimal))
        End With
    End Function
    Private Function ProcitajRedak(Ulaz As String) As Byte
        ' The currency code at offsets 4 to 6 is matched against the Sifra column. A line is kept
        ' only when exactly one currency matches, so unknown or ambiguous codes are dropped
        ' without notice.
        Dim m_sifra_valute As String = Ulaz.Substring(4, 3)
        Dim Rd() As DataRow = kGlavna.TablicaValute.Select("Sifra = '" & m_sifra_valute & "'")
        If Rd.Length = 1 Then
            Dim IDValuta As Integer = Rd(0).Item("ID")
            ' The unit is read at offsets 7 to 9 and the rate at offsets 25 to 39. The list writes
            ' the rate with a decimal comma, so it is read as Croatian whatever the machine's culture.
            Dim jedinica As Integer = Ulaz.Substring(7, 3)
            Dim iznos As Decimal = Decimal.Parse(Ulaz.Substring(25, 15), Globalization.CultureInfo.GetCultureInfo("hr-HR"))
            _Tablica.Rows.Add(IDValuta, jedinica, iznos)
        End If
    End Function
    Public Function ProcitajTecaj() As Byte
        If StrTecaj.Length > 0 Then
            Try
                ' TrimEnd drops a trailing line break, which would otherwise produce an empty last
                ' line; Substring on that line would throw and abort the whole read.
                Dim kor() As String = StrTecaj.TrimEnd.Split(Chr(13))
                ' Parsing starts only when there is a header plus at least one line and the header
                ' is exactly 21 characters long; otherwise nothing is read or stored.
                If kor.Length > 1 AndAlso kor(0).Length = 21 Then
                    ' The date sits in day-month-year order at offsets 11-12, 13-14 and 15-18. An
                    ' impossible date makes the Date constructor throw, and the Catch below
                    ' swallows it, so nothing is saved.
                    Dim dan As Integer = kor(0).Substring(11, 2)
                    Dim mjesec As Integer = kor(0).Substring(13, 2)
                    Dim godina As Integer = kor(0).Substring(15, 4)
                    datumPrimjene = New Date(godina, mjesec, dan)
                    ' Every line runs inside the one Try, so a single malformed line stops the
                    ' remaining lines and also skips UBazu.
                    For x As Integer = 1 To kor.Length - 1
                        ProcitajRedak(kor(x))
                    Next
                    ' The database is opened only when at least one line matched a known currency.
                    If _Tablica.Rows.Count > 0 Then
                        UBazu()
                    End If
                End If
            Catch ex As Exception

            End Try
        End If
    End Function
    Private Function UBazu() As Byte
        Using bazaLokalno = New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                bazaLokalno.Open()
                Dim CMD As New SQLite.SQLiteCommand(String.Empty, bazaLokalno)
                For x As Integer = 0 To _Tablica.Rows.Count - 1
                    ' MAX over no rows still returns one row holding NULL, so "already stored" is
                    ' detected by tmp not being DBNull rather than by tmp being Nothing.
                    CMD.CommandText = "SELECT MAX(ID) FROM Tecaj WHERE IDValuta=@IDValuta AND Datum = @Datum"
                    With CMD.Parameters
                        .Clear()
                        .AddWithValue("@IDValuta", _Tablica.Rows(x).Item("ID"))
                        .AddWithValue("@Datum", datumPrimjene)
                    End With
                    Dim tmp As Object = CMD.ExecuteScalar
                    Dim ima As Boolean
                    If tmp IsNot Nothing AndAlso tmp.Equals(DBNull.Value) = False Then
                        ima = True
                    Else
                        ima = False
                    End If
                    ' Inserting only missing (currency, date) pairs means reading the same list
                    ' twice adds nothing the second time.
                    If ima = False Then
                        CMD.CommandText = "INSERT INTO Tecaj (IDValuta, Datum, Jedinica, Iznos) VALUES (@IDValuta, @Datum, @Jedinica, @Iznos)"
                        With CMD.Parameters
                            .Clear()
                            .AddWithValue("@IDValuta", _Tablica.Rows(x).Item("ID"))
                            .AddWithValue("@Datum", datumPrimjene.Date)
                            .AddWithValue("@Jedinica", _Tablica.Rows(x).Item("Jedinica"))
                            .AddWithValue("@Iznos", _Tablica.Rows(x).Item("Iznos"))
                        End With
                        ' Each insert runs without a transaction, so if a later row fails, earlier
                        ' inserts stay in the table and the error is swallowed.
                        CMD.ExecuteNonQuery()
                    End If
                Next
            Catch ex As Exception
            Finally
                bazaLokalno.Close()
                bazaLokalno.Dispose()
            End Try
        End Using
    End Function
End Class
''' <summary>
''' Exposes a journal table for data binding and raises PropertyChanged for Tablica, DatumOd and
''' DatumDo.
''' </summary>
Public Class UslugaDnevnik
    Implements INotifyPropertyChanged
    Public Property Tablica() As DataTable
        Get
            Return _Tablica
        End Get
        Set(value As DataTable)
            _Tablica = value
            NotifyPropertyChanged("Tablica")
        End Set
    End Property
    Private _Tablica As DataTable
    Public Property DatumOd() As DateTime
        Get
            Return _DatumOd
        End Get
        Set(value As DateTime)
            _DatumOd = value
            NotifyPropertyChanged("DatumOd")
            ' While Popuni is running, Popunjavam is True, so a date assigned during a refill does
            ' not start a nested refill.
            If Popunjavam = False Then
                Popuni()
            End If
        End Set
    End Property
    Private _DatumOd As Date
    Public Property DatumDo() As DateTime
        Get
            Return _DatumDo
        End Get
        Set(value As DateTime)
            _DatumDo = value
            NotifyPropertyChanged("DatumDo")
            If Popunjavam = False Then
                Popuni()
            End If
        End Set
    End Property
    Private _DatumDo As Date
    Public Property IDUsluga() As Integer
        Get
            Return _IDUsluga
        End Get
        Set(value As Integer)
            _IDUsluga = value
            NotifyPropertyChanged("IDUsluga")
            ' Unlike the date setters, changing the item always refills, even while a refill is
            ' running.
            Popuni()
        End Set
    End Property
    Private _IDUsluga As Integer = -1
    Private Property Popunjavam() As Boolean
        Get
            Return _Popunjavam
        End Get
        Set(value As Boolean)
            _Popunjavam = value
        End Set
    End Property
    Private _Popunjavam As Boolean
    ''' <summary>
    ''' Clears the table, then adds a carry-forward row, one row per document in the period and a
    ''' total row. Errors are shown in a message box and leave whatever rows were added before the
    ''' error.
    ''' </summary>
    Public Function Popuni() As Byte
        Using bazaLokalno As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try 'try.catch.finally
                RemoveHandler Tablica.RowChanged, AddressOf Tabla_RowChanged
                _Popunjavam = True
                ' The start is moved to midnight and the end to 23:59:59, so BETWEEN covers the
                ' whole last day whatever time the properties carry.
                Dim dt_od As New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0)
                Dim dt_do As New Date(_DatumDo.Year, _DatumDo.Month, _DatumDo.Day, 23, 59, 59)
                _Tablica.Rows.Clear()
                bazaLokalno.Open()
                ' Sums counted quantities dated before the period to give the opening balance.
                Dim SQLQuery As String = "SELECT SUM(Kolicina) FROM UslugaDnevnik WHERE IDArtikal = @IDArtikal AND Broji = 1 AND Datum < @DatumOd"
                Dim CMD As New SQLite.SQLiteCommand(SQLQuery, bazaLokalno)
                CMD.Parameters.AddWithValue("@IDArtikal", _IDUsluga)
                CMD.Parameters.AddWithValue("@DatumOd", dt_od)
                CMD.Parameters.AddWithValue("@DatumDo", dt_do)
                Dim tmp As Object = CMD.ExecuteScalar
                Dim Red As DataRow = Nothing
                Dim Uk As Decimal
                ' SUM returns NULL when no earlier counted rows exist. In that case no DONOS row
                ' is added and the running total Uk starts at 0.
                If tmp IsNot Nothing AndAlso tmp.Equals(DBNull.Value) = False Then
                    Red = _Tablica.NewRow
                    Red.Item("Kolicina") = tmp
                    Red.Item("ABSKolicina") = Red.Item("Kolicina")
                    Red.Item("Broji") = 1
                    Red.Item("Naziv") = "DONOS "
                    Red.Item("Predznak") = "="
                    _Tablica.Rows.Add(Red)
                    Uk = Red.Item("Kolicina")
                End If
                SQLQuery = "SELECT * FROM UslugaDnevnik WHERE IDArtikal = @IDArtikal AND Datum BETWEEN @DatumOd AND @DatumDo ORDER BY Datum"
                CMD.CommandText = SQLQuery
                ' CloseConnection closes the connection together with the reader at .Close below.
                Dim RD As SQLite.SQLiteDataReader = CMD.ExecuteReader(CommandBehavior.CloseConnection)
                With RD
                    Do While .Read
                        Red = _Tablica.NewRow
                        ' Copies the reader's columns by position, all except the last two, into
                        ' the table's leading columns, so the column order of UslugaDnevnik has to
                        ' match inicijalizirajTablice.
                        For x As Integer = 0 To .FieldCount - 3
                            Red.Item(x) = .Item(x)
                        Next
                        Red.Item("Broji") = RD("Broji")
                        ' Only counted rows (Broji 1) add to the total and get "-". With an
                        ' opening 10 and counted rows of 3 and 2, the UKUPNO row shows 15.
                        If Red.Item("Broji").ToString = "1" Then
                            Red.Item("Predznak") = "-"
                            Uk += CDec(Red.Item("Kolicina"))
                        End If
                        Dim Opis As String
                        Select Case CInt(Red("VrstaDokumenta"))
                            ' An offer keeps its quantity in the total when counted, but its sign
                            ' is blanked. A document type not listed leaves Opis empty, so only
                            ' the number follows.
                            Case 0
                                Opis = "Ponuda kupcu br.  "
                                Red.Item("Predznak") = String.Empty
                            Case 1
                                Opis = "Račun br.  "
                            Case 2
                                Opis = "Račun (maloprodaja) br.  "
                            Case 3
                                Opis = "Otpremnica br.  "
                            Case 4
                                Opis = "Otpremnica (maloprodaja) br.  "
                        End Select
                        ' The number is formatted by the company-wide numbering mode.
                        Select Case bOpcijeTvrtka.NumeriranjeRacuna
                            Case 0
                                ' "00#" pads to at least three digits, so Broj 7 shows as "007"
                                ' and 1234 stays "1234", followed by "/" and the four-digit year.
                                Opis &= Format(.Item("Broj"), "00#") & "/" & Format(.Item("Datum"), "yyyy")
                            Case 1
                                ' Four-digit year, a dash, two-digit month, then the padded
                                ' number, with no separator before the number.
                                Opis &= Format(.Item("Datum"), "yyyy") & "-" & Format(.Item("Datum"), "MM") & Format(.Item("Broj"), "00#")
                            Case 2
                                ' An empty custom template falls back to the mode 0 layout.
                                If bOpcijeTvrtka.NumeriranjeCustomString.Length > 0 Then
                                    Dim Rac As String
                                    Rac = bOpcijeTvrtka.NumeriranjeCustomString
                                    ' Each tag is replaced independently. "<G>" never occurs
                                    ' inside "<GG>", so the order of these replacements does not
                                    ' matter.
                                    Rac = Rac.Replace("<G>", Format(.Item("Datum"), "%y"))
                                    Rac = Rac.Replace("<GG>", Format(.Item("Datum"), "yy"))
                                    Rac = Rac.Replace("<GGG>", Format(.Item("Datum"), "yyy"))
                                    Rac = Rac.Replace("<GGGG>", Format(.Item("Datum"), "yyyy"))
                                    Rac = Rac.Replace("<M>", Format(.Item("Datum"), "%M"))
                                    Rac = Rac.Replace("<MM>", Format(.Item("Datum"), "MM"))
                                    Rac = Rac.Replace("<MMM>", Format(.Item("Datum"), "MMM"))
                                    Rac = Rac.Replace("<MMMM>", Format(.Item("Datum"), "MMMM"))
                                    Rac = Rac.Replace("<D>", Format(.Item("Datum"), "%d"))
                                    Rac = Rac.Replace("<DD>", Format(.Item("Datum"), "dd"))
                                    Rac = Rac.Replace("<DDD>", Format(.Item("Datum"), "ddd"))
                                    Rac = Rac.Replace("<DDDD>", Format(.Item("Datum"), "dddd"))
                                    ' A single B inserts the number unpadded.
                                    Rac = Rac.Replace("<B>", .Item("Broj").ToString)
                                    ' Tags of two or more B's are filled here. x B's plus one
                                    ' give x zeros plus "#", so <BBB> turns Broj 7 into 007. The
                                    ' loop bound depends on the current string length.
                                    For x As Integer = 1 To Rac.Length - 1
                                        Dim Tr As String = "<"
                                        For y As Integer = 0 To x
                                            Tr &= "B"
                                        Next
                                        Tr &= ">"
                                        Dim Zam As String = String.Empty
                                        For y As Integer = 0 To x - 1
                                            Zam &= "0"
                                        Next
                                        Zam &= "#"
                                        Rac = Rac.Replace(Tr, Format(.Item("Broj"), Zam))
                                    Next
                                    Opis &= Rac
                                Else
                                    Opis &= Format(.Item("Broj"), "00#") & "/" & Format(.Item("Datum"), "yyyy")
                                End If
                        End Select
                        ' The partner name goes on a second line under the document label only
                        ' when it is not empty.
                        If .Item("PartnerNaziv").ToString.Length > 0 Then
                            Red.Item("Naziv") = Opis & vbNewLine & .Item("PartnerNaziv").ToString
                        Else
                            Red.Item("Naziv") = Opis
                        End If
                        Red.Item("ABSKolicina") = Red.Item("Kolicina")
                        _Tablica.Rows.Add(Red)
                    Loop
                    .Close()
                End With
                ' The total row is added whenever any row exists, including the DONOS row alone.
                ' Uk equals the opening balance plus the counted quantities of the period.
                If _Tablica.Rows.Count > 0 Then
                    Red = _Tablica.NewRow
                    Red.Item("Kolicina") = Uk
                    Red.Item("ABSKolicina") = Red.Item("Kolicina")
                    Red.Item("Broji") = 1
                    Red.Item("Naziv") = "UKUPNO "
                    Red.Item("Predznak") = "="
                    _Tablica.Rows.Add(Red)
                End If
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally

                bazaLokalno.Close()
                ' Cleared in Finally so that, after an error, later date changes can still trigger
                ' a refill.
                _Popunjavam = False
            End Try
            Tabla_RowChanged(Nothing, Nothing)
        End Using
    End Function
    Private Function inicijalizirajTablice() As Byte
        ' The first six columns follow the order of the UslugaDnevnik columns copied by position
        ' in Popuni. Broji, Naziv, Predznak and ABSKolicina are filled by name.
        _Tablica = New DataTable("Dokumenti")
        With _Tablica.Columns
            .Add("ID", GetType(Integer))
            .Add("Datum", GetType(Date))
            .Add("Broj", GetType(Integer))
            .Add("Kolicina", GetType(Decimal))
            .Add("VrstaDokumenta", GetType(Integer))
            .Add("PartnerNaziv", GetType(String))
            .Add("Broji", GetType(Integer))
            .Add("Naziv", GetType(String))
            .Add("Predznak", GetType(String))
            .Add("ABSKolicina", GetType(Decimal))
        End With

    End Function
    Private Sub Tabla_RowChanged(sender As Object, e As DataRowChangeEventArgs)

    End Sub
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub
    Sub New()
        ' Backing fields are set directly so no refill runs before the table exists. The default
        ' range runs from 1 January of the current year up to now.
        _DatumOd = New Date(Now.Year, 1, 1, 0, 0, 0)
        _DatumDo = Now
        inicijalizirajTablice()
    End Sub
End Class
Public Class ArtikliDataPageRetriver
    Implements IDataPageRetriever

    ' Returns the RowCount
    Public ReadOnly Property RowCount As Integer
        Get
            Return rowCountValue
        End Get
    End Property

    ' Private state variable for storing the RowCount
    Private rowCountValue As Integer = -1

    ' Supplies a page of data
    Public Function SupplyPageOfData(ByVal lowerPageBoundary As Integer, ByVal rowsPerPage As Integer, ByVal sortColumn As String, ByVal filterString As String) As DataTable Implements IDataPageRetriever.SupplyPageOfData
        ' Clone copies only the schema, so each page comes back as a new table holding just the
        ' imported rows.
        Dim m_tablica As DataTable = kGlavna.TablaArtikli.Clone
        Dim Redci_sort() = kGlavna.TablaArtikli.Select(filterString, sortColumn)
        ' The upper bound is clamped to the match count: with 45 matches, boundary 40 and 20 rows
        ' per page, rows 40 to 44 are returned. A boundary past the end returns an empty table.
        For x = lowerPageBoundary To Math.Min(lowerPageBoundary + rowsPerPage, Redci_sort.Length) - 1
            m_tablica.ImportRow(Redci_sort(x))
        Next

        Return m_tablica

    End Function

    ' Private variable for storing the columns
    Private columnsValue As DataColumnCollection

End Class
