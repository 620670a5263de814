' Keeps an in-memory DataTable of Ponude rows read from SQLite. Each row carries a Broj formatted
' by the company numbering mode, its newest linked document and its amounts converted to the row's
' currency, and a second table holds the item lines of the selected row. Popuni loads the widest
' date range asked for so far, or refreshes one row by ID. The date, partner and operator
' properties then narrow the view only through m_StringFilter, a DataTable expression that
' Tabla_RowChanged uses to recompute SUM, MAX, MIN and AVG totals of non-storno rows and announce
' them through PropertyChanged. While _Popunjavam is set, bulk work skips those totals and the
' item reload. Other methods toggle Kvacica, mark rows as storno, delete and renumber in database
' transactions, build ID filters from item searches and reformat Broj when the numbering mode
' changes.
Option Compare Text
Imports System.ComponentModel
Imports System.Data.SQLite
''' <summary>
''' One instance is meant to live in the shared kPonude variable: the constructor stores itself
''' there and Dispose clears it. Bound controls read the two tables and the total properties, and
''' they learn of new totals through INotifyPropertyChanged.
''' </summary>
Public Class Ponude
    Implements IDisposable, INotifyPropertyChanged

    ''' <summary>
    ''' Main table, one row per Ponude ID. Popuni copies its first 16 columns from the query by
    ''' position, so the column order built in InicijalizirajTablice has to match the order of the
    ''' SELECT list.
    ''' </summary>
    Private m_Tablica As DataTable
    ''' <summary>
    ''' Item lines of the row named by SelektiraniID. PopuniArtikle clears and refills this table
    ''' every time the selection changes.
    ''' </summary>
    Private m_TablicaArtikli As DataTable

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Setting an ID reloads the item table at once, except during a bulk fill. A value of -1 (the
    ''' starting value) makes PopuniArtikle empty the item table instead of querying.
    ''' </summary>
    Public Property SelektiraniID As Integer
        Get
            Return _SelektiraniID
        End Get
        Set(value As Integer)
            _SelektiraniID = value
            ' While Popuni or another bulk step runs, a grid bound to the table can move its
            ' selection many times; skipping here avoids a database round trip for each move, and
            ' the items stay as they were until the next set outside that window.
            If Not _Popunjavam Then
                PopuniArtikle()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Exposes the flag that suppresses item reloads and total recalculation; code outside the
    ''' class can set it around its own bulk changes to the table.
    ''' </summary>
    Public Property Popunjavam As Boolean
        Get
            Return _Popunjavam
        End Get
        Set(value As Boolean)
            _Popunjavam = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the current DataTable filter expression so a view can apply the same rows the totals
    ''' were computed over.
    ''' </summary>
    Public Property BindFilter As String
        Get
            Return m_StringFilter
        End Get
        Set(value As String)
        End Set
    End Property


    ''' <summary>
    ''' Lower bound of the visible period. Only moving it earlier than anything loaded so far
    ''' triggers a database reload; moving it later just narrows the in-memory filter.
    ''' </summary>
    Public Property DatumOd As Date
        Get
            Return m_DatumOd
        End Get
        Set(value As Date)
            m_DatumOd = value
            ' _StariDatumOd only ever moves back, so the loaded range covers every period asked
            ' for. For example, if rows from 1 January are loaded and DatumOd goes back a month,
            ' Popuni reloads with the earlier start; going forward again needs no reload because
            ' those rows are already present.
            If _StariDatumOd > m_DatumOd Then
                _StariDatumOd = m_DatumOd
                If Not Popunjavam Then Popuni()
            End If
            ' Runs after any reload so the filter and the totals reflect the new bound, whether or
            ' not the database was queried.
            FilterString()
        End Set
    End Property

    ''' <summary>
    ''' Upper bound of the visible period, mirroring DatumOd: extending it later than the loaded
    ''' range reloads, pulling it earlier only narrows the filter.
    ''' </summary>
    Public Property DatumDo As Date
        Get
            Return m_DatumDo
        End Get
        Set(value As Date)
            m_DatumDo = value
            ' _StariDatumDo only ever grows, keeping the loaded range the union of all requested
            ' ranges.
            If _StariDatumDo < m_DatumDo Then
                _StariDatumDo = m_DatumDo
                If Not Popunjavam Then Popuni()
            End If
            FilterString()
        End Set
    End Property


    ''' <summary>
    ''' Partner filter, with -1 meaning every partner. All partners are loaded by Popuni, so a
    ''' change only rebuilds the filter and totals.
    ''' </summary>
    Public Property Partner As Integer
        Get
            Return m_Partner
        End Get
        Set(value As Integer)
            ' Stored before FilterString runs because FilterString reads the field, not the
            ' property.
            m_Partner = value
            FilterString()
        End Set
    End Property

    ''' <summary>
    ''' -1 means no operator filter; FilterString adds an IDOperater condition only for values above
    ''' -1. Rows whose stored operator is -1 or NULL arrive from Popuni as -4, so any operator
    ''' filter excludes them.
    ''' </summary>
    Private _IDOperater As Integer = -1
    Public Property IDOperater As Integer
        Get
            Return _IDOperater
        End Get
        Set(value As Integer)
            ' Rebuilds the filter at once so the totals follow the new operator choice.
            _IDOperater = value
            FilterString()
        End Set
    End Property
    ''' <summary>
    ''' Returns the display number of one Ponude. A row already in the main table supplies its
    ''' stored Broj; otherwise the number is read from the database and formatted with the same
    ''' rules Popuni uses. Any database error is swallowed and yields an empty string, as does a
    ''' missing ID or a numbering mode outside 0 to 2.
    ''' </summary>
    Public Function DajBrojPonude(ByVal id_ponude As Integer) As String
        Dim strvrat As String = String.Empty
        ' A row is in memory only if its Datum fell inside the loaded range or it was refreshed by
        ' ID, so rows outside that range need the database path below.
        Dim upt As DataRow() = m_Tablica.Select("ID = " & id_ponude.ToString())
        If upt.Length = 1 Then
            strvrat = upt(0).Item("Broj").ToString()
        Else
            ' A fresh connection is opened per call; the Using block disposes it even after the
            ' swallowed exception.
            Using konekcija As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
                Try
                    konekcija.Open()
                    ' SingleRow is enough because ID is matched exactly, and CloseConnection
                    ' closes the connection together with the reader.
                    Dim uptv As SQLiteDataReader = New SQLiteCommand("SELECT Broj, Datum, BrojDodatno FROM Ponude WHERE ID = " & id_ponude.ToString(), konekcija).ExecuteReader(CommandBehavior.CloseConnection Or CommandBehavior.SingleRow)
                    If uptv.Read Then
                        ' NumeriranjeRacuna picks the format: 0 number then year, 1 year and month
                        ' then number, 2 a custom pattern. Any other value matches no case and
                        ' leaves the result empty.
                        Select Case bOpcijeTvrtka.NumeriranjeRacuna
                            Case Is = 0
                                ' Mode 0: "00#" pads to at least three digits, so Broj 7 gives 007
                                ' followed by a slash and the four-digit year of Datum, while Broj
                                ' 1234 keeps all four digits.
                                strvrat = Format(uptv.Item("Broj"), "00#") & "/" & Format(uptv.Item("Datum"), "yyyy")
                            Case Is = 1
                                ' Mode 1: year, dash, two-digit month, then the padded number with
                                ' no separator, so month 3 and Broj 7 give the year followed by
                                ' -03007.
                                strvrat = Format(uptv.Item("Datum"), "yyyy") & "-" & Format(uptv.Item("Datum"), "MM") & Format(uptv.Item("Broj"), "00#")
                            Case Is = 2
                                ' Mode 2 with an empty pattern falls back to the mode 0 layout in
                                ' the Else branch.
                                If bOpcijeTvrtka.NumeriranjeCustomString.Length > 0 Then
                                    Dim s_num As String = bOpcijeTvrtka.NumeriranjeCustomString
                                    ' Every tag includes its angle brackets, so replacing <G>
                                    ' leaves <GG> untouched and the order of these replacements
                                    ' does not matter. "%y" is the year within the century without
                                    ' padding, "yy" two digits, "yyy" at least three, "yyyy" four.
                                    s_num = s_num.Replace("<G>", Format(uptv("Datum"), "%y"))
                                    s_num = s_num.Replace("<GG>", Format(uptv("Datum"), "yy"))
                                    s_num = s_num.Replace("<GGG>", Format(uptv("Datum"), "yyy"))
                                    s_num = s_num.Replace("<GGGG>", Format(uptv("Datum"), "yyyy"))

                                    ' Month tags: "%M" unpadded number, "MM" two digits, "MMM" and
                                    ' "MMMM" the abbreviated and full month names of the current
                                    ' culture.
                                    s_num = s_num.Replace("<M>", Format(uptv("Datum"), "%M"))
                                    s_num = s_num.Replace("<MM>", Format(uptv("Datum"), "MM"))
                                    s_num = s_num.Replace("<MMM>", Format(uptv("Datum"), "MMM"))
                                    s_num = s_num.Replace("<MMMM>", Format(uptv("Datum"), "MMMM"))

                                    ' Day tags: "%d" and "dd" are the day of month unpadded and
                                    ' padded, "ddd" and "dddd" the abbreviated and full weekday
                                    ' names of the current culture. <D> cannot match inside
                                    ' <DODATNO> because it needs ">" right after the D.
                                    s_num = s_num.Replace("<D>", Format(uptv("Datum"), "%d"))
                                    s_num = s_num.Replace("<DD>", Format(uptv("Datum"), "dd"))
                                    s_num = s_num.Replace("<DDD>", Format(uptv("Datum"), "ddd"))
                                    s_num = s_num.Replace("<DDDD>", Format(uptv("Datum"), "dddd"))


                                    ' A single-B tag inserts the number as stored, without
                                    ' padding.
                                    s_num = s_num.Replace("<B>", uptv("Broj").ToString())
                                    ' Tags with two or more B's pad the number to that many
                                    ' digits. Pass i builds a tag of i+1 B's and a format of i
                                    ' zeros followed by '#', so "<BBBB>" with Broj 7 gives "0007".
                                    ' The bound, pattern length minus one, is longer than any tag
                                    ' the pattern can hold.
                                    Dim maxlen As Integer = s_num.Length - 1
                                    For i = 1 To maxlen
                                        Dim Zam As String = "<"
                                        For j = 0 To i : Zam = Zam & "B" : Next
                                        Zam = Zam & ">"
                                        Dim FormatBroja As String = String.Empty
                                        For j = 0 To i - 1 : FormatBroja = FormatBroja & "0" : Next
                                        FormatBroja = FormatBroja & "#"
                                        s_num = s_num.Replace(Zam, Format(uptv("Broj"), FormatBroja))
                                    Next
                                    ' BrojDodatno is optional; a NULL removes the tag so no
                                    ' literal <DODATNO> is left in the number.
                                    If Not IsDBNull(uptv("BrojDodatno")) Then
                                        s_num = s_num.Replace("<DODATNO>", uptv("BrojDodatno").ToString())
                                    Else
                                        s_num = s_num.Replace("<DODATNO>", String.Empty)
                                    End If
                                    strvrat = s_num
                                Else
                                    ' Same layout as mode 0, used when mode 2 has no pattern
                                    ' configured.
                                    strvrat = Format(uptv.Item("Broj"), "00#") & "/" & Format(uptv.Item("Datum"), "yyyy")
                                End If
                        End Select
                    End If
                    uptv = Nothing
                Catch ex As Exception

                Finally
                    ' Closing here as well as through CloseConnection keeps the connection closed
                    ' on the error path, where the reader may never have been created.
                    konekcija.Close()
                End Try
            End Using

        End If
        ' Empty when nothing was found or the query failed, so callers must handle an empty
        ' number.
        Return strvrat
    End Function
    ''' <summary>
    ''' Builds the schemas of both tables. It must run before the first Popuni, which fills
    ''' m_Tablica by column position. Nothing in the shown code reads its Byte result.
    ''' </summary>
    Private Function InicijalizirajTablice() As Byte
        Me.m_Tablica = New DataTable
        With m_Tablica
            With .Columns
                ' Loaded rows always carry their database ID, so the auto-increment only matters
                ' for rows added without one.
                .Add("ID", GetType(Int32))
                .Item(0).AutoIncrement = True
                .Item(0).AutoIncrementStep = 1

                ' Holds the formatted display number; the raw integer goes to BrojInt so the
                ' numbering can be reformatted later without a database read.
                .Add("Broj", GetType(String))
                .Add("Datum", GetType(Date))
                .Add("Partner", GetType(Integer))
                ' Popuni fills this with the stored Iznos plus Rabat, so here it is the amount
                ' before Rabat is taken off; for example stored 90 with Rabat 10 shows 100.
                .Add("Iznos", GetType(Decimal))
                .Add("Rabat", GetType(Decimal))
                .Add("Popust", GetType(Decimal))
                .Add("Ukupno", GetType(Decimal))
                .Add("Porez", GetType(Decimal))
                .Add("Sveukupno", GetType(Decimal))

                ' Rows with storno other than 0 are left out of every total in Tabla_RowChanged.
                .Add("storno", GetType(Int32))

                ' Raw sequence number. Renumeriraj and PromijeniNumeriranje rebuild Broj from this
                ' value and Datum.
                .Add("BrojInt", GetType(Int32))
                .Add("BrojDodatno", GetType(String))
                .Add("Komentar", GetType(String))
                ' Filled from the newest Rate row for this Ponude, or, when there is none, from
                ' the newest PeriodicniIzvrseno row with its ID negated, so the sign tells which
                ' table it came from: PeriodicniIzvrseno ID 7 arrives as -7.
                .Add("IDRate", GetType(Int32))
                .Add("IDValute", GetType(Int32))

                ' These four columns describe the newest document of one kind linked to the row;
                ' when several kinds exist, the one Popuni writes last wins.
                .Add("IDDokument", GetType(Int32))
                .Add("Vrsta", GetType(Byte))
                .Add("BrojDokumenta", GetType(String))
                .Add("DatumDokumenta", GetType(Date))

                ' Default 0 so new rows start unticked; Kvacica toggles between 0 and 1.
                .Add("Kvacica", GetType(Int32))
                .Item("Kvacica").DefaultValue = 0

                .Add("Izradio", GetType(String))
                .Add("Model", GetType(String))
                .Add("PozivBroj", GetType(String))
                ' Default 0 selects the PonudaArtikli tables in PopuniArtikle; any other value
                ' selects the Prolazni tables.
                .Add("Prolazna", GetType(Int32))
                .Item("Prolazna").DefaultValue = 0
                .Add("ImaPrivitke", GetType(Int32))
                .Add("RUC", GetType(Decimal))
                .Add("IspisJezik", GetType(Int32))


                ' Set to 1 by Popuni when the row uses a print language other than the base one or
                ' a currency other than the base currency.
                .Add("Ino", GetType(Int32))
                .Add("Jedinica", GetType(Decimal))
                .Add("Tecaj", GetType(Decimal))
                .Add("OznakaValuta", GetType(String))
                .Add("ElectronicID", GetType(Int32))
                .Add("ERacunStatus", GetType(String))
                ' Holds -4 for rows whose stored operator is -1 or NULL, because of the CASE in
                ' Popuni's query.
                .Add("IDOperater", GetType(Int32))

                ' Tecaj and Jedinica default to 1 so a row whose values are missing converts at a
                ' ratio of 1, leaving the amounts unchanged.
                .Item("Jedinica").DefaultValue = 1
                .Item("Tecaj").DefaultValue = 1

                ' Computed column joining Model and PozivBroj with a dash; it updates whenever
                ' either changes and is never written directly.
                .Add("PozivNaBroj", GetType(String), "Model + '-' + PozivBroj")

                ' The same amounts expressed in the row's own currency; Popuni fills them from the
                ' base-currency columns using Tecaj and Jedinica.
                .Add("IznosValuta", GetType(Decimal))
                .Add("RabatValuta", GetType(Decimal))
                .Add("PopustValuta", GetType(Decimal))
                .Add("UkupnoValuta", GetType(Decimal))
                .Add("PorezValuta", GetType(Decimal))
                .Add("SveukupnoValuta", GetType(Decimal))
                .Add("RUCValuta", GetType(Decimal))
            End With
        End With

        ' Item table. PopuniArtikle copies its 22 query columns into the first 22 columns here by
        ' position and fills rbr itself, so the order of columns must match both SELECT lists.
        Me.m_TablicaArtikli = New DataTable("Artikli")
        With m_TablicaArtikli
            With .Columns
                ' The columns of a freshly created table are already empty; Clear is harmless and
                ' keeps the layout exactly as listed below.
                .Clear()
                .Add("Sifra", GetType(String))
                .Add("Naziv", GetType(String))
                ' From Kolicina on, the columns receive the query's quantity, purchase price,
                ' Rabat, price, price times quantity, Skonto, PorezIznos and Ukupno, in that
                ' order.
                .Add("Kolicina", GetType(Decimal))
                .Add("NabCijena", GetType(Decimal))
                .Add("Rabat", GetType(Decimal))
                .Add("Cijena", GetType(Decimal))
                .Add("Iznos", GetType(Decimal))
                .Add("Popust", GetType(Decimal))
                .Add("Porez", GetType(Decimal))
                .Add("Ukupno", GetType(Decimal))

                ' Filled from PonudaArtikli.artikal, which PopuniFilter compares with 1 for
                ' articles and 0 for services; lines from the Prolazni tables get -1.
                .Add("artikal", GetType(Int32))
                .Add("RUC", GetType(Decimal))

                ' Dodatno1 to Dodatno8 are text and Dodatno9 and Dodatno10 decimal, matching the
                ' ten Dodatno columns the item queries return in order.
                For i = 1 To 8 : .Add("Dodatno" & i.ToString, GetType(String)) : Next
                For i = 9 To 10 : .Add("Dodatno" & i.ToString, GetType(Decimal)) : Next


                ' A running 1-based position set by PopuniArtikle, independent of the database
                ' rbr, which is used only to order the query.
                .Add("rbr", GetType(Integer))
            End With
        End With
    End Function
    ''' <summary>
    ''' Builds a filter that keeps only the Ponude whose PonudaArtikliProlazni lines meet
    ''' strArtikli, a raw SQL condition inserted as is. The IDs found become an OR list, joined with
    ''' the date and partner conditions, stored as the current filter, and the totals are
    ''' recomputed. The filter is also returned.
    ''' </summary>
    Public Function PopuniFilterProlazni(ByVal strArtikli As String) As String
        Dim t As Boolean
        Dim str As String = String.Empty

        ' A null condition is treated like an empty one.
        If strArtikli Is Nothing Then strArtikli = String.Empty
        Dim strID As String = String.Empty
        Using sqlkon As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                sqlkon.Open()
                Dim strSQL As String = String.Empty


                ' The condition goes straight into the WHERE clause, so it has to be valid SQL
                ' over the joined PonudaArtikliProlazni and Ponude columns.
                If strArtikli.Length > 0 Then strSQL = strSQL & "SELECT Ponude.ID FROM PonudaArtikliProlazni LEFT JOIN Ponude ON PonudaArtikliProlazni.IDPonuda = Ponude.ID WHERE " & strArtikli
                ' GROUP BY collapses the many matching item lines of one Ponude to a single ID.
                ' With an empty condition the command holds only this clause, SQLite rejects it,
                ' the error shows in the message box and the filter ends with ID = -1.
                strSQL = strSQL & " GROUP BY Ponude.ID"

                Dim sqlCom As New SQLiteCommand(strSQL, sqlkon)
                Dim sqlRead As SQLiteDataReader = sqlCom.ExecuteReader(CommandBehavior.CloseConnection)
                ' Joins the IDs into one expression: IDs 4 and 9 give "ID = 4 OR ID = 9". The flag
                ' t marks that the first ID has been written.
                Do While sqlRead.Read
                    If Not t Then
                        strID = "ID = " & sqlRead(0).ToString
                        t = True
                    Else
                        strID = strID & " OR ID = " & sqlRead(0).ToString
                    End If
                Loop
                sqlRead.Close()
                sqlRead = Nothing

            Catch exSQL As SQLiteException
                ' Only SQLite errors are caught and shown; the date and partner part of the filter
                ' is still built below.
                MsgBox(exSQL.Message)
            Finally
                sqlkon.Close()
            End Try
        End Using
        ' Uses the DatumOd and DatumDo values exactly as set, with no adjustment of the time of
        ' day.
        str = "Datum >= " & Vratidatum(m_DatumOd, False, True) & " AND Datum <= " & Vratidatum(m_DatumDo, True, True)
        ' Partner -1 means all partners, so the condition is added only for a real partner.
        If m_Partner > -1 Then
            str = str & " AND Partner = " & m_Partner.ToString
        End If
        ' The ID list is parenthesised so its ORs do not escape the surrounding ANDs.
        If strID.Length > 0 Then
            str = str & " AND (" & strID & ")"
        Else
            ' With no match, ID = -1 takes the place of the list so the filter does not fall back
            ' to the whole date range.
            str = str & " AND ID = -1"
        End If
        ' Replaces the filter FilterString built, so an IDOperater condition added there is gone
        ' until FilterString runs again; the direct call then recomputes the totals for the new
        ' filter.
        m_StringFilter = str
        Tabla_RowChanged(Nothing, New DataRowChangeEventArgs(Nothing, DataRowAction.Nothing))
        Return str
    End Function

    ''' <summary>
    ''' Same as PopuniFilterProlazni but searches PonudaArtikli with two raw SQL conditions:
    ''' strArtikli for lines with artikal = 1 and strUsluge for lines with artikal = 0. When both
    ''' are given, a Ponude matching either one is kept.
    ''' </summary>
    Public Function PopuniFilter(ByVal strArtikli As String, ByVal strUsluge As String) As String
        Dim t As Boolean
        Dim str As String = String.Empty

        If strArtikli Is Nothing Then strArtikli = String.Empty
        If strUsluge Is Nothing Then strUsluge = String.Empty
        Dim strID As String = String.Empty
        Using sqlkon As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                sqlkon.Open()
                Dim strSQL As String = String.Empty


                ' Each condition is used only when it is non-empty, so a caller can search
                ' articles, services or both.
                If strArtikli.Length > 0 Then strSQL = strSQL & "SELECT Ponude.ID FROM PonudaArtikli LEFT JOIN Ponude ON PonudaArtikli.IDPonuda = Ponude.ID WHERE artikal = 1 AND " & strArtikli
                ' UNION merges the two ID sets and drops duplicates, for a Ponude that matches in
                ' both parts.
                If strUsluge.Length > 0 And strArtikli.Length > 0 Then strSQL = strSQL & " UNION "
                If strUsluge.Length > 0 Then strSQL = strSQL & "SELECT Ponude.ID FROM PonudaArtikli LEFT JOIN Ponude ON PonudaArtikli.IDPonuda = Ponude.ID WHERE artikal = 0 AND " & strUsluge

                ' GROUP BY is appended only when at least one SELECT was built.
                If strUsluge.Length > 0 Or strArtikli.Length > 0 Then strSQL = strSQL & " GROUP BY Ponude.ID"


                Dim sqlCom As New SQLiteCommand(strSQL, sqlkon)
                Dim sqlRead As SQLiteDataReader = sqlCom.ExecuteReader(CommandBehavior.CloseConnection)
                Do While sqlRead.Read
                    If Not t Then
                        strID = "ID = " & sqlRead(0).ToString
                        t = True
                    Else
                        strID = strID & " OR ID = " & sqlRead(0).ToString
                    End If
                Loop
                sqlRead.Close()
                sqlRead = Nothing

            Catch exSQL As SQLiteException
                MsgBox(exSQL.Message)
            Finally
                sqlkon.Close()
            End Try
        End Using
        str = "Datum >= " & Vratidatum(m_DatumOd, False, True) & " AND Datum <= " & Vratidatum(m_DatumDo, True, True)
        If m_Partner > -1 Then
            str = str & " AND Partner = " & m_Partner.ToString
        End If
        ' Same ending as PopuniFilterProlazni: the matching IDs if any, otherwise ID = -1.
        If strID.Length > 0 Then
            str = str & " AND (" & strID & ")"
        Else
            str = str & " AND ID = -1"
        End If
        ' The new filter replaces the previous one, and the direct call recomputes the totals over
        ' it.
        m_StringFilter = str
        Tabla_RowChanged(Nothing, New DataRowChangeEventArgs(Nothing, DataRowAction.Nothing))
        Return str
    End Function

    ''' <summary>
    ''' Flips Kvacica for one row between 0 and 1 in the database and then in the row. Returns True
    ''' on success; on any error, including a NULL Kvacica that CInt cannot convert, it shows the
    ''' message and returns False with the row unchanged.
    ''' </summary>
    Public Function Kvacica(redak As DataRow) As Boolean
        Using sqlkon As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                sqlkon.Open()
                Dim i_kvacica As Integer
                ' i_kvacica starts at 0, so 0 becomes 1 and every other value, such as 1 or 5,
                ' becomes 0.
                If CInt(redak("Kvacica")) = 0 Then i_kvacica = 1
                Dim sqlstr As String = "UPDATE Ponude SET Kvacica = " & i_kvacica.ToString & " WHERE ID = " & redak("ID").ToString
                Dim sqlcom As New SQLiteCommand(sqlstr, sqlkon)
                ' The database is written first, so the row is changed only after the UPDATE has
                ' gone through.
                sqlcom.ExecuteNonQuery()
                redak("Kvacica") = i_kvacica
                Kvacica = True
            Catch exPon As Exception
                Kvacica = False
                MsgBox(exPon.Message)
            Finally
                sqlkon.Close()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Reloads the item table for SelektiraniID. The row's Prolazna value picks the source tables;
    ''' the lines are read in rbr order and renumbered 1, 2, 3 in the rbr column. Any error is shown
    ''' in a message box. Nothing in the shown code reads the Byte result.
    ''' </summary>
    Public Function PopuniArtikle() As Byte
        ' -1 means nothing is selected, and the Else branch just empties the table.
        If _SelektiraniID > -1 Then
            Using sqlkon As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
                Try
                    ' BeginLoadData pauses notifications and index upkeep during the refill;
                    ' EndLoadData in Finally resumes them even when the load fails.
                    m_TablicaArtikli.BeginLoadData()
                    m_TablicaArtikli.Rows.Clear()
                    sqlkon.Open()
                    Dim i As Integer = 1
                    Dim _Prolazna As Boolean
                    ' The selected ID must be in the main table; if it is not, indexing the empty
                    ' result throws, the Catch shows the message and the item table stays empty.
                    ' Prolazna "0" selects PonudaArtikli, and any other text, including the empty
                    ' text of a NULL, selects the Prolazni tables.
                    If m_Tablica.Select("ID = " & _SelektiraniID.ToString())(0).Item("Prolazna").ToString = "0" Then
                        _Prolazna = False
                    Else
                        _Prolazna = True
                    End If

                    Dim strSQL1 As String = String.Empty
                    ' Prolazni lines have no article code, article flag or margin, so the query
                    ' returns '---', -1 and NULL in those positions to keep the 22-column layout.
                    If _Prolazna Then
                        ' Price times quantity fills Iznos, Skonto fills Popust and PorezIznos
                        ' fills Porez. The LEFT OUTER JOIN keeps lines that have no Dodatno row,
                        ' leaving those ten columns NULL.
                        strSQL1 = "SELECT " & _
                                        "'---', " & _
                                        "Naziv, Kolicina, NabCijena, Rabat, Cijena, (Cijena * Kolicina), Skonto, PorezIznos, Ukupno, " & _
                                        "-1," & _
                                        "null, " & _
                                        "Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Dodatno7, Dodatno8, Dodatno9, Dodatno10 " & _
                                    "FROM " & _
                                        "PonudaArtikliProlazni " & _
                                        "LEFT OUTER JOIN " & _
                                        "PonudaArtikliProlazniDodatno " & _
                                        "ON PonudaArtikliProlazni.ID = PonudaArtikliProlazniDodatno.ID " & _
                                    " WHERE " & _
                                        "IDPonuda = " & _SelektiraniID.ToString & _
                                    " ORDER BY rbr"
                    Else
                        ' The RUC column is price times quantity minus Skonto minus purchase cost,
                        ' with a missing CijenaNabava counted as 0: Cijena 10, Kolicina 3, Skonto
                        ' 2 and CijenaNabava 6 give 30 - 2 - 18 = 10.
                        strSQL1 = "SELECT " & _
                                        "Sifra, Naziv, Kolicina, NabCijena, Rabat, Cijena, (Cijena * Kolicina), Skonto, PorezIznos, Ukupno, " & _
                                        "artikal," & _
                                        "((Cijena * Kolicina) - Skonto )" & _
                                        "- (ifnull(CijenaNabava,0) * Kolicina), " & _
                                        "Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Dodatno7, Dodatno8, Dodatno9, Dodatno10 " & _
                                    " FROM " & _
                                        "PonudaArtikli " & _
                                        "LEFT OUTER JOIN " & _
                                        "PonudaArtikliDodatno " & _
                                        "ON PonudaArtikli.ID = PonudaArtikliDodatno.ID " & _
                                    " WHERE " & _
                                        "IDPonuda = " & _SelektiraniID.ToString & _
                                    " ORDER BY rbr"
                    End If
                    ' CloseConnection ties the connection's lifetime to the reader.
                    Dim sqlArtikli As SQLiteDataReader = New SQLiteCommand(strSQL1, sqlkon).ExecuteReader(CommandBehavior.CloseConnection)

                    Dim dR0 As DataRow = Nothing
                    Do While sqlArtikli.Read
                        dR0 = m_TablicaArtikli.NewRow
                        ' Copies by position, which works only while the reader's columns line up
                        ' with the first columns of m_TablicaArtikli.
                        For BrojKolona = 0 To sqlArtikli.FieldCount - 1
                            dR0.Item(BrojKolona) = sqlArtikli.Item(BrojKolona)
                        Next
                        ' rbr counts rows as they arrive, so it follows the database rbr order
                        ' without copying its values.
                        dR0.Item("rbr") = i
                        m_TablicaArtikli.Rows.Add(dR0)
                        i = i + 1

                    Loop
                    sqlArtikli.Close()
                    sqlArtikli = Nothing

                Catch ex As Exception
                    MsgBox(ex.Message)
                Finally
                    sqlkon.Close()
                    ' Must run even on failure, otherwise the table would stay in load mode with
                    ' notifications suspended.
                    m_TablicaArtikli.EndLoadData()
                End Try
            End Using
        Else
            ' Clearing with no selection leaves no lines of an earlier selection on view.
            m_TablicaArtikli.Rows.Clear()
        End If

    End Function

    ''' <summary>
    ''' Removes one row from the in-memory table only, without touching the database. Returns True
    ''' only when exactly one row had that ID; in every case it raises PropertyChanged for Tablica.
    ''' </summary>
    Public Function MrezaBrisiPonudu(ByVal _id_ponuda As Integer) As Boolean
        Try
            ' Any count other than one, including zero, leaves the table alone and the result at
            ' its default of False.
            If Me.Tablica.Select("ID = " & _id_ponuda.ToString).Length = 1 Then
                Dim temp As DataRow = Me.Tablica.Select("ID = " & _id_ponuda.ToString())(0)
                ' Removing the row raises RowDeleted, which the constructor wired to
                ' Tabla_RowChanged, so the totals follow the removal.
                Me.Tablica.Rows.Remove(temp)
                MrezaBrisiPonudu = True
            End If
        Catch ex As Exception
        Finally
            ' Raised in Finally so listeners refresh even when the lookup found nothing or failed.
            NotifyPropertyChanged("Tablica")
        End Try

    End Function

    ''' <summary>
    ''' The ID whose lines are in the item table; -1 means no selection.
    ''' </summary>
    Private _SelektiraniID As Integer = -1
    ''' <summary>
    ''' Earliest DatumOd loaded so far. Together with _StariDatumDo it marks the range the last full
    ''' Popuni read, which only grows.
    ''' </summary>
    Private _StariDatumOd As Date
    Private _StariDatumDo As Date
    ''' <summary>
    ''' With no argument, clears the table and loads every quote in the widest DatumOd to DatumDo
    ''' range loaded so far. With a quote ID, refreshes or adds only that row and leaves the rest.
    ''' Returns the last row written, or Nothing when no quote was read.
    ''' </summary>
    Public Function Popuni(Optional ByVal _id_racun As Integer = -1) As DataRow
        ' True when the single-ID path found an existing row to edit in place rather than a new
        ' row to add.
        Dim ulaz_je_update As Boolean
        Dim novired As DataRow : novired = Nothing
        Using sqlkon As New SQLiteConnection(bOpcijeLokalno.ConnectionString)

            ' IDs already taken from the reader; a repeated ID in the result is skipped so one
            ' Ponude never produces two rows.
            Dim arrID As New ArrayList
            ' Detached for the duration of the load so that adding many rows does not recompute
            ' the twenty totals each time; it is attached again near the end.
            RemoveHandler Me.Tablica.RowChanged, AddressOf Tabla_RowChanged
            Dim DCoperater As String = ""
            Dim ID_Osnovne As Integer = -1
            ' A full load sets the flag and starts from an empty table. The single-ID path keeps
            ' every other row and only refreshes or adds the one requested.
            If _id_racun = -1 Then
                _Popunjavam = True
                m_Tablica.Rows.Clear()
            End If
            sqlkon.Open()
            '-----------------------------------------------------------------
            Dim strSQL As String = "WITH FaktureCTE AS (
                                            SELECT
                                                IDPonuda,
                                                ID AS FaktureID,
                                                Broj AS FaktureBroj,
                                                Datum AS FaktureDatum,
                                                BrojDodatno AS FaktureDodatno,
                                                ROW_NUMBER() OVER (PARTITION BY IDPonuda ORDER BY ID DESC) AS rn
                                            FROM
                                            Fakture     
                                         ),
                                         FaktureMaloCTE AS (
                                            SELECT
                                                IDPonuda,
                                                ID AS FaktureMaloID,
                                                Broj AS FaktureMaloBroj,
                                                Datum AS FaktureMaloDatum,
                                                BrojDodatno AS FaktureMaloDodatno,
                                                ROW_NUMBER() OVER (PARTITION BY IDPonuda ORDER BY ID DESC) AS rn
                                            FROM
                                            FaktureMalo
                                         ),
                                         ERacuniCTE AS (
                                            SELECT
                                                IDDokument,
                                                ElectronicID,
                                                StatusDokumenta,
                                                ROW_NUMBER() OVER (PARTITION BY IDDokument ORDER BY ID DESC) AS rn
                                            FROM
                                                ERacuni
                                            WHERE ERacuni.VrstaDokumenta = 4
                                        ),
                                         DostavniceCTE AS (
                                            SELECT
                                                IDPonuda,
                                                ID AS DostavniceID,
                                                Broj AS DostavniceBroj,
                                                Datum AS DostavniceDatum,
                                                BrojDodatno AS DostavniceDodatno,
                                                ROW_NUMBER() OVER (PARTITION BY IDPonuda ORDER BY ID DESC) AS rn
                                            FROM
                                            Dostavnice
                                         ),
                                         DostavniceMaloCTE AS (
                                            SELECT
                                                IDPonuda,
                                                ID AS DostavniceMaloID,
                                                Broj AS DostavniceMaloBroj,
                                                Datum AS DostavniceMaloDatum,
                                                BrojDodatno AS DostavniceMaloDodatno,
                                                ROW_NUMBER() OVER (PARTITION BY IDPonuda ORDER BY ID DESC) AS rn
                                            FROM
                                            DostavniceMalo  
                                         ),
                                         AvansRacunCTE AS (
                                            SELECT
                                                IDPonuda,
                                                ID AS AvansRacunID,
                                                Broj AS AvansRacunBroj,
                                                Datum AS AvansRacunDatum,
                                                BrojDodatno AS AvansRacunDodatno,
                                                ROW_NUMBER() OVER (PARTITION BY IDPonuda ORDER BY ID DESC) AS rn
                                            FROM
                                            AvansRacun 
                                         ),
                                        PeriodicniCTE AS (
                                            SELECT IDDokument AS IDPonuda,
                                                   0 - ID AS PeriodicniID,
                                                ROW_NUMBER() OVER (PARTITION BY IDDokument ORDER BY ID DESC) AS rn
                                              FROM PeriodicniIzvrseno
                                             WHERE PeriodicniIzvrseno.VrstaDokumenta = 0
                                        ),
                                        RateCTE AS (
                                            SELECT IDDokument AS IDPonuda,
                                                   ID AS RateID,
                                                ROW_NUMBER() OVER (PARTITION BY IDDokument ORDER BY ID DESC) AS rn
                                              FROM Rate
                                             WHERE Rate.VrstaDokumenta = 0
                                        ),
                                        PonudePrivitciCTE AS (
                                            SELECT IDPonuda,
                                                   COUNT( * ) AS RowCount
                                              FROM PonudePrivitci
                                             GROUP BY IDPonuda
                                        ),
                                        PonudaArtikliCTE AS (
                                            SELECT IDPonuda,
                                                   ifnull(SUM( ( (Cijena * Kolicina) - Skonto) - (ifnull(CijenaNabava, 0) * Kolicina) ), 0) AS RUC
                                              FROM PonudaArtikli
                                             GROUP BY IDPonuda
                                        )
                                        SELECT Ponude.ID,
                                               Ponude.Broj,
                                               Ponude.Datum,
                                               Ponude.Partner,
                                               Ponude.Iznos + Ponude.Rabat,
                                               Ponude.Rabat,
                                               Ponude.Skonto,
                                               Ponude.Ukupno,
                                               Ponude.Porez,
                                               Ponude.Sveukupno,
                                               Ponude.storno,
                                               Ponude.Broj,
                                               Ponude.BrojDodatno,
                                               Ponude.Komentar,
                                               ifnull(RateCTE.RateID, PeriodicniCTE.PeriodicniID),
                                               ifnull(Ponude.IDValuta, -1) AS IDValuta,
                                               DostavniceCTE.DostavniceID,
                                               DostavniceCTE.DostavniceBroj,
                                               DostavniceCTE.DostavniceDatum,
                                               DostavniceCTE.DostavniceDodatno,
                                               DostavniceMaloCTE.DostavniceMaloID,
                                               DostavniceMaloCTE.DostavniceMaloBroj,
                                               DostavniceMaloCTE.DostavniceMaloDatum,
                                               DostavniceMaloCTE.DostavniceMaloDodatno,
                                               FaktureCTE.FaktureID,
                                               FaktureCTE.FaktureBroj,
                                               FaktureCTE.FaktureDatum,
                                               FaktureCTE.FaktureDodatno,
                                               FaktureMaloCTE.FaktureMaloID,
                                               FaktureMaloCTE.FaktureMaloBroj,
                                               FaktureMaloCTE.FaktureMaloDatum,
                                               FaktureMaloCTE.FaktureMaloDodatno,
                                               AvansRacunCTE.AvansRacunID,
                                               AvansRacunCTE.AvansRacunBroj,
                                               AvansRacunCTE.AvansRacunDatum,
                                               AvansRacunCTE.AvansRacunDodatno,
                                               Ponude.Kvacica,
                                               Ponude.Izradio,
                                               Ponude.Model,
                                               Ponude.PozivBroj,
                                               Ponude.Prolazna,
                                               PonudePrivitciCTE.RowCount AS ImaPrivitke,
                                               PonudaArtikliCTE.RUC,
                                               Ponude.Jedinica,
                                               Ponude.Tecaj,
                                               ifnull(Valute.Oznaka, '" & DCoperater & "') AS OznakaValuta,
                                               ElectronicID,
                                               CASE ERacuniCTE.StatusDokumenta WHEN 10 THEN 'U pripremi' WHEN 30 THEN 'Poslan' WHEN 40 THEN 'Dostavljen' WHEN 45 THEN 'Ispisan' WHEN 50 THEN 'Neuspjelo slanje' WHEN 60 THEN 'Storniran' END AS ERacuniStatus,
                                               CASE WHEN Ponude.IDOperater <> -1 THEN Ponude.IDOperater ELSE -4 END AS IDOperater,
                                               Ponude.IspisJezik
                                          FROM Ponude
                                               LEFT JOIN Valute ON Ponude.IDValuta = Valute.ID
                                               LEFT JOIN RateCTE ON Ponude.ID = RateCTE.IDPonuda AND RateCTE.rn = 1
                                               LEFT JOIN PeriodicniCTE ON Ponude.ID = PeriodicniCTE.IDPonuda AND PeriodicniCTE.rn = 1 
                                               LEFT JOIN DostavniceCTE ON Ponude.ID = DostavniceCTE.IDPonuda AND DostavniceCTE.rn = 1
                                               LEFT JOIN DostavniceMaloCTE ON Ponude.ID = DostavniceMaloCTE.IDPonuda AND DostavniceMaloCTE.rn = 1
                                               LEFT JOIN AvansRacunCTE ON Ponude.ID = AvansRacunCTE.IDPonuda AND AvansRacunCTE.rn = 1
                                               LEFT JOIN PonudePrivitciCTE ON Ponude.ID = PonudePrivitciCTE.IDPonuda
                                               LEFT JOIN PonudaArtikliCTE ON Ponude.ID = PonudaArtikliCTE.IDPonuda
                                               LEFT JOIN FaktureCTE ON Ponude.ID = FaktureCTE.IDPonuda AND FaktureCTE.rn = 1
                                               LEFT JOIN FaktureMaloCTE ON Ponude.ID = FaktureMaloCTE.IDPonuda AND FaktureMaloCTE.rn = 1
                                               LEFT JOIN ERacuniCTE ON Ponude.ID = ERacuniCTE.IDDokument AND ERacuniCTE.rn = 1"


            ' For a full load the bounds are parameters set to 00:00:00 on the earliest DatumOd and
            ' 23:59:59 on the latest DatumDo loaded so far, and both comparisons are inclusive.
            If _id_racun = -1 Then
                strSQL = strSQL & " WHERE Ponude.Datum >= @DatumOd AND Ponude.Datum <= @DatumDo "
            Else
                ' The single-ID path has no date condition, so it reads the row even when its
                ' Datum lies outside the loaded range.
                strSQL = strSQL & " WHERE Ponude.ID = " & _id_racun.ToString
            End If
            ' Only the full load uses parameters; the single-ID query embeds the integer ID in the
            ' SQL text.
            Dim sqlCommand As New SQLiteCommand(strSQL, sqlkon)
            If _id_racun = -1 Then
                ' Uses the widest bounds, not the current DatumOd and DatumDo; narrowing to those
                ' happens in memory through m_StringFilter.
                sqlCommand.Parameters.AddWithValue("@DatumOd", New Date(_StariDatumOd.Year, _StariDatumOd.Month, _StariDatumOd.Day, 0, 0, 0))
                sqlCommand.Parameters.AddWithValue("@DatumDo", New Date(_StariDatumDo.Year, _StariDatumDo.Month, _StariDatumDo.Day, 23, 59, 59))
            End If
            ' CloseConnection closes the connection when the reader is closed at the end of the
            ' loop.
            Dim sqlData As SQLiteDataReader = sqlCommand.ExecuteReader(CommandBehavior.CloseConnection)
            '-----------------------------------------------------------------

            '-----------------------------------------------------------------
            Do While sqlData.Read
                ' Each Ponude ID is handled once, however many result rows it appears in.
                If Not arrID.Contains(CInt(sqlData.Item(0))) Then
                    arrID.Add(CInt(sqlData.Item(0)))
                    ' In a full load the table was cleared, so every row is new.
                    If _id_racun = -1 Then
                        novired = m_Tablica.NewRow
                    Else
                        ' An existing row is edited in place so bindings keep pointing at the same
                        ' DataRow object.
                        If m_Tablica.Select("ID = " & _id_racun.ToString).Length = 1 Then
                            ulaz_je_update = True
                            novired = m_Tablica.Select("ID = " & _id_racun.ToString)(0)
                            ' BeginEdit gathers all the writes below into one change, completed by
                            ' EndEdit once every field is set.
                            novired.BeginEdit()
                        Else
                            ulaz_je_update = False
                            novired = m_Tablica.NewRow
                        End If
                    End If
                    ' Copies the first 16 query columns into the first 16 table columns by
                    ' position: ID, Broj, Datum, Partner, Iznos plus Rabat, Rabat, Skonto into
                    ' Popust, Ukupno, Porez, Sveukupno, storno, Broj again into BrojInt,
                    ' BrojDodatno, Komentar, the Rate or PeriodicniIzvrseno ID and the currency
                    ' ID. Column 1 alone is formatted instead of copied.
                    For i = 0 To 15
                        ' Column 1 receives the display number; its raw value is also copied into
                        ' column 11, BrojInt, on a later pass of this loop.
                        If i = 1 Then
                            'BROJ
                            Select Case bOpcijeTvrtka.NumeriranjeRacuna
                                Case Is = 0
                                    ' Same mode 0 layout as in DajBrojPonude: Broj 7 becomes 007,
                                    ' a slash and the four-digit year.
                                    novired.Item(i) = Format(sqlData.Item("Broj"), "00#") & "/" & Format(sqlData.Item("Datum"), "yyyy")
                                Case Is = 1
                                    novired.Item(i) = Format(sqlData.Item("Datum"), "yyyy") & "-" & Format(sqlData.Item("Datum"), "MM") & Format(sqlData.Item("Broj"), "00#")
                                Case Is = 2
                                    ' Mode 2 builds the number from the custom pattern exactly as
                                    ' DajBrojPonude does, reading Broj, Datum and BrojDodatno from
                                    ' the current reader row.
                                    If bOpcijeTvrtka.NumeriranjeCustomString.Length > 0 Then
                                        Dim s_num As String = bOpcijeTvrtka.NumeriranjeCustomString
                                        s_num = s_num.Replace("<G>", Format(sqlData("Datum"), "%y"))
                                        s_num = s_num.Replace("<GG>", Format(sqlData("Datum"), "yy"))
                                        s_num = s_num.Replace("<GGG>", Format(sqlData("Datum"), "yyy"))
                                        s_num = s_num.Replace("<GGGG>", Format(sqlData("Datum"), "yyyy"))

                                        s_num = s_num.Replace("<M>", Format(sqlData("Datum"), "%M"))
                                        s_num = s_num.Replace("<MM>", Format(sqlData("Datum"), "MM"))
                                        s_num = s_num.Replace("<MMM>", Format(sqlData("Datum"), "MMM"))
                                        s_num = s_num.Replace("<MMMM>", Format(sqlData("Datum"), "MMMM"))

                                        s_num = s_num.Replace("<D>", Format(sqlData("Datum"), "%d"))
                                        s_num = s_num.Replace("<DD>", Format(sqlData("Datum"), "dd"))
                                        s_num = s_num.Replace("<DDD>", Format(sqlData("Datum"), "ddd"))
                                        s_num = s_num.Replace("<DDDD>", Format(sqlData("Datum"), "dddd"))


                                        ' The unpadded <B> is replaced before the loop builds the
                                        ' padded tags from <BB> upward.
                                        s_num = s_num.Replace("<B>", sqlData("Broj").ToString())
                                        ' Same padding pass as in DajBrojPonude: the tag of n B's
                                        ' becomes the number padded to at least n digits.
                                        Dim maxlen As Integer = s_num.Length - 1
                                        For j = 1 To maxlen
                                            Dim Zam As String = "<"
                                            For k = 0 To j : Zam = Zam & "B" : Next
                                            Zam = Zam & ">"
                                            Dim FormatBroja As String = String.Empty
                                            For k = 0 To j - 1 : FormatBroja = FormatBroja & "0" : Next
                                            FormatBroja = FormatBroja & "#"
                                            s_num = s_num.Replace(Zam, Format(sqlData("Broj"), FormatBroja))
                                        Next
                                        ' A NULL BrojDodatno converts to an empty string, so both
                                        ' branches remove the tag; a value fills it in.
                                        If sqlData("BrojDodatno").ToString.Length > 0 Then
                                            s_num = s_num.Replace("<DODATNO>", sqlData("BrojDodatno").ToString())
                                        Else
                                            s_num = s_num.Replace("<DODATNO>", String.Empty)
                                        End If
                                        novired.Item(i) = s_num
                                    Else
                                        ' With i = 1, reader column 1 is Broj and column 2 is
                                        ' Datum, so this gives the mode 0 layout.
                                        novired.Item(i) = Format(sqlData.Item(i), "00#") & "/" & Format(sqlData.Item(i + 1), "yyyy")
                                    End If
                            End Select
                        Else
                            ' Plain positional copy for every column but Broj; NULLs arrive as
                            ' DBNull.
                            novired.Item(i) = sqlData.Item(i)
                        End If
                    Next


                    ' A delivery document is linked when DostavniceID is not NULL. Because the
                    ' checks run in the order Dostavnice, DostavniceMalo, AvansRacun, Fakture,
                    ' FaktureMalo and each one overwrites the same four columns, the last kind
                    ' present wins: a row with both a delivery and a Fakture shows the Fakture.
                    If sqlData("DostavniceID").ToString.Length > 0 Then
                        ' The CTE keeps only rn = 1, the highest ID per IDPonuda, so this is the
                        ' newest document of that kind.
                        novired.Item("IDDokument") = sqlData.Item(sqlData.GetOrdinal("DostavniceID"))
                        novired.Item("Vrsta") = 0
                        novired.Item("DatumDokumenta") = sqlData.Item("DostavniceDatum")
                        ' The linked number uses the same numbering mode as the Ponude, applied to
                        ' the document's own number, date and extra text.
                        Select Case bOpcijeTvrtka.NumeriranjeRacuna
                            Case Is = 0
                                novired.Item("BrojDokumenta") = Format(sqlData.Item("DostavniceBroj"), "00#") & "/" & Format(sqlData.Item("DostavniceDatum"), "yyyy")
                            Case Is = 1
                                novired.Item("BrojDokumenta") = Format(sqlData.Item("DostavniceDatum"), "yyyy") & "-" & Format(sqlData.Item("DostavniceDatum"), "MM") & Format(sqlData.Item("DostavniceBroj"), "00#")
                            Case Is = 2
                                If bOpcijeTvrtka.NumeriranjeCustomString.Length > 0 Then
                                    Dim s_num As String = bOpcijeTvrtka.NumeriranjeCustomString
                                    s_num = s_num.Replace("<G>", Format(sqlData("DostavniceDatum"), "%y"))
                                    s_num = s_num.Replace("<GG>", Format(sqlData("DostavniceDatum"), "yy"))
                                    s_num = s_num.Replace("<GGG>", Format(sqlData("DostavniceDatum"), "yyy"))
                                    s_num = s_num.Replace("<GGGG>", Format(sqlData("DostavniceDatum"), "yyyy"))

                                    s_num = s_num.Replace("<M>", Format(sqlData("DostavniceDatum"), "%M"))
                                    s_num = s_num.Replace("<MM>", Format(sqlData("DostavniceDatum"), "MM"))
                                    s_num = s_num.Replace("<MMM>", Format(sqlData("DostavniceDatum"), "MMM"))
                                    s_num = s_num.Replace("<MMMM>", Format(sqlData("DostavniceDatum"), "MMMM"))

                                    s_num = s_num.Replace("<D>", Format(sqlData("DostavniceDatum"), "%d"))
                                    s_num = s_num.Replace("<DD>", Format(sqlData("DostavniceDatum"), "dd"))
                                    s_num = s_num.Replace("<DDD>", Format(sqlData("DostavniceDatum"), "ddd"))
                                    s_num = s_num.Replace("<DDDD>", Format(sqlData("DostavniceDatum"), "dddd"))


                                    ' Same tag handling as for Broj, fed with the delivery number
                                    ' and date.
                                    s_num = s_num.Replace("<B>", sqlData("DostavniceBroj").ToString())
                                    Dim maxlen As Integer = s_num.Length - 1
                                    For j = 1 To maxlen
                                        Dim Zam As String = "<"
                                        For k = 0 To j : Zam = Zam & "B" : Next
                                        Zam = Zam & ">"
                                        Dim FormatBroja As String = String.Empty
                                        For k = 0 To j - 1 : FormatBroja = FormatBroja & "0" : Next
                                        FormatBroja = FormatBroja & "#"
                                        s_num = s_num.Replace(Zam, Format(sqlData("DostavniceBroj"), FormatBroja))
                                    Next

                                    If sqlData("DostavniceDodatno").ToString.Length > 0 Then
                                        s_num = s_num.Replace("<DODATNO>", sqlData("DostavniceDodatno").ToString())
                                    Else
                                        s_num = s_num.Replace("<DODATNO>", String.Empty)
                                    End If
                                    novired.Item("BrojDokumenta") = s_num
                                Else
                                    novired.Item("BrojDokumenta") = Format(sqlData.Item("DostavniceBroj"), "00#") & "/" & Format(sqlData.Item("DostavniceDatum"), "yyyy")
                                End If
                        End Select
                        ' The prefix names the document kind in the shown number: OTPR. here, then
                        ' MAL.OTPR., AV.RN., RN. and MAL.RN. for the later kinds.
                        novired.Item("BrojDokumenta") = "OTPR. " & novired.Item("BrojDokumenta").ToString
                    End If


                    ' Vrsta 1; overrides a Dostavnice link if both exist.
                    If sqlData("DostavniceMaloID").ToString.Length > 0 Then
                        novired.Item("IDDokument") = sqlData.Item(sqlData.GetOrdinal("DostavniceMaloID"))
                        novired.Item("Vrsta") = 1
                        novired.Item("DatumDokumenta") = sqlData.Item("DostavniceMaloDatum")
                        Select Case bOpcijeTvrtka.NumeriranjeRacuna
                            Case Is = 0
                                novired.Item("BrojDokumenta") = Format(sqlData.Item("DostavniceMaloBroj"), "00#") & "/" & Format(sqlData.Item("DostavniceMaloDatum"), "yyyy")
                            Case Is = 1
                                novired.Item("BrojDokumenta") = Format(sqlData.Item("DostavniceMaloDatum"), "yyyy") & "-" & Format(sqlData.Item("DostavniceMaloDatum"), "MM") & Format(sqlData.Item("DostavniceMaloBroj"), "00#")
                            Case Is = 2
                                If bOpcijeTvrtka.NumeriranjeCustomString.Length > 0 Then
                                    Dim s_num As String = bOpcijeTvrtka.NumeriranjeCustomString
                                    s_num = s_num.Replace("<G>", Format(sqlData("DostavniceMaloDatum"), "%y"))
                                    s_num = s_num.Replace("<GG>", Format(sqlData("DostavniceMaloDatum"), "yy"))
                                    s_num = s_num.Replace("<GGG>", Format(sqlData("DostavniceMaloDatum"), "yyy"))
                                    s_num = s_num.Replace("<GGGG>", Format(sqlData("DostavniceMaloDatum"), "yyyy"))

                                    s_num = s_num.Replace("<M>", Format(sqlData("DostavniceMaloDatum"), "%M"))
                                    s_num = s_num.Replace("<MM>", Format(sqlData("DostavniceMaloDatum"), "MM"))
                                    s_num = s_num.Replace("<MMM>", Format(sqlData("DostavniceMaloDatum"), "MMM"))
                                    s_num = s_num.Replace("<MMMM>", Format(sqlData("DostavniceMaloDatum"), "MMMM"))

                                    s_num = s_num.Replace("<D>", Format(sqlData("DostavniceMaloDatum"), "%d"))
                                    s_num = s_num.Replace("<DD>", Format(sqlData("DostavniceMaloDatum"), "dd"))
                                    s_num = s_num.Replace("<DDD>", Format(sqlData("DostavniceMaloDatum"), "ddd"))
                                    s_num = s_num.Replace("<DDDD>", Format(sqlData("DostavniceMaloDatum"), "dddd"))


                                    s_num = s_num.Replace("<B>", sqlData("DostavniceMaloBroj").ToString())
                                    Dim maxlen As Integer = s_num.Length - 1
                                    For j = 1 To maxlen
                                        Dim Zam As String = "<"
                                        For k = 0 To j : Zam = Zam & "B" : Next
                                        Zam = Zam & ">"
                                        Dim FormatBroja As String = String.Empty
                                        For k = 0 To j - 1 : FormatBroja = FormatBroja & "0" : Next
                                        FormatBroja = FormatBroja & "#"
                                        s_num = s_num.Replace(Zam, Format(sqlData("DostavniceMaloBroj"), FormatBroja))
                                    Next

                                    If sqlData("DostavniceMaloDodatno").ToString.Length > 0 Then
                                        s_num = s_num.Replace("<DODATNO>", sqlData("DostavniceMaloDodatno").ToString())
                                    Else
                                        s_num = s_num.Replace("<DODATNO>", String.Empty)
                                    End If
                                    novired.Item("BrojDokumenta") = s_num
                                Else
                                    novired.Item("BrojDokumenta") = Format(sqlData.Item("DostavniceMaloBroj"), "00#") & "/" & Format(sqlData.Item("DostavniceMaloDatum"), "yyyy")
                                End If
                        End Select
                        ' Prefix added after formatting, so it sits in front of whatever layout
                        ' the mode produced.
                        novired.Item("BrojDokumenta") = "MAL.OTPR. " & novired.Item("BrojDokumenta").ToString
                    End If

                    ' Vrsta 4; replaces either delivery link when an AvansRacun exists.
                    If Not sqlData.IsDBNull(sqlData.GetOrdinal("AvansRacunID")) Then
                        novired.Item("IDDokument") = sqlData.Item(sqlData.GetOrdinal("AvansRacunID"))
                        novired.Item("Vrsta") = 4
                        novired.Item("DatumDokumenta") = sqlData.Item("AvansRacunDatum")
                        Select Case bOpcijeTvrtka.NumeriranjeRacuna
                            Case Is = 0
                                novired.Item("BrojDokumenta") = Format(sqlData.Item("AvansRacunBroj"), "00#") & "/" & Format(sqlData.Item("AvansRacunDatum"), "yyyy")
                            Case Is = 1
                                novired.Item("BrojDokumenta") = Format(sqlData.Item("AvansRacunDatum"), "yyyy") & "-" & Format(sqlData.Item("AvansRacunDatum"), "MM") & Format(sqlData.Item("AvansRacunBroj"), "00#")
                            Case Is = 2
                                If bOpcijeTvrtka.NumeriranjeCustomString.Length > 0 Then
                                    Dim s_num As String = bOpcijeTvrtka.NumeriranjeCustomString
                                    s_num = s_num.Replace("<G>", Format(sqlData("AvansRacunDatum"), "%y"))
                                    s_num = s_num.Replace("<GG>", Format(sqlData("AvansRacunDatum"), "yy"))
                                    s_num = s_num.Replace("<GGG>", Format(sqlData("AvansRacunDatum"), "yyy"))
                                    s_num = s_num.Replace("<GGGG>", Format(sqlData("AvansRacunDatum"), "yyyy"))

                                    s_num = s_num.Replace("<M>", Format(sqlData("AvansRacunDatum"), "%M"))
                                    s_num = s_num.Replace("<MM>", Format(sqlData("AvansRacunDatum"), "MM"))
                                    s_num = s_num.Replace("<MMM>", Format(sqlData("AvansRacunDatum"), "MMM"))
                                    s_num = s_num.Replace("<MMMM>", Format(sqlData("AvansRacunDatum"), "MMMM"))

                                    s_num = s_num.Replace("<D>", Format(sqlData("AvansRacunDatum"), "%d"))
                                    s_num = s_num.Replace("<DD>", Format(sqlData("AvansRacunDatum"), "dd"))
                                    s_num = s_num.Replace("<DDD>", Format(sqlData("AvansRacunDatum"), "ddd"))
                                    s_num = s_num.Replace("<DDDD>", Format(sqlData("AvansRacunDatum"), "dddd"))


                                    s_num = s_num.Replace("<B>", sqlData("AvansRacunBroj").ToString())
                                    Dim maxlen As Integer = s_num.Length - 1
                                    For j = 1 To maxlen
                                        Dim Zam As String = "<"
                                        For k = 0 To j : Zam = Zam & "B" : Next
                                        Zam = Zam & ">"
                                        Dim FormatBroja As String = String.Empty
                                        For k = 0 To j - 1 : FormatBroja = FormatBroja & "0" : Next
                                        FormatBroja = FormatBroja & "#"
                                        s_num = s_num.Replace(Zam, Format(sqlData("AvansRacunBroj"), FormatBroja))
                                    Next

                                    If sqlData("AvansRacunDodatno").ToString.Length > 0 Then
                                        s_num = s_num.Replace("<DODATNO>", sqlData("AvansRacunDodatno").ToString())
                                    Else
                                        s_num = s_num.Replace("<DODATNO>", String.Empty)
                                    End If
                                    novired.Item("BrojDokumenta") = s_num
                                Else
                                    novired.Item("BrojDokumenta") = Format(sqlData.Item("AvansRacunBroj"), "00#") & "/" & Format(sqlData.Item("AvansRacunDatum"), "yyyy")
                                End If
                        End Select
                        ' AV.RN. marks this kind in the shown number.
                        novired.Item("BrojDokumenta") = "AV.RN. " & novired.Item("BrojDokumenta").ToString
                    End If


                    ' Vrsta 2; a Fakture link overrides every earlier kind except FaktureMalo,
                    ' which is checked after it.
                    If Not sqlData.IsDBNull(sqlData.GetOrdinal("FaktureID")) Then
                        novired.Item("IDDokument") = sqlData.Item(sqlData.GetOrdinal("FaktureID"))
                        novired.Item("Vrsta") = 2
                        novired.Item("DatumDokumenta") = sqlData.Item("FaktureDatum")
                        Select Case bOpcijeTvrtka.NumeriranjeRacuna
                            Case Is = 0
                                novired.Item("BrojDokumenta") = Format(sqlData.Item("FaktureBroj"), "00#") & "/" & Format(sqlData.Item("FaktureDatum"), "yyyy")
                            Case Is = 1
                                novired.Item("BrojDokumenta") = Format(sqlData.Item("FaktureDatum"), "yyyy") & "-" & Format(sqlData.Item("FaktureDatum"), "MM") & Format(sqlData.Item("FaktureBroj"), "00#")
                            Case Is = 2
                                If bOpcijeTvrtka.NumeriranjeCustomString.Length > 0 Then
                                    Dim s_num As String = bOpcijeTvrtka.NumeriranjeCustomString
                                    s_num = s_num.Replace("<G>", Format(sqlData("FaktureDatum"), "%y"))
                                    s_num = s_num.Replace("<GG>", Format(sqlData("FaktureDatum"), "yy"))
                                    s_num = s_num.Replace("<GGG>", Format(sqlData("FaktureDatum"), "yyy"))
                                    s_num = s_num.Replace("<GGGG>", Format(sqlData("FaktureDatum"), "yyyy"))

                                    s_num = s_num.Replace("<M>", Format(sqlData("FaktureDatum"), "%M"))
                                    s_num = s_num.Replace("<MM>", Format(sqlData("FaktureDatum"), "MM"))
                                    s_num = s_num.Replace("<MMM>", Format(sqlData("FaktureDatum"), "MMM"))
                                    s_num = s_num.Replace("<MMMM>", Format(sqlData("FaktureDatum"), "MMMM"))

                                    s_num = s_num.Replace("<D>", Format(sqlData("FaktureDatum"), "%d"))
                                    s_num = s_num.Replace("<DD>", Format(sqlData("FaktureDatum"), "dd"))
                                    s_num = s_num.Replace("<DDD>", Format(sqlData("FaktureDatum"), "ddd"))
                                    s_num = s_num.Replace("<DDDD>", Format(sqlData("FaktureDatum"), "dddd"))


                                    s_num = s_num.Replace("<B>", sqlData("FaktureBroj").ToString())
                                    Dim maxlen As Integer = s_num.Length - 1
                                    For j = 1 To maxlen
                                        Dim Zam As String = "<"
                                        For k = 0 To j : Zam = Zam & "B" : Next
                                        Zam = Zam & ">"
                                        Dim FormatBroja As String = String.Empty
                                        For k = 0 To j - 1 : FormatBroja = FormatBroja & "0" : Next
                                        FormatBroja = FormatBroja & "#"
                                        s_num = s_num.Replace(Zam, Format(sqlData("FaktureBroj"), FormatBroja))
                                    Next

                                    If sqlData("FaktureDodatno").ToString.Length > 0 Then
                                        s_num = s_num.Replace("<DODATNO>", sqlData("FaktureDodatno").ToString())
                                    Else
                                        s_num = s_num.Replace("<DODATNO>", String.Empty)
                                    End If
                                    novired.Item("BrojDokumenta") = s_num
                                Else
                                    novired.Item("BrojDokumenta") = Format(sqlData.Item("FaktureBroj"), "00#") & "/" & Format(sqlData.Item("FaktureDatum"), "yyyy")
                                End If
                        End Select
                        ' RN. marks this kind in the shown number.
                        novired.Item("BrojDokumenta") = "RN. " & novired.Item("BrojDokumenta").ToString
                    End If


                    ' Vrsta 3, checked last, so FaktureMalo wins over every other linked kind.
                    If Not sqlData.IsDBNull(sqlData.GetOrdinal("FaktureMaloID")) Then
                        novired.Item("IDDokument") = sqlData.Item(sqlData.GetOrdinal("FaktureMaloID"))
                        novired.Item("Vrsta") = 3
                        novired.Item("DatumDokumenta") = sqlData.Item("FaktureMaloDatum")
                        Select Case bOpcijeTvrtka.NumeriranjeRacuna
                            Case Is = 0
                                novired.Item("BrojDokumenta") = Format(sqlData.Item("FaktureMaloBroj"), "00#") & "/" & Format(sqlData.Item("FaktureMaloDatum"), "yyyy")
                            Case Is = 1
                                novired.Item("BrojDokumenta") = Format(sqlData.Item("FaktureMaloDatum"), "yyyy") & "-" & Format(sqlData.Item("FaktureMaloDatum"), "MM") & Format(sqlData.Item("FaktureMaloBroj"), "00#")
                            Case Is = 2
                                If bOpcijeTvrtka.NumeriranjeCustomString.Length > 0 Then
                                    Dim s_num As String = bOpcijeTvrtka.NumeriranjeCustomString
                                    s_num = s_num.Replace("<G>", Format(sqlData("FaktureMaloDatum"), "%y"))
                                    s_num = s_num.Replace("<GG>", Format(sqlData("FaktureMaloDatum"), "yy"))
                                    s_num = s_num.Replace("<GGG>", Format(sqlData("FaktureMaloDatum"), "yyy"))
                                    s_num = s_num.Replace("<GGGG>", Format(sqlData("FaktureMaloDatum"), "yyyy"))

                                    s_num = s_num.Replace("<M>", Format(sqlData("FaktureMaloDatum"), "%M"))
                                    s_num = s_num.Replace("<MM>", Format(sqlData("FaktureMaloDatum"), "MM"))
                                    s_num = s_num.Replace("<MMM>", Format(sqlData("FaktureMaloDatum"), "MMM"))
                                    s_num = s_num.Replace("<MMMM>", Format(sqlData("FaktureMaloDatum"), "MMMM"))

                                    s_num = s_num.Replace("<D>", Format(sqlData("FaktureMaloDatum"), "%d"))
                                    s_num = s_num.Replace("<DD>", Format(sqlData("FaktureMaloDatum"), "dd"))
                                    s_num = s_num.Replace("<DDD>", Format(sqlData("FaktureMaloDatum"), "ddd"))
                                    s_num = s_num.Replace("<DDDD>", Format(sqlData("FaktureMaloDatum"), "dddd"))


                                    s_num = s_num.Replace("<B>", sqlData("FaktureMaloBroj").ToString())
                                    Dim maxlen As Integer = s_num.Length - 1
                                    For j = 1 To maxlen
                                        Dim Zam As String = "<"
                                        For k = 0 To j : Zam = Zam & "B" : Next
                                        Zam = Zam & ">"
                                        Dim FormatBroja As String = String.Empty
                                        For k = 0 To j - 1 : FormatBroja = FormatBroja & "0" : Next
                                        FormatBroja = FormatBroja & "#"
                                        s_num = s_num.Replace(Zam, Format(sqlData("FaktureMaloBroj"), FormatBroja))
                                    Next

                                    If sqlData("FaktureMaloDodatno").ToString.Length > 0 Then
                                        s_num = s_num.Replace("<DODATNO>", sqlData("FaktureMaloDodatno").ToString())
                                    Else
                                        s_num = s_num.Replace("<DODATNO>", String.Empty)
                                    End If
                                    novired.Item("BrojDokumenta") = s_num
                                Else
                                    novired.Item("BrojDokumenta") = Format(sqlData.Item("FaktureMaloBroj"), "00#") & "/" & Format(sqlData.Item("FaktureMaloDatum"), "yyyy")
                                End If

                        End Select
                        ' MAL.RN. marks this kind in the shown number.
                        novired.Item("BrojDokumenta") = "MAL.RN. " & novired.Item("BrojDokumenta").ToString
                    End If
                    ' Named columns after the first 16 are copied by name, so their position in
                    ' the SELECT does not matter.
                    novired.Item("Kvacica") = sqlData.Item("Kvacica")
                    novired.Item("Izradio") = sqlData.Item("Izradio")
                    novired.Item("Model") = sqlData.Item("Model")
                    novired.Item("PozivBroj") = sqlData.Item("PozivBroj")
                    novired.Item("Prolazna") = sqlData.Item("Prolazna")
                    novired.Item("ImaPrivitke") = sqlData.Item("ImaPrivitke")
                    novired.Item("RUC") = sqlData.Item("RUC")
                    novired.Item("IspisJezik") = sqlData.Item("IspisJezik")

                    novired.Item("Tecaj") = sqlData.Item("Tecaj")
                    novired.Item("Jedinica") = sqlData.Item("Jedinica")
                    novired.Item("OznakaValuta") = sqlData.Item("OznakaValuta")
                    ' The query puts an empty string in OznakaValuta when no Valute row matches;
                    ' that is replaced with the base currency's code as of the row's Datum.
                    If novired.Item("OznakaValuta").ToString.Length = 0 Then novired.Item("OznakaValuta") = kGlavna.DajParametarOsnovneValute("Oznaka", CDate(novired.Item("Datum")))

                    ' The base currency is looked up for each row's Datum because the result can
                    ' differ between dates.
                    ID_Osnovne = CInt(kGlavna.DajParametarOsnovneValute("Id", CDate(novired.Item("Datum"))))
                    novired.Item("Ino") = 0
                    ' ifnull in the query turns a NULL IDValuta into -1, which is replaced here
                    ' with the base currency ID so the comparisons below work on a real ID.
                    If novired.Item("IDValute").ToString = "-1" Then novired.Item("IDValute") = ID_Osnovne
                    ' And binds tighter than Or, so Ino becomes 1 when the print language is
                    ' non-zero and not the base language, or when the currency is not the base
                    ' one. IspisJezik 0 with the base currency leaves Ino at 0.
                    If novired.Item("IspisJezik").ToString <> "0" And (CInt(novired.Item("IspisJezik")) <> bTrenutniJezik.DajIDJezikOsnovni()) Or Not (CInt(novired.Item("IDValute")) = ID_Osnovne) Then
                        novired.Item("Ino") = 1
                    End If

                    ' NULL when the row has no ERacuni entry of VrstaDokumenta 4.
                    novired.Item("ElectronicID") = sqlData.Item("ElectronicID")
                    ' The query maps status codes 10, 30, 40, 45, 50 and 60 to fixed labels; any
                    ' other code arrives as NULL.
                    novired.Item("ERacunStatus") = sqlData.Item("ERacuniStatus")
                    ' -4 arrives for a stored operator of -1 or NULL, because the query's CASE
                    ' turns both into -4.
                    novired.Item("IDOperater") = sqlData.Item("IDOperater")

                    ' Empty or "0" rates become 1 before the divisions below, so the conversion
                    ' cannot divide by zero.
                    If (novired.Item("Tecaj").ToString.Length = 0) OrElse (novired.Item("Tecaj").ToString = "0") Then novired.Item("Tecaj") = 1
                    If (novired.Item("Jedinica").ToString.Length = 0) OrElse (novired.Item("Jedinica").ToString = "0") Then novired.Item("Jedinica") = 1

                    ' Only a foreign currency needs conversion; the base currency copies the
                    ' amounts unchanged in the Else branch.
                    If novired.Item("IDValute").ToString.Length > 0 AndAlso novired.Item("IDValute").ToString <> ID_Osnovne.ToString Then
                        ' Selects the direction of conversion: the ratio is Tecaj divided by
                        ' Jedinica, and this flag picks whether the amounts are divided or
                        ' multiplied by it.
                        Dim Manje As Boolean = kGlavna.ValutaJeManjaOdOSnovne(CInt(novired.Item("IDValute")))

                        If Not Manje Then
                            ' Not Manje divides: Tecaj 7.5 with Jedinica 1 turns an Iznos of 750
                            ' into 100. The same rule is applied to each amount column below.
                            novired.Item("IznosValuta") = CDec(novired.Item("Iznos")) / (CDec(novired.Item("Tecaj")) / CDec(novired.Item("Jedinica")))
                        Else
                            ' Manje multiplies: Tecaj 0.5 with Jedinica 1 turns an Iznos of 100
                            ' into 50.
                            novired.Item("IznosValuta") = CDec(novired.Item("Iznos")) * (CDec(novired.Item("Tecaj")) / CDec(novired.Item("Jedinica")))
                        End If

                        If Not Manje Then
                            novired.Item("RabatValuta") = CDec(novired.Item("Rabat")) / (CDec(novired.Item("Tecaj")) / CDec(novired.Item("Jedinica")))
                        Else
                            novired.Item("RabatValuta") = CDec(novired.Item("Rabat")) * (CDec(novired.Item("Tecaj")) / CDec(novired.Item("Jedinica")))
                        End If

                        If Not Manje Then
                            novired.Item("PopustValuta") = CDec(novired.Item("Popust")) / (CDec(novired.Item("Tecaj")) / CDec(novired.Item("Jedinica")))
                        Else
                            novired.Item("PopustValuta") = CDec(novired.Item("Popust")) * (CDec(novired.Item("Tecaj")) / CDec(novired.Item("Jedinica")))
                        End If

                        If Not Manje Then
                            novired.Item("UkupnoValuta") = CDec(novired.Item("Ukupno")) / (CDec(novired.Item("Tecaj")) / CDec(novired.Item("Jedinica")))
                        Else
                            novired.Item("UkupnoValuta") = CDec(novired.Item("Ukupno")) * (CDec(novired.Item("Tecaj")) / CDec(novired.Item("Jedinica")))
                        End If

                        If Not Manje Then
                            novired.Item("PorezValuta") = CDec(novired.Item("Porez")) / (CDec(novired.Item("Tecaj")) / CDec(novired.Item("Jedinica")))
                        Else
                            novired.Item("PorezValuta") = CDec(novired.Item("Porez")) * (CDec(novired.Item("Tecaj")) / CDec(novired.Item("Jedinica")))
                        End If


                        If Not Manje Then
                            novired.Item("SveukupnoValuta") = CDec(novired.Item("Sveukupno")) / (CDec(novired.Item("Tecaj")) / CDec(novired.Item("Jedinica")))
                        Else
                            novired.Item("SveukupnoValuta") = CDec(novired.Item("Sveukupno")) * (CDec(novired.Item("Tecaj")) / CDec(novired.Item("Jedinica")))
                        End If

                        If Not Manje Then
                            novired.Item("RUCValuta") = CDec(novired.Item("RUC")) / (CDec(novired.Item("Tecaj")) / CDec(novired.Item("Jedinica")))
                        Else
                            novired.Item("RUCValuta") = CDec(novired.Item("RUC")) * (CDec(novired.Item("Tecaj")) / CDec(novired.Item("Jedinica")))
                        End If
                    Else
                        ' Base currency rows keep their amounts in the currency columns too, so
                        ' views can always read the currency columns.
                        novired.Item("IznosValuta") = novired.Item("Iznos")
                        novired.Item("RabatValuta") = novired.Item("Rabat")
                        novired.Item("PopustValuta") = novired.Item("Popust")
                        novired.Item("UkupnoValuta") = novired.Item("Ukupno")
                        novired.Item("PorezValuta") = novired.Item("Porez")
                        novired.Item("SveukupnoValuta") = novired.Item("Sveukupno")
                        novired.Item("RUCValuta") = novired.Item("RUC")
                    End If


                    ' Full loads add every row; the single-ID path either closes the edit it
                    ' opened or adds the new row.
                    If _id_racun = -1 Then
                        m_Tablica.Rows.Add(novired)
                    Else
                        ' EndEdit commits the batched changes of the existing row as one change.
                        If ulaz_je_update Then
                            novired.EndEdit()
                            ulaz_je_update = False
                        Else
                            m_Tablica.Rows.Add(novired)
                        End If
                    End If
                End If
            Loop
            ' Closing the reader closes the connection because of CloseConnection.
            sqlData.Close()
            sqlData = Nothing
            '-----------------------------------------------------------------
            sqlkon.Close()
            ' Cleared in both paths, which re-enables totals and item reloads after a full load.
            _Popunjavam = False
            ' Re-attached before the explicit call below, so later edits of single rows update the
            ' totals again.
            AddHandler Me.Tablica.RowChanged, AddressOf Tabla_RowChanged
            ' One recomputation for the whole load; the handler accepts Nothing for both arguments
            ' because it never reads them.
            Tabla_RowChanged(Nothing, Nothing)
            ' In a full load this is the last row added, not a specific one.
            Popuni = novired
        End Using
    End Function

    ''' <summary>
    ''' Rebuilds m_StringFilter from DatumOd, DatumDo, Partner and IDOperater, recomputes the totals
    ''' and returns the filter. The date bounds are widened to whole days, so the filter keeps every
    ''' row of both end days.
    ''' </summary>
    Public Function FilterString() As String
        ' 00:00:00 on DatumOd and 23:59:59 on DatumDo make both ends inclusive for the whole day,
        ' matching the bounds Popuni uses for its query.
        Dim _DatumOd As New Date(m_DatumOd.Year, m_DatumOd.Month, m_DatumOd.Day, 0, 0, 0)
        Dim _DatumDo As New Date(m_DatumDo.Year, m_DatumDo.Month, m_DatumDo.Day, 23, 59, 59)
        ' Vratidatum turns each bound into text for the DataTable expression; the whole filter is
        ' rebuilt from scratch on every call.
        m_StringFilter = "Datum >= " & Vratidatum(_DatumOd, False, True) & " AND Datum <= " & Vratidatum(_DatumDo, True, True)
        If m_Partner > -1 Then
            m_StringFilter = m_StringFilter & " AND Partner = " & m_Partner.ToString
        End If

        ' Only operator IDs above -1 filter; rows loaded with -4 never match an operator filter.
        If _IDOperater > -1 Then
            m_StringFilter = m_StringFilter & " AND IDOperater = " & _IDOperater.ToString
        End If
        ' During the constructor this call does nothing, because _Popunjavam starts as True and
        ' the table does not exist yet.
        Tabla_RowChanged(Nothing, New DataRowChangeEventArgs(Nothing, DataRowAction.Nothing))
        Return m_StringFilter
    End Function

    ''' <summary>
    ''' Shared between FilterString, the two PopuniFilter methods and Tabla_RowChanged; whichever
    ''' ran last defines the rows the totals cover.
    ''' </summary>
    Private m_StringFilter As String = String.Empty

    ''' <summary>
    ''' Recomputes the SUM, MAX, MIN and AVG of Iznos, Rabat, Ukupno, Porez and Sveukupno over rows
    ''' that match m_StringFilter, have a value in that column and have storno = 0. Each setter
    ''' raises PropertyChanged, so bound labels update one by one.
    ''' </summary>
    Private Sub Tabla_RowChanged(sender As Object, e As DataRowChangeEventArgs)
        ' Skipped while a bulk fill or renumbering runs; those paths call it, or let row events
        ' call it, once they finish.
        If Not _Popunjavam Then
            Try
                ' Compute returns DBNull when no row matches, CDec then throws, and the Catch sets
                ' the total to zero; a malformed filter ends the same way.
                IznosSUM = CDec(m_Tablica.Compute("SUM(Iznos)", "Iznos IS NOT NULL  AND " & m_StringFilter & " AND storno = 0"))
            Catch ex As Exception
                IznosSUM = Decimal.Zero
            End Try
            Try
                IznosMAX = CDec(m_Tablica.Compute("MAX(Iznos)", "Iznos IS NOT NULL  AND " & m_StringFilter & " AND storno = 0"))
            Catch ex As Exception
                IznosMAX = Decimal.Zero
            End Try
            Try
                IznosMIN = CDec(m_Tablica.Compute("MIN(Iznos)", "Iznos IS NOT NULL  AND " & m_StringFilter & " AND storno = 0"))
            Catch ex As Exception
                IznosMIN = Decimal.Zero
            End Try
            Try
                IznosAVG = CDec(m_Tablica.Compute("AVG(Iznos)", "Iznos IS NOT NULL  AND " & m_StringFilter & " AND storno = 0"))
            Catch ex As Exception
                IznosAVG = Decimal.Zero
            End Try

            Try
                ' Rabat totals follow the same pattern, each one falling back to zero on no match
                ' or error.
                RabatSUM = CDec(m_Tablica.Compute("SUM(Rabat)", "Rabat IS NOT NULL  AND " & m_StringFilter & " AND storno = 0"))
            Catch ex As Exception
                RabatSUM = Decimal.Zero
            End Try
            Try
                RabatMAX = CDec(m_Tablica.Compute("MAX(Rabat)", "Rabat IS NOT NULL  AND " & m_StringFilter & " AND storno = 0"))
            Catch ex As Exception
                RabatMAX = Decimal.Zero
            End Try
            Try
                RabatMIN = CDec(m_Tablica.Compute("MIN(Rabat)", "Rabat IS NOT NULL  AND " & m_StringFilter & " AND storno = 0"))
            Catch ex As Exception
                RabatMIN = Decimal.Zero
            End Try
            Try
                RabatAVG = CDec(m_Tablica.Compute("AVG(Rabat)", "Rabat IS NOT NULL  AND " & m_StringFilter & " AND storno = 0"))
            Catch ex As Exception
                RabatAVG = Decimal.Zero
            End Try

            Try
                ' Ukupno totals, same pattern and fallback.
                UkupnoSUM = CDec(m_Tablica.Compute("SUM(Ukupno)", "Ukupno IS NOT NULL  AND " & m_StringFilter & " AND storno = 0"))
            Catch ex As Exception
                UkupnoSUM = Decimal.Zero
            End Try
            Try
                UkupnoMAX = CDec(m_Tablica.Compute("MAX(Ukupno)", "Ukupno IS NOT NULL  AND " & m_StringFilter & " AND storno = 0"))
            Catch ex As Exception
                UkupnoMAX = Decimal.Zero
            End Try
            Try
                UkupnoMIN = CDec(m_Tablica.Compute("MIN(Ukupno)", "Ukupno IS NOT NULL  AND " & m_StringFilter & " AND storno = 0"))
            Catch ex As Exception
                UkupnoMIN = Decimal.Zero
            End Try
            Try
                UkupnoAVG = CDec(m_Tablica.Compute("AVG(Ukupno)", "Ukupno IS NOT NULL  AND " & m_StringFilter & " AND storno = 0"))
            Catch ex As Exception
                UkupnoAVG = Decimal.Zero
            End Try

            Try
                ' Porez totals, same pattern and fallback.
                PorezSUM = CDec(m_Tablica.Compute("SUM(Porez)", "Porez IS NOT NULL  AND " & m_StringFilter & " AND storno = 0"))
            Catch ex As Exception
                PorezSUM = Decimal.Zero
            End Try
            Try
                PorezMAX = CDec(m_Tablica.Compute("MAX(Porez)", "Porez IS NOT NULL  AND " & m_StringFilter & " AND storno = 0"))
            Catch ex As Exception
                PorezMAX = Decimal.Zero
            End Try
            Try
                PorezMIN = CDec(m_Tablica.Compute("MIN(Porez)", "Porez IS NOT NULL  AND " & m_StringFilter & " AND storno = 0"))
            Catch ex As Exception
                PorezMIN = Decimal.Zero
            End Try
            Try
                PorezAVG = CDec(m_Tablica.Compute("AVG(Porez)", "Porez IS NOT NULL  AND " & m_StringFilter & " AND storno = 0"))
            Catch ex As Exception
                PorezAVG = Decimal.Zero
            End Try

            Try
                ' Sveukupno totals, same pattern and fallback.
                SveUkupnoSUM = CDec(m_Tablica.Compute("SUM(Sveukupno)", "Sveukupno IS NOT NULL  AND " & m_StringFilter & " AND storno = 0"))
            Catch ex As Exception
                SveUkupnoSUM = Decimal.Zero
            End Try
            Try
                SveUkupnoMAX = CDec(m_Tablica.Compute("MAX(Sveukupno)", "Sveukupno IS NOT NULL  AND " & m_StringFilter & " AND storno = 0"))
            Catch ex As Exception
                SveUkupnoMAX = Decimal.Zero
            End Try
            Try
                SveUkupnoMIN = CDec(m_Tablica.Compute("MIN(Sveukupno)", "Sveukupno IS NOT NULL  AND " & m_StringFilter & " AND storno = 0"))
            Catch ex As Exception
                SveUkupnoMIN = Decimal.Zero
            End Try
            Try
                SveUkupnoAVG = CDec(m_Tablica.Compute("AVG(Sveukupno)", "Sveukupno IS NOT NULL  AND " & m_StringFilter & " AND storno = 0"))
            Catch ex As Exception
                SveUkupnoAVG = Decimal.Zero
            End Try
        End If
    End Sub

#Region "Property's"
    ''' <summary>
    ''' The main table that bound views read. Its rows and schema are owned by this class and
    ''' rebuilt by Popuni.
    ''' </summary>
    Public Property Tablica As DataTable
        Get
            Return Me.m_Tablica
        End Get
        Set(value As DataTable)
        End Set
    End Property

    ''' <summary>
    ''' Replacing the item table is allowed, but PopuniArtikle fills whatever table is set by column
    ''' position, so a replacement needs the same column layout as the one built in
    ''' InicijalizirajTablice.
    ''' </summary>
    Public Property TAblicaArtikli As DataTable
        Get
            Return Me.m_TablicaArtikli
        End Get
        Set(value As DataTable)
            Me.m_TablicaArtikli = value
        End Set
    End Property


    Private m_IznosSUM As Decimal
    ''' <summary>
    ''' Sum of Iznos over the filtered non-storno rows; set only by Tabla_RowChanged, and every set
    ''' raises PropertyChanged even when the value is the same.
    ''' </summary>
    Public Property IznosSUM As Decimal
        Get
            Return Me.m_IznosSUM
        End Get
        Set(value As Decimal)
            Me.m_IznosSUM = value
            NotifyPropertyChanged("IznosSUM")
        End Set
    End Property

    Private m_IznosMAX As Decimal
    Public Property IznosMAX As Decimal
        Get
            Return Me.m_IznosMAX
        End Get
        Set(value As Decimal)
            Me.m_IznosMAX = value
            NotifyPropertyChanged("IznosMAX")
        End Set
    End Property
    Private m_IznosMIN As Decimal
    Public Property IznosMIN As Decimal
        Get
            Return Me.m_IznosMIN
        End Get
        Set(value As Decimal)
            Me.m_IznosMIN = value
            NotifyPropertyChanged("IznosMIN")
        End Set
    End Property
    Private m_IznosAVG As Decimal
    Public Property IznosAVG As Decimal
        Get
            Return Me.m_IznosAVG
        End Get
        Set(value As Decimal)
            Me.m_IznosAVG = value
            NotifyPropertyChanged("IznosAVG")
        End Set
    End Property

    Private m_RabatSUM As Decimal
    Public Property RabatSUM As Decimal
        Get
            Return Me.m_RabatSUM
        End Get
        Set(value As Decimal)
            Me.m_RabatSUM = value
            NotifyPropertyChanged("RabatSUM")
        End Set
    End Property

    Private m_RabatMAX As Decimal
    Public Property RabatMAX As Decimal
        Get
            Return Me.m_RabatMAX
        End Get
        Set(value As Decimal)
            Me.m_RabatMAX = value
            NotifyPropertyChanged("RabatMAX")
        End Set
    End Property
    Private m_RabatMIN As Decimal
    Public Property RabatMIN As Decimal
        Get
            Return Me.m_RabatMIN
        End Get
        Set(value As Decimal)
            Me.m_RabatMIN = value
            NotifyPropertyChanged("RabatMIN")
        End Set
    End Property
    Private m_RabatAVG As Decimal
    Public Property RabatAVG As Decimal
        Get
            Return Me.m_RabatAVG
        End Get
        Set(value As Decimal)
            Me.m_RabatAVG = value
            NotifyPropertyChanged("RabatAVG")
        End Set
    End Property

    ''' <summary>
    ''' The Popust totals follow the same notifying pattern as the others.
    ''' </summary>
    Private m_PopustSUM As Decimal
    Public Property PopustSUM As Decimal
        Get
            Return m_PopustSUM
        End Get
        Set(value As Decimal)
            Me.m_PopustSUM = value
            NotifyPropertyChanged("PopustSUM")
        End Set
    End Property
    Private m_PopustMAX As Decimal
    Public Property PopustMAX As Decimal
        Get
            Return m_PopustMAX
        End Get
        Set(value As Decimal)
            Me.m_PopustMAX = value
            NotifyPropertyChanged("PopustMAX")
        End Set
    End Property
    Private m_PopustMIN As Decimal
    Public Property PopustMIN As Decimal
        Get
            Return m_PopustMIN
        End Get
        Set(value As Decimal)
            Me.m_PopustMIN = value
            NotifyPropertyChanged("PopustMIN")
        End Set
    End Property
    Private m_PopustAVG As Decimal
    Public Property PopustAVG As Decimal
        Get
            Return m_PopustAVG
        End Get
        Set(value As Decimal)
            Me.m_PopustAVG = value
            NotifyPropertyChanged("PopustAVG")
        End Set
    End Property

    ''' <summary>
    ''' Sum of Ukupno over the filtered non-storno rows, notifying on every set.
    ''' </summary>
    Private m_UkupnoSUM As Decimal
    Public Property UkupnoSUM As Decimal
        Get
            Return Me.m_UkupnoSUM
        End Get
        Set(value As Decimal)
            Me.m_UkupnoSUM = value
            NotifyPropertyChanged("UkupnoSUM")
        End Set
    End Property

    Private m_UkupnoMAX As Decimal
    Public Property UkupnoMAX As Decimal
        Get
            Return Me.m_UkupnoMAX
        End Get
        Set(value As Decimal)
            Me.m_UkupnoMAX = value
            NotifyPropertyChanged("UkupnoMAX")
        End Set
    End Property

    Private m_UkupnoMIN As Decimal
    Public Property UkupnoMIN As Decimal
        Get
            Return Me.m_UkupnoMIN
        End Get
        Set(value As Decimal)
            Me.m_UkupnoMIN = value
            NotifyPropertyChanged("UkupnoMIN")
        End Set
    End Property

    Private m_UkupnoAVG As Decimal
    Public Property UkupnoAVG As Decimal
        Get
            Return Me.m_UkupnoAVG
        End Get
        Set(value As Decimal)
            Me.m_UkupnoAVG = value
            NotifyPropertyChanged("UkupnoAVG")
        End Set
    End Property

    ''' <summary>
    ''' Porez totals, notifying on every set.
    ''' </summary>
    Private m_PorezSUM As Decimal
    Public Property PorezSUM As Decimal
        Get
            Return m_PorezSUM
        End Get
        Set(value As Decimal)
            Me.m_PorezSUM = value
            NotifyPropertyChanged("PorezSUM")
        End Set
    End Property
    Private m_PorezMAX As Decimal
    Public Property PorezMAX As Decimal
        Get
            Return m_PorezMAX
        End Get
        Set(value As Decimal)
            Me.m_PorezMAX = value
            NotifyPropertyChanged("PorezMAX")
        End Set
    End Property
    Private m_PorezMIN As Decimal
    Public Property PorezMIN As Decimal
        Get
            Return m_PorezMIN
        End Get
        Set(value As Decimal)
            Me.m_PorezMIN = value
            NotifyPropertyChanged("PorezMIN")
        End Set
    End Property
    Private m_PorezAVG As Decimal
    Public Property PorezAVG As Decimal
        Get
            Return m_PorezAVG
        End Get
        Set(value As Decimal)
            Me.m_PorezAVG = value
            NotifyPropertyChanged("PorezAVG")
        End Set
    End Property

    ''' <summary>
    ''' Sveukupno totals, notifying on every set.
    ''' </summary>
    Private m_SveUkupnoSUM As Decimal
    Public Property SveUkupnoSUM As Decimal
        Get
            Return m_SveUkupnoSUM
        End Get
        Set(value As Decimal)
            Me.m_SveUkupnoSUM = value
            NotifyPropertyChanged("SveUkupnoSUM")
        End Set
    End Property
    Private m_SveUkupnoMAX As Decimal
    Public Property SveUkupnoMAX As Decimal
        Get
            Return m_SveUkupnoMAX
        End Get
        Set(value As Decimal)
            Me.m_SveUkupnoMAX = value
            NotifyPropertyChanged("SveUkupnoMAX")
        End Set
    End Property
    Private m_SveUkupnoMIN As Decimal
    Public Property SveUkupnoMIN As Decimal
        Get
            Return m_SveUkupnoMIN
        End Get
        Set(value As Decimal)
            Me.m_SveUkupnoMIN = value
            NotifyPropertyChanged("SveUkupnoMIN")
        End Set
    End Property
    Private m_SveUkupnoAVG As Decimal
    Public Property SveUkupnoAVG As Decimal
        Get
            Return m_SveUkupnoAVG
        End Get
        Set(value As Decimal)
            Me.m_SveUkupnoAVG = value
            NotifyPropertyChanged("SveUkupnoAVG")
        End Set
    End Property

    ''' <summary>
    ''' Current visible range; it may be narrower than _StariDatumOd and _StariDatumDo, which track
    ''' what was loaded.
    ''' </summary>
    Private m_DatumOd As Date
    Private m_DatumDo As Date
    ''' <summary>
    ''' -1 means every partner.
    ''' </summary>
    Private m_Partner As Integer
    ''' <summary>
    ''' Starts True so the totals code does nothing until the constructor's first Popuni has built
    ''' the table and cleared the flag.
    ''' </summary>
    Private _Popunjavam As Boolean = True
#End Region
#Region "IDispose"
    ''' <summary>
    ''' Ensures the table is disposed and kPonude cleared at most once.
    ''' </summary>
    Private disposedValue As Boolean = False

    ' IDisposable
    Protected Overridable Overloads Sub Dispose(disposing As Boolean)
        ' The same work runs whether disposing is True or False.
        If Not Me.disposedValue Then
            m_Tablica.Dispose()
            ' Clears the shared reference the constructor set, so this instance is no longer
            ' reachable through kPonude.
            kPonude = Nothing
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' No finalizer work remains once Dispose has run.
        GC.SuppressFinalize(Me)
    End Sub

#End Region

    ''' <summary>
    ''' Marks one Ponude as storno in the database and, in the same transaction, unlinks it from
    ''' ServisRacuni and RadniNalogVeza and deletes its Rate and PeriodicniIzvrseno rows of
    ''' VrstaDokumenta 0. Any failure rolls back all of it, shows the message and returns False. The
    ''' in-memory row keeps its old storno value, so it still counts in the totals until it is
    ''' reloaded.
    ''' </summary>
    Public Function StornoPonude(ByVal m_IDFakture As Integer) As Boolean
        Using sqlkon As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Dim sqlTrans As SQLiteTransaction = Nothing
            Try
                sqlkon.Open()
                ' One transaction makes the update and the clean-up succeed or fail together.
                sqlTrans = sqlkon.BeginTransaction
                Dim sqlCom As New SQLiteCommand(String.Empty, sqlkon)
                sqlCom.Transaction = sqlTrans
                sqlCom.CommandText = "UPDATE Ponude SET storno = 1 WHERE ID = " & m_IDFakture.ToString
                ' Exactly one updated row is required; zero, for an unknown ID, raises the
                ' exception below so the transaction is rolled back.
                If sqlCom.ExecuteNonQuery = 1 Then
                    StornoPonude = True
                    'Brise prosle veze sa servisima na ponude
                    sqlCom.CommandText = "UPDATE ServisRacuni SET IDPonuda = -1 WHERE IDPonuda = " & m_IDFakture.ToString
                    ' ServisRacuni links are reset to -1 while RadniNalogVeza links below are set
                    ' to NULL; each table keeps its own value for no link.
                    sqlCom.ExecuteNonQuery()
                    'Brise veze sa radnim nalozima
                    sqlCom.CommandText = "UPDATE RadniNalogVeza SET IDPonuda = NULL WHERE IDPonuda = " & m_IDFakture.ToString
                    sqlCom.ExecuteNonQuery()

                    'RATE -> BRISANJE
                    sqlCom.CommandText = "DELETE FROM Rate WHERE IDDokument = " & m_IDFakture.ToString & " AND VrstaDokumenta = 0"
                    ' Only VrstaDokumenta 0 rows belong to Ponude, so rows with the same
                    ' IDDokument for other document kinds stay.
                    sqlCom.ExecuteNonQuery()
                    sqlCom.CommandText = "DELETE FROM PeriodicniIzvrseno WHERE IDDokument = " & m_IDFakture.ToString & " AND VrstaDokumenta = 0"
                    sqlCom.ExecuteNonQuery()

                    ' Commit comes before AcceptChanges, so the shared article table is marked
                    ' unchanged only once the database write is final.
                    sqlTrans.Commit()
                    kGlavna.TablaArtikli.AcceptChanges()
                Else
                    ' Thrown inside the Try so the Catch below rolls back and reports it like any
                    ' other failure.
                    Throw New Exception("Storniranje ponude nije uspijelo !!!")
                End If
            Catch ex As Exception
                StornoPonude = False
                ' sqlTrans is Nothing when the connection never opened, so there is nothing to
                ' roll back.
                If sqlTrans IsNot Nothing Then sqlTrans.Rollback()
                MsgBox(ex.Message)
            Finally
                sqlkon.Close()
            End Try
        End Using
        ' Logging happens only after a committed change and outside the database transaction.
        If StornoPonude Then
            If bLog IsNot Nothing Then
                Try
                    ' Needs the row in the main table; if it is missing, the exception is
                    ' swallowed and the storno still stands.
                    Dim _DataRow As DataRow = Me.Tablica.Select("ID = " & m_IDFakture.ToString)(0)
                    Dim DCxml As String = bLog.SerijalizirajXML(_DataRow)
                    ' Log code 85 with the number and partner name as text and the row serialised
                    ' as XML.
                    bLog.Upis(85, _DataRow.Item("Broj").ToString & " - " & kGlavna.DajPartnerNaziv(CInt(_DataRow.Item("Partner"))), DCxml, CInt(_DataRow.Item("ID")), -1)
                Catch ex As Exception
                End Try
            End If
        End If
    End Function

    ''' <summary>
    ''' Deletes one Ponude with all its item lines, their Dodatno rows and its attachments, unlinks
    ''' it from ServisRacuni and RadniNalogVeza and removes its Rate and PeriodicniIzvrseno rows,
    ''' all in one transaction. It returns False and rolls back unless exactly one Ponude row was
    ''' deleted. The in-memory row is not removed here; MrezaBrisiPonudu does that.
    ''' </summary>
    Public Function BrisiPonudu(ByVal m_IDFakture As Integer) As Boolean
        Using sqlkon As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Dim sqlTrans As SQLiteTransaction = Nothing
            Try
                sqlkon.Open()
                sqlTrans = sqlkon.BeginTransaction
                Dim sqlCom As New SQLiteCommand(String.Empty, sqlkon)
                sqlCom.Transaction = sqlTrans

                ' Dodatno rows are deleted before their item lines because this subquery finds
                ' them through PonudaArtikli; reversed, it would find nothing and leave them
                ' behind.
                sqlCom.CommandText = "DELETE FROM PonudaArtikliDodatno WHERE ID IN (SELECT ID FROM PonudaArtikli WHERE IDPonuda = " & m_IDFakture.ToString & ")"
                sqlCom.ExecuteNonQuery()
                sqlCom.CommandText = "DELETE FROM PonudaArtikli WHERE IDPonuda = " & m_IDFakture.ToString
                sqlCom.ExecuteNonQuery()

                ' Same order for the Prolazni item lines: their Dodatno rows first, then the
                ' lines.
                sqlCom.CommandText = "DELETE FROM PonudaArtikliProlazniDodatno WHERE ID IN (SELECT ID FROM PonudaArtikliProlazni WHERE IDPonuda = " & m_IDFakture.ToString & ")"
                sqlCom.ExecuteNonQuery()
                sqlCom.CommandText = "DELETE FROM PonudaArtikliProlazni WHERE IDPonuda = " & m_IDFakture.ToString
                sqlCom.ExecuteNonQuery()

                'Brisanje priklopljenih privitaka
                sqlCom.CommandText = "DELETE FROM PonudePrivitci WHERE IDPonuda = " & m_IDFakture.ToString
                ' Attachment rows go in the same transaction, so a rollback restores them too.
                sqlCom.ExecuteNonQuery()

                'Brise prosle veze sa servisima na ponude
                sqlCom.CommandText = "UPDATE ServisRacuni SET IDPonuda = -1 WHERE IDPonuda = " & m_IDFakture.ToString
                ' Links are cleared rather than the linked rows deleted; ServisRacuni uses -1 and
                ' RadniNalogVeza NULL.
                sqlCom.ExecuteNonQuery()
                'Brise veze sa radnim nalozima
                sqlCom.CommandText = "UPDATE RadniNalogVeza SET IDPonuda = NULL WHERE IDPonuda = " & m_IDFakture.ToString
                sqlCom.ExecuteNonQuery()


                sqlCom.CommandText = "DELETE FROM Ponude WHERE ID = " & m_IDFakture.ToString
                ' Everything before this line is still uncommitted, so an unknown ID rolls back
                ' the child deletes as well.
                If sqlCom.ExecuteNonQuery = 1 Then
                    BrisiPonudu = True

                    'RATE -> BRISANJE
                    sqlCom.CommandText = "DELETE FROM Rate WHERE IDDokument = " & m_IDFakture.ToString & " AND VrstaDokumenta = 0"
                    ' Only VrstaDokumenta 0 rows are removed, leaving rows of other document kinds
                    ' with the same ID.
                    sqlCom.ExecuteNonQuery()
                    sqlCom.CommandText = "DELETE FROM PeriodicniIzvrseno WHERE IDDokument = " & m_IDFakture.ToString & " AND VrstaDokumenta = 0"
                    sqlCom.ExecuteNonQuery()
                    sqlTrans.Commit()
                Else
                    ' Thrown inside the Try so the Catch rolls everything back.
                    Throw New Exception("Brisanje ponude nije uspijelo !!!")
                End If
            Catch ex As Exception
                BrisiPonudu = False
                If sqlTrans IsNot Nothing Then sqlTrans.Rollback()
                MsgBox(ex.Message)
            Finally
                sqlkon.Close()
            End Try
        End Using
        ' The log entry is written from the in-memory row, which this method leaves in place, so
        ' it can still be read after the delete.
        If BrisiPonudu Then
            If bLog IsNot Nothing Then
                Try
                    ' If the row is not loaded, the logging exception is swallowed and the delete
                    ' still stands.
                    Dim _DataRow As DataRow = Me.Tablica.Select("ID = " & m_IDFakture.ToString)(0)
                    Dim DCxml As String = bLog.SerijalizirajXML(_DataRow)
                    bLog.Upis(65, _DataRow.Item("Broj").ToString & " - " & kGlavna.DajPartnerNaziv(CInt(_DataRow.Item("Partner"))), DCxml, CInt(_DataRow.Item("ID")), -1)
                Catch ex As Exception
                End Try
            End If
        End If

    End Function

    ''' <summary>
    ''' Renumbers every Ponude of DatumOd's year 1, 2, 3 in Datum order, in one transaction, and
    ''' updates BrojInt and Broj of the loaded rows to match. Returns True and writes log code 86 on
    ''' success; on failure it rolls back, shows the message and returns False.
    ''' </summary>
    Public Function Renumeriraj() As Boolean
        Using sqlkon As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Dim sqlTrans As SQLiteTransaction = Nothing
            Try
                ' Set for the whole run so the row edits below skip total recalculation and item
                ' reloads; Finally clears it.
                _Popunjavam = True
                Dim hashtabla As New Hashtable
                sqlkon.Open()
                sqlTrans = sqlkon.BeginTransaction
                ' The year comes from DatumOd alone, so a range spanning two years renumbers only
                ' its first year. Rows with equal Datum take the order SQLite returns.
                Dim sqlCom As New SQLiteCommand("SELECT ID FROM Ponude WHERE strftime('%Y',datum) = '" & Me.m_DatumOd.Year.ToString & "' ORDER BY Datum", sqlkon)
                sqlCom.Transaction = sqlTrans
                Dim sqlReader As SQLiteDataReader = sqlCom.ExecuteReader
                ' Numbers start at 1 for the earliest Datum of the year and grow by one per row.
                Dim Brojac As Integer = 1
                With sqlReader
                    Do While .Read
                        ' Each ID maps to its new number; IDs are unique, so Add never meets a
                        ' duplicate key.
                        hashtabla.Add(.Item(0), Brojac)
                        Brojac = Brojac + 1
                    Loop
                    .Close()
                End With
                ' Hashtable order is arbitrary, but each ID carries its own number, so the order
                ' of the UPDATEs does not change the result.
                For Each Unos As DictionaryEntry In hashtabla
                    sqlCom.CommandText = "UPDATE Ponude SET Broj = " & Unos.Value.ToString & " WHERE ID = " & Unos.Key.ToString()
                    If sqlCom.ExecuteNonQuery > 0 Then
                        ' Only loaded rows are updated in memory; Ponude outside the loaded range
                        ' change in the database alone.
                        Dim drFak As DataRow() = m_Tablica.Select("ID=" & Unos.Key.ToString())
                        If drFak.Length = 1 Then
                            ' BrojInt is set first because the formatting below reads it back from
                            ' the row.
                            drFak(0).Item("BrojInt") = Unos.Value
                            ' Same formatting rules as Popuni, but fed from the row's BrojInt,
                            ' Datum and BrojDodatno instead of a reader.
                            Select Case bOpcijeTvrtka.NumeriranjeRacuna
                                Case Is = 0
                                    drFak(0).Item("Broj") = Format(drFak(0).Item("BrojInt"), "00#") & "/" & Format(drFak(0).Item("Datum"), "yyyy")
                                Case Is = 1
                                    drFak(0).Item("Broj") = Format(drFak(0).Item("Datum"), "yyyy") & "-" & Format(drFak(0).Item("Datum"), "MM") & Format(drFak(0).Item("BrojInt"), "00#")
                                Case Is = 2
                                    If bOpcijeTvrtka.NumeriranjeCustomString.Length > 0 Then
                                        Dim s_num As String = bOpcijeTvrtka.NumeriranjeCustomString
                                        s_num = s_num.Replace("<G>", Format(drFak(0).Item("Datum"), "%y"))
                                        s_num = s_num.Replace("<GG>", Format(drFak(0).Item("Datum"), "yy"))
                                        s_num = s_num.Replace("<GGG>", Format(drFak(0).Item("Datum"), "yyy"))
                                        s_num = s_num.Replace("<GGGG>", Format(drFak(0).Item("Datum"), "yyyy"))

                                        s_num = s_num.Replace("<M>", Format(drFak(0).Item("Datum"), "%M"))
                                        s_num = s_num.Replace("<MM>", Format(drFak(0).Item("Datum"), "MM"))
                                        s_num = s_num.Replace("<MMM>", Format(drFak(0).Item("Datum"), "MMM"))
                                        s_num = s_num.Replace("<MMMM>", Format(drFak(0).Item("Datum"), "MMMM"))

                                        s_num = s_num.Replace("<D>", Format(drFak(0).Item("Datum"), "%d"))
                                        s_num = s_num.Replace("<DD>", Format(drFak(0).Item("Datum"), "dd"))
                                        s_num = s_num.Replace("<DDD>", Format(drFak(0).Item("Datum"), "ddd"))
                                        s_num = s_num.Replace("<DDDD>", Format(drFak(0).Item("Datum"), "dddd"))


                                        s_num = s_num.Replace("<B>", drFak(0).Item("BrojInt").ToString())
                                        Dim maxlen As Integer = s_num.Length - 1
                                        For i = 1 To maxlen
                                            Dim Zam As String = "<"
                                            For j = 0 To i : Zam = Zam & "B" : Next
                                            Zam = Zam & ">"
                                            Dim FormatBroja As String = String.Empty
                                            For j = 0 To i - 1 : FormatBroja = FormatBroja & "0" : Next
                                            FormatBroja = FormatBroja & "#"
                                            s_num = s_num.Replace(Zam, Format(drFak(0).Item("BrojInt"), FormatBroja))
                                        Next
                                        ' BrojDodatno is optional; NULL removes the tag.
                                        If Not IsDBNull(drFak(0).Item("BrojDodatno")) Then
                                            s_num = s_num.Replace("<DODATNO>", drFak(0).Item("BrojDodatno").ToString())
                                        Else
                                            s_num = s_num.Replace("<DODATNO>", String.Empty)
                                        End If
                                        drFak(0).Item("Broj") = s_num
                                    Else
                                        drFak(0).Item("Broj") = Format(drFak(0).Item("BrojInt"), "00#") & "/" & Format(drFak(0).Item("Datum"), "yyyy")
                                    End If
                            End Select
                        End If
                    End If
                Next
                ' Renumeriraj becomes True only after the commit succeeds.
                sqlTrans.Commit()
                Renumeriraj = True
            Catch exCom As Exception
                Renumeriraj = False
                If sqlTrans IsNot Nothing Then sqlTrans.Rollback()
                MsgBox(exCom.Message)
            Finally
                sqlkon.Close()
                ' Cleared in Finally so later edits update the totals again even after a failure;
                ' nothing here recomputes them at once.
                _Popunjavam = False
            End Try
        End Using

        If Renumeriraj Then
            If bLog IsNot Nothing Then
                Try
                    ' Log code 86 with the renumbered year as text.
                    bLog.Upis(86, " godina " & m_DatumOd.Year.ToString, String.Empty, -1, -1)
                Catch ex As Exception
                End Try
            End If
        End If

    End Function


    ''' <summary>
    ''' Mode in force before the latest set, kept to detect a real change.
    ''' </summary>
    Dim staroNumeriranje As Byte
    ''' <summary>
    ''' Writes the company numbering mode and reformats the loaded Broj values only if the mode
    ''' actually changed; setting the same value does nothing more.
    ''' </summary>
    Public WriteOnly Property Numeriranje As Byte
        Set(value As Byte)
            ' Read before overwriting, so the comparison below sees the old and new modes.
            staroNumeriranje = bOpcijeTvrtka.NumeriranjeRacuna
            bOpcijeTvrtka.NumeriranjeRacuna = value
            ' Comparing against the shared setting skips the full reformat when the value did not
            ' change.
            If Not staroNumeriranje = bOpcijeTvrtka.NumeriranjeRacuna Then
                PromijeniNumeriranje()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Rewrites Broj of every loaded row from BrojInt, Datum and BrojDodatno using the current
    ''' mode, without touching the database. Any error ends the pass silently, leaving the rows it
    ''' had not reached unchanged.
    ''' </summary>
    Private Function PromijeniNumeriranje() As Byte
        Dim i As Integer
        Try
            ' Suppresses totals and item reloads while every row is edited.
            _Popunjavam = True
            ' BeginLoadData pauses notifications and index upkeep for the bulk edit; EndLoadData
            ' in Finally resumes them.
            m_Tablica.BeginLoadData()
            If m_Tablica.Rows.Count > 0 Then
                For i = 0 To m_Tablica.Rows.Count - 1
                    ' A mode outside 0 to 2 matches no case and leaves Broj as it was.
                    Select Case bOpcijeTvrtka.NumeriranjeRacuna
                        Case Is = 0
                            m_Tablica.Rows(i).Item("Broj") = Format(m_Tablica.Rows(i).Item("BrojInt"), "00#") & "/" & Format(m_Tablica.Rows(i).Item("Datum"), "yyyy")
                        Case Is = 1
                            m_Tablica.Rows(i).Item("Broj") = Format(m_Tablica.Rows(i).Item("Datum"), "yyyy") & "-" & Format(m_Tablica.Rows(i).Item("Datum"), "MM") & Format(m_Tablica.Rows(i).Item("BrojInt"), "00#")
                        Case Is = 2
                            If bOpcijeTvrtka.NumeriranjeCustomString.Length > 0 Then
                                Dim s_num As String = bOpcijeTvrtka.NumeriranjeCustomString
                                s_num = s_num.Replace("<G>", Format(m_Tablica.Rows(i).Item("Datum"), "%y"))
                                s_num = s_num.Replace("<GG>", Format(m_Tablica.Rows(i).Item("Datum"), "yy"))
                                s_num = s_num.Replace("<GGG>", Format(m_Tablica.Rows(i).Item("Datum"), "yyy"))
                                s_num = s_num.Replace("<GGGG>", Format(m_Tablica.Rows(i).Item("Datum"), "yyyy"))

                                s_num = s_num.Replace("<M>", Format(m_Tablica.Rows(i).Item("Datum"), "%M"))
                                s_num = s_num.Replace("<MM>", Format(m_Tablica.Rows(i).Item("Datum"), "MM"))
                                s_num = s_num.Replace("<MMM>", Format(m_Tablica.Rows(i).Item("Datum"), "MMM"))
                                s_num = s_num.Replace("<MMMM>", Format(m_Tablica.Rows(i).Item("Datum"), "MMMM"))

                                s_num = s_num.Replace("<D>", Format(m_Tablica.Rows(i).Item("Datum"), "%d"))
                                s_num = s_num.Replace("<DD>", Format(m_Tablica.Rows(i).Item("Datum"), "dd"))
                                s_num = s_num.Replace("<DDD>", Format(m_Tablica.Rows(i).Item("Datum"), "ddd"))
                                s_num = s_num.Replace("<DDDD>", Format(m_Tablica.Rows(i).Item("Datum"), "dddd"))


                                ' BrojInt holds the raw number, so reformatting needs no database
                                ' read.
                                s_num = s_num.Replace("<B>", m_Tablica.Rows(i).Item("BrojInt").ToString())
                                Dim maxlen As Integer = s_num.Length - 1
                                For j = 1 To maxlen
                                    Dim Zam As String = "<"
                                    For k = 0 To j : Zam = Zam & "B" : Next
                                    Zam = Zam & ">"
                                    Dim FormatBroja As String = String.Empty
                                    For k = 0 To j - 1 : FormatBroja = FormatBroja & "0" : Next
                                    FormatBroja = FormatBroja & "#"
                                    s_num = s_num.Replace(Zam, Format(m_Tablica.Rows(i).Item("BrojInt"), FormatBroja))
                                Next
                                If Not IsDBNull(m_Tablica.Rows(i).Item("BrojDodatno")) Then
                                    s_num = s_num.Replace("<DODATNO>", m_Tablica.Rows(i).Item("BrojDodatno").ToString())
                                Else
                                    s_num = s_num.Replace("<DODATNO>", String.Empty)
                                End If
                                m_Tablica.Rows(i).Item("Broj") = s_num
                            Else
                                m_Tablica.Rows(i).Item("Broj") = Format(m_Tablica.Rows(i).Item("BrojInt"), "00#") & "/" & Format(m_Tablica.Rows(i).Item("Datum"), "yyyy")
                            End If
                    End Select
                Next
            End If
        Catch ex As Exception

        Finally
            ' Runs even after an error so the table leaves load mode and totals are enabled again.
            m_Tablica.EndLoadData()
            _Popunjavam = False
        End Try
    End Function

    ''' <summary>
    ''' Sets the default period from 1 January of the current year to the end of today, with all
    ''' partners, then builds the tables, loads them and wires the row events. Fields are written
    ''' directly rather than through the properties so that no setter starts a reload before the
    ''' tables exist.
    ''' </summary>
    Public Sub New()
        ' Registers this instance in the shared kPonude variable, which Dispose clears.
        kPonude = Me
        ' One second past midnight; FilterString and Popuni both widen it to 00:00:00.
        m_DatumOd = New Date(Now.Year, 1, 1, 0, 0, 1)
        _StariDatumOd = m_DatumOd
        ' End of today, so every row dated today falls inside the range.
        m_DatumDo = New Date(Now.Year, Now.Month, Now.Day, 23, 59, 59)
        _StariDatumDo = m_DatumDo

        ' -1 selects every partner.
        m_Partner = -1
        ' Builds the first filter before the table exists; its total recalculation is skipped
        ' because _Popunjavam starts as True.
        FilterString()
        ' Must precede Popuni, which fills the table by column position.
        InicijalizirajTablice()

        ' The full load clears _Popunjavam at its end and computes the first totals.
        Popuni()
        ' RowChanged and RowDeleted both lead to Tabla_RowChanged, so edits and removals keep the
        ' totals current.
        AddHandler Me.Tablica.RowChanged, AddressOf Tabla_RowChanged
        AddHandler Me.Tablica.RowDeleted, AddressOf Tabla_RowChanged
    End Sub

    ''' <summary>
    ''' Raises PropertyChanged with the given property name for bound controls.
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

End Class
