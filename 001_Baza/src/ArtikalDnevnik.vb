' Builds a stock ledger for one article in an in-memory DataTable, read from the local SQLite
' table ArtikalDnevnikNovi for a date range. Setting DatumOd, DatumDo or IDArtikal raises
' PropertyChanged and then calls Popuni. Popuni clears the table and adds an opening-balance row.
' It then appends one row per journal entry in the range while keeping a running quantity, and
' ends with a total row. _Popunjavam is True while Popuni runs, so the date setters skip refilling
' during a fill; the IDArtikal setter has no such check. Option Compare Text makes = comparisons
' between strings in this file case-insensitive.
Option Compare Text
Imports System.Data.SQLite

Public Class ArtikalDnevnik
    Implements System.ComponentModel.INotifyPropertyChanged

#Region "Properties"
    ''' <summary>
    ''' Holds the ledger. The constructor creates it with its columns, and Popuni clears and refills
    ''' this same instance, so anything bound to Tablica sees the new rows without a new table being
    ''' assigned.
    ''' </summary>
    Private _Tablica As DataTable
    Private _DatumOd As Date
    Private _DatumDo As Date
    ''' <summary>
    ''' Starts at -1 so the object has an article ID before one is set. Popuni concatenates the
    ''' value into every query. When no rows carry the ID, a fill yields just a POČETNO STANJE row
    ''' and an UKUPNO row, both 0.
    ''' </summary>
    Private _IDArtikal As Integer = -1
    ''' <summary>
    ''' True only between the start of Popuni and its Finally block. The date setters read it so
    ''' that a change made during a fill does not start a second, nested fill.
    ''' </summary>
    Private _Popunjavam As Boolean


    ''' <summary>
    ''' Assigning a new table does not refill it. A replacement must have the columns Popuni writes
    ''' by name, and its leading columns must follow the reader's column order, because Popuni
    ''' copies those by position.
    ''' </summary>
    Public Property Tablica() As DataTable
        Get
            Return _Tablica
        End Get
        Set(ByVal Value As DataTable)
            _Tablica = Value
            Me.NotifyPropertyChanged("Tablica")
        End Set
    End Property

    Public Property DatumOd() As Date
        Get
            Return _DatumOd
        End Get
        Set(ByVal Value As Date)
            _DatumOd = Value
            Me.NotifyPropertyChanged("DatumOd")
            ' Refills at once unless a fill is running, so setting both dates runs Popuni twice,
            ' the first time with the old DatumDo.
            If Not (Me.Popunjavam = True) Then Popuni()
        End Set
    End Property

    Public Property DatumDo() As Date
        Get
            Return _DatumDo
        End Get
        Set(ByVal Value As Date)
            _DatumDo = Value
            Me.NotifyPropertyChanged("DatumDo")
            If Not (Me.Popunjavam = True) Then Popuni()
        End Set
    End Property

    Public Property IDArtikal() As Integer
        Get
            Return _IDArtikal
        End Get
        Set(ByVal Value As Integer)
            _IDArtikal = Value
            Me.NotifyPropertyChanged("IDArtikal")
            ' Always refills, with no check of the Popunjavam flag.
            Popuni()
        End Set
    End Property

    Private Property Popunjavam() As Boolean
        Get
            Return _Popunjavam
        End Get
        Set(ByVal Value As Boolean)
            _Popunjavam = Value
        End Set
    End Property
#End Region

#Region "Functions/Subs"
    ''' <summary>
    ''' Returns 0 on every path, because nothing is assigned to the function result; its work is the
    ''' refill of _Tablica. The queries run in order: find the latest Broji = 2 entry before the
    ''' range, compute the opening balance from it or from Artikli.PocetnoStanje, read the entries
    ''' in the range, then add a total row.
    ''' </summary>
    Public Function Popuni() As Byte
        Using bazaLokalno As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                ' RemoveHandler does nothing when the handler is not attached, so calling it on
                ' every fill raises no error.
                RemoveHandler Tablica.RowChanged, AddressOf Tabla_RowChanged
                _Popunjavam = True
                ' Widens the range to whole days, from 00:00:00 on DatumOd to 23:59:59 on DatumDo.
                ' A DatumDo of 14:30 therefore still lets the BETWEEN query include entries later
                ' that day.
                Dim noviDatumOd As New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0)
                Dim noviDatumDo As New Date(_DatumDo.Year, _DatumDo.Month, _DatumDo.Day, 23, 59, 59)


                'Izbrojaj sve zatvorene inventure
                Dim KorisniDatum As Boolean = False
                ' Running quantity. It starts as the balance before the range, grows with each
                ' Broji = 1 entry and is replaced by each Broji = 2 entry; its final value becomes
                ' the UKUPNO row.
                Dim brojacIzvora As Decimal = 0

                Dim red As DataRow = Nothing


                ' Cleared before any query, so if a later step throws, the table keeps only the
                ' rows added up to that point.
                _Tablica.Rows.Clear()
                bazaLokalno.Open()

                ' Looks for the latest Broji = 2 entry dated before the range start. In the read
                ' loop such entries replace the running quantity instead of adding to it, so the
                ' latest one is the base for the opening balance.
                Dim sSQL As String = "SELECT ID FROM ArtikalDnevnikNovi WHERE IDArtikal = " + _IDArtikal.ToString + " AND Broji = 2 AND Datum < @DatumOd order by Datum DESC LIMIT 1 "
                Dim SQLCmd As New SQLiteCommand(sSQL, bazaLokalno)
                SQLCmd.Parameters.AddWithValue("@DatumOd", noviDatumOd)
                ' @DatumDo is bound now because SQLCmd is reused for every later query. The
                ' parameters stay attached when only CommandText changes, and the range query
                ' below needs both of them.
                SQLCmd.Parameters.AddWithValue("@DatumDo", noviDatumDo)

                Dim vrijednost = SQLCmd.ExecuteScalar
                ' Nothing means no matching row and DBNull means a NULL column. Both count as
                ' absent, here and in the checks below.
                If Not vrijednost Is Nothing AndAlso Not vrijednost.Equals(DBNull.Value) Then
                    KorisniDatum = True
                    'Postoji korisni datum inventure
                    sSQL = "SELECT Kolicina FROM ArtikalDnevnikNovi WHERE IDArtikal = " + _IDArtikal.ToString + " AND Broji = 2 AND Datum < @DatumOd order by Datum DESC LIMIT 1 "
                    ' Same filter, now reading Kolicina, which becomes the starting balance.
                    SQLCmd.CommandText = sSQL
                    vrijednost = SQLCmd.ExecuteScalar
                    If Not vrijednost Is Nothing AndAlso Not vrijednost.Equals(DBNull.Value) Then
                        brojacIzvora = CDec(vrijednost)
                    End If
                    'Dodaj količine ulaza
                    sSQL = "SELECT SUM(Kolicina) FROM ArtikalDnevnikNovi WHERE IDArtikal = " + _IDArtikal.ToString + " AND Broji = 1 AND Datum < @DatumOd AND Datum > " &
                        "(SELECT Datum FROM ArtikalDnevnikNovi WHERE IDArtikal = " + _IDArtikal.ToString + " AND Broji = 2 AND Datum < @DatumOd order by Datum DESC LIMIT 1 )"

                Else
                    KorisniDatum = False
                    ' With no earlier Broji = 2 entry, the base is the article's PocetnoStanje.
                    ' IFNULL turns NULL into 0, and a missing article row leaves brojacIzvora at
                    ' 0.
                    sSQL = "SELECT IFNULL(PocetnoStanje,0) FROM Artikli WHERE ID = " + _IDArtikal.ToString
                    SQLCmd.CommandText = sSQL
                    vrijednost = SQLCmd.ExecuteScalar
                    If Not vrijednost Is Nothing AndAlso Not vrijednost.Equals(DBNull.Value) Then
                        brojacIzvora = CDec(vrijednost)
                    End If
                    'Dodaj količine ulaza
                    sSQL = "SELECT MIN(Datum) FROM ArtikalDnevnikNovi WHERE IDArtikal = " + _IDArtikal.ToString
                    SQLCmd.CommandText = sSQL
                    vrijednost = SQLCmd.ExecuteScalar
                    If Not vrijednost Is Nothing AndAlso Not vrijednost.Equals(DBNull.Value) Then
                        Dim d As Date = CDate(vrijednost)
                    End If
                    sSQL = "SELECT SUM(Kolicina) FROM ArtikalDnevnikNovi WHERE IDArtikal = " + _IDArtikal.ToString + " AND Broji = 1 AND Datum < @DatumOd"
                End If
                ' Runs the SUM built in the chosen branch. With a base entry, it adds the Broji =
                ' 1 quantities dated after the latest earlier Broji = 2 entry and before the
                ' range; otherwise it adds all Broji = 1 quantities before the range. Example: a
                ' Broji = 2 entry of 100 followed by entries of 20 and -5 gives a DONOS row of
                ' 115.
                SQLCmd.CommandText = sSQL
                vrijednost = SQLCmd.ExecuteScalar
                ' SUM yields NULL when no row matches, so the DONOS row appears only when earlier
                ' Broji = 1 quantities exist. Otherwise the row is POČETNO STANJE and carries just
                ' the base value.
                If Not vrijednost Is Nothing AndAlso Not vrijednost.Equals(DBNull.Value) Then
                    red = _Tablica.NewRow
                    If KorisniDatum Then
                        red("Kolicina") = brojacIzvora + CDec(vrijednost)
                    Else
                        red("Kolicina") = brojacIzvora + CDec(vrijednost)
                    End If
                    red("ABSKolicina") = red("Kolicina")
                    red("Broji") = 1
                    ' Prvi marks the row kind for users of the table: 1 for the opening row, 0 for
                    ' each entry, 2 for the closing total.
                    red("Prvi") = 1
                    red("Naziv") = "DONOS "
                    red("Predznak") = "="
                    _Tablica.Rows.Add(red)
                    ' Reads the stored value back so the loop below continues from the opening
                    ' balance.
                    brojacIzvora = CDec(red("Kolicina"))
                Else
                    'Po želji ubaci inicijalno
                    red = _Tablica.NewRow
                    red("Kolicina") = brojacIzvora
                    red("ABSKolicina") = red("Kolicina")
                    red("Broji") = 1
                    red("Prvi") = 1
                    red("Naziv") = "POČETNO STANJE "
                    red("Predznak") = "="
                    _Tablica.Rows.Add(red)
                    brojacIzvora = CDec(red("Kolicina"))
                End If


                sSQL = "SELECT * FROM ArtikalDnevnikNovi WHERE IDArtikal = " + _IDArtikal.ToString +
                    " AND Datum BETWEEN @DatumOd AND @DatumDo ORDER BY Datum"


                SQLCmd.CommandText = sSQL
                ' CloseConnection makes .Close on the reader also close bazaLokalno. The Finally
                ' block closes it on the error path.
                Dim SQLreader As SQLiteDataReader = SQLCmd.ExecuteReader(CommandBehavior.CloseConnection)
                Dim sBroj As String = String.Empty
                With SQLreader
                    Do While .Read
                        red = _Tablica.NewRow
                        ' Copies by position every result column except the last two into the
                        ' table's leading columns, so the result column order must match the order
                        ' set in inicijalizirajTablice. With 8 result columns, positions 0 to 5
                        ' are copied. Broji is then set by name.
                        For i As Integer = 0 To .FieldCount - 3
                            red(i) = .Item(i)
                        Next i
                        red("Broji") = .Item("Broji")

                        'Popuni količine ulaza
                        If red("Broji").ToString = "1" Then
                            ' Only Broji = 1 entries move the balance, by their signed quantity.
                            ' Rows with other Broji values are listed but leave the balance
                            ' unchanged.
                            brojacIzvora += CDec(red("Kolicina"))
                        ElseIf red("Broji").ToString = "2" Then
                            'Inventura, izbroji i ne upisuj razliku
                            red("ABSKolicina") = red("Kolicina")
                            ' For a Broji = 2 entry, ABSKolicina keeps the signed quantity, so the
                            ' Math.Abs step below skips it. The balance is set to the counted
                            ' quantity rather than adjusted.
                            brojacIzvora = CDec(red("Kolicina"))
                        End If
                        ' Picks the label prefix and the sign shown. Kinds 1 to 4 and 9 get '-',
                        ' and kinds 5, 7 and 8 get '+', in both cases only for Broji = 1 rows.
                        ' Kinds 0 and 6 get an empty sign and kind 10 gets '='.
                        Select Case CInt(red("VrstaDokumenta"))
                            Case 0
                                sBroj = "Ponuda kupcu br.  "
                                red("Predznak") = ""
                            Case 1
                                sBroj = "Račun br.  "
                                If red("Broji").ToString = "1" Then red("Predznak") = "-"
                            Case 2
                                sBroj = "Račun (maloprodaja) br.  "
                                If red("Broji").ToString = "1" Then red("Predznak") = "-"
                            Case 3
                                sBroj = "Otpremnica br.  "
                                If red("Broji").ToString = "1" Then red("Predznak") = "-"
                            Case 4
                                sBroj = "Otpremnica (maloprodaja) br.  "
                                If red("Broji").ToString = "1" Then red("Predznak") = "-"
                            Case 5
                                sBroj = "Povratnica kupca br.  "
                                If red("Broji").ToString = "1" Then red("Predznak") = "+"
                            Case 6
                                sBroj = "Narudžbenica br.  "
                                red("Predznak") = ""
                            Case 7
                                sBroj = "Dostavnica dobavljača br.  "
                                If red("Broji").ToString = "1" Then red("Predznak") = "+"
                            Case 8
                                sBroj = "Ulazni račun br.  "
                                If red("Broji").ToString = "1" Then red("Predznak") = "+"
                            Case 9
                                sBroj = "Povratnica dobavljaču br.  "
                                If red("Broji").ToString = "1" Then red("Predznak") = "-"
                            Case 10
                                sBroj = "Popis robe br.  "
                                red("Predznak") = "="
                            Case 11
                        End Select
                        ' Kinds 0 to 2 follow the company numbering setting. Every other kind uses
                        ' the fixed form, where '00#' pads to three digits, so Broj 7 becomes 007
                        ' followed by / and the four-digit year.
                        If CInt(red("VrstaDokumenta")) < 3 Then
                            Select Case bOpcijeTvrtka.NumeriranjeRacuna
                                Case 0
                                    sBroj = sBroj + (Format(.Item("Broj"), "00#") & "/" & Format(.Item("Datum"), "yyyy"))
                                Case 1
                                    ' Gives the year, a dash, the two-digit month and the padded
                                    ' number with no separator; for example, Broj 7 in March gives
                                    ' the year followed by -03007.
                                    sBroj = sBroj + (Format(.Item("Datum"), "yyyy") & "-" & Format(.Item("Datum"), "MM") & Format(.Item("Broj"), "00#"))
                                Case 2
                                    If bOpcijeTvrtka.NumeriranjeCustomString.Length > 0 Then
                                        Dim SQLCustomString As String = bOpcijeTvrtka.NumeriranjeCustomString
                                        ' Tags are matched with their brackets, so <G> never
                                        ' matches inside <GG> and the order of these replacements
                                        ' does not matter. Single-letter patterns carry a % prefix
                                        ' so Format reads them as custom specifiers (short year,
                                        ' or month or day without padding) rather than as standard
                                        ' date patterns.
                                        SQLCustomString = SQLCustomString.Replace("<G>", Format(.Item("Datum"), "%y"))
                                        SQLCustomString = SQLCustomString.Replace("<GG>", Format(.Item("Datum"), "yy"))
                                        SQLCustomString = SQLCustomString.Replace("<GGG>", Format(.Item("Datum"), "yyy"))
                                        SQLCustomString = SQLCustomString.Replace("<GGGG>", Format(.Item("Datum"), "yyyy"))
                                        SQLCustomString = SQLCustomString.Replace("<M>", Format(.Item("Datum"), "%M"))
                                        SQLCustomString = SQLCustomString.Replace("<MM>", Format(.Item("Datum"), "MM"))
                                        SQLCustomString = SQLCustomString.Replace("<MMM>", Format(.Item("Datum"), "MMM"))
                                        SQLCustomString = SQLCustomString.Replace("<MMMM>", Format(.Item("Datum"), "MMMM"))
                                        SQLCustomString = SQLCustomString.Replace("<D>", Format(.Item("Datum"), "%d"))
                                        SQLCustomString = SQLCustomString.Replace("<DD>", Format(.Item("Datum"), "dd"))
                                        SQLCustomString = SQLCustomString.Replace("<DDD>", Format(.Item("Datum"), "ddd"))
                                        SQLCustomString = SQLCustomString.Replace("<DDDD>", Format(.Item("Datum"), "dddd"))
                                        ' <B> inserts the number unpadded; the loop below handles
                                        ' the padded forms.
                                        SQLCustomString = SQLCustomString.Replace("<B>", .Item("Broj").ToString)

                                        ' Handles <BB> and longer tags. For i = 2 the tag has
                                        ' three B's and the format "00#", so Broj 7 becomes "007".
                                        ' Looping up to the string length covers any tag that can
                                        ' fit.
                                        For i = 1 To SQLCustomString.Length - 1
                                            Dim Trazeni As String = "<"
                                            For ii = 0 To i
                                                Trazeni = Trazeni + "B"
                                            Next
                                            Trazeni = Trazeni + ">"
                                            Dim SQLFormat As String = String.Empty
                                            For ii = 0 To i - 1
                                                SQLFormat = SQLFormat + "0"
                                            Next
                                            SQLFormat = SQLFormat + "#"
                                            ' Format pads but never truncates. Under <BB> the
                                            ' format is '0#', so Broj 7 gives 07 and Broj 1234
                                            ' stays 1234.
                                            SQLCustomString = SQLCustomString.Replace(Trazeni, Format(.Item("Broj"), SQLFormat))
                                        Next
                                        sBroj = sBroj + SQLCustomString
                                    Else
                                        ' An empty custom template falls back to the form used for
                                        ' setting 0.
                                        sBroj = sBroj + (Format(.Item("Broj"), "00#") & "/" & Format(.Item("Datum"), "yyyy"))
                                    End If

                            End Select
                        Else
                            sBroj = sBroj + (Format(.Item("Broj"), "00#") & "/" & Format(.Item("Datum"), "yyyy"))
                        End If

                        If .Item("PartnerNaziv").ToString.Length > 0 Then
                            ' The partner name goes on a new line under the document label.
                            red("Naziv") = sBroj + vbCrLf + .Item("PartnerNaziv").ToString
                        Else
                            red("Naziv") = sBroj
                        End If
                        red("Prvi") = 0
                        ' Only rows whose ABSKolicina is still empty get the absolute quantity;
                        ' DBNull converts to an empty string, and -5 becomes 5. Broji = 2 rows
                        ' were already set above.
                        If red("ABSKolicina").ToString.Length = 0 Then red("ABSKolicina") = Math.Abs(CDec(red("Kolicina")))
                        _Tablica.Rows.Add(red)
                    Loop
                    .Close()
                    ' The opening row added earlier makes this check pass whenever the fill
                    ' reaches this point, so each completed list ends with an UKUPNO row carrying
                    ' the final running quantity.
                    If _Tablica.Rows.Count > 0 Then
                        red = _Tablica.NewRow
                        red("Kolicina") = brojacIzvora
                        red("ABSKolicina") = red("Kolicina")
                        red("Broji") = 1
                        red("Prvi") = 2
                        red("Naziv") = "UKUPNO "
                        red("Predznak") = "="
                        _Tablica.Rows.Add(red)
                    End If
                End With
            Catch ex As Exception
                ' The error is shown and swallowed. Callers get the usual return value and a
                ' partly filled table.
                MsgBox(ex.Message)
            Finally
                bazaLokalno.Close()
                ' Cleared in Finally so that later date changes trigger refills even after a
                ' failed fill.
                _Popunjavam = False

            End Try
            ' Called directly after every fill, failed or not, with Nothing for both arguments, so
            ' code added to the handler must not rely on sender or e.
            Tabla_RowChanged(Nothing, Nothing)
        End Using
    End Function

    ''' <summary>
    ''' Defines the eleven columns. Popuni copies reader fields into the leading ones by position
    ''' and sets Broji, Naziv, Prvi, Predznak and ABSKolicina by name.
    ''' </summary>
    Private Function inicijalizirajTablice() As Byte
        _Tablica = New DataTable("Dokumenti")
        With _Tablica.Columns
            .Add("ID", GetType(System.Int32))
            .Add("Datum", GetType(System.DateTime))
            .Add("Broj", GetType(System.Int32))
            .Add("Kolicina", GetType(System.Decimal))
            .Add("VrstaDokumenta", GetType(System.Int32))
            .Add("PartnerNaziv", GetType(System.String))
            .Add("Broji", GetType(System.Int32))
            .Add("Naziv", GetType(System.String))
            .Add("Prvi", GetType(System.Int32))
            .Add("Predznak", GetType(System.String))
            .Add("ABSKolicina", GetType(System.Decimal))
        End With
    End Function

    Private Sub Tabla_RowChanged(sender As Object, e As DataRowChangeEventArgs)

    End Sub

#End Region


#Region "New bullshit"
    ''' <summary>
    ''' Raises PropertyChanged with the given name; each setter passes its own property name so
    ''' bindings refresh that property.
    ''' </summary>
    Public Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(info))
    End Sub
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Sets the default range from January 1 of the current year to the current moment. No fill
    ''' runs here, so Tablica stays empty until a setter or a direct Popuni call fills it.
    ''' </summary>
    Public Sub New()
        _DatumOd = New Date(Now.Year, 1, 1, 0, 0, 0)
        _DatumDo = Now
        inicijalizirajTablice()

    End Sub
#End Region
End Class
