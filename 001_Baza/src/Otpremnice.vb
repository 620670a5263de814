' Keeps an in-memory table of delivery notes loaded from SQLite, plus the line items of one
' selected note, and exposes totals over the currently filtered notes for data binding. When
' Sustav equals Enumi.iSustav.Maloprodaja, every query is rewritten to use the Malo tables
' instead. Popuni loads the widest date range requested so far into m_Tablica. FilterString and
' PopuniFilter narrow what is shown by building a DataTable filter expression, without reloading.
' Tabla_RowChanged then recomputes sums, maxima, minima and averages over that filter and raises
' PropertyChanged for each. The _Popunjavam flag is shared by all of these: while it is True,
' totals and line reloads are skipped, and Popuni clears it at the end. Write operations (paid
' mark, cancel, delete, renumber) change the database first and then mirror the change in the
' loaded rows, and cancel and delete can return stock to Artikli inside the same transaction.
Imports System.ComponentModel
Imports System.Data.SQLite

Public Class Otpremnice : Implements IDisposable, INotifyPropertyChanged
    'privatni objekti
    Private m_Tablica As DataTable
    ''' <summary>
    ''' Line items of the note in _SelektiraniID, refilled in place by PopuniArtikle, so anything
    ''' bound to it keeps the same instance.
    ''' </summary>
    Private m_TablicaArtikli As DataTable
    ''' <summary>
    ''' Backing fields for the twenty-four totals computed by Tabla_RowChanged: SUM, MAX, MIN and
    ''' AVG over six amount columns of the notes that pass m_StringFilter and have storno = 0.
    ''' </summary>
    Private m_IznosSUM As Decimal
    Private m_IznosMAX As Decimal
    Private m_IznosMIN As Decimal
    Private m_IznosAVG As Decimal
    Private m_RabatSUM As Decimal
    Private m_RabatMAX As Decimal
    Private m_RabatMIN As Decimal
    Private m_RabatAVG As Decimal
    Private m_PopustSUM As Decimal
    Private m_PopustMAX As Decimal
    Private m_PopustMIN As Decimal
    Private m_PopustAVG As Decimal
    Private m_UkupnoSUM As Decimal
    Private m_UkupnoMAX As Decimal
    Private m_UkupnoMIN As Decimal
    Private m_UkupnoAVG As Decimal
    Private m_PorezSUM As Decimal
    Private m_PorezMAX As Decimal
    Private m_PorezMIN As Decimal
    Private m_PorezAVG As Decimal
    Private m_SveUkupnoSUM As Decimal
    Private m_SveUkupnoMAX As Decimal
    Private m_SveUkupnoMIN As Decimal
    Private m_SveUkupnoAVG As Decimal
    ''' <summary>
    ''' Range the caller wants to see. Only the day part counts, because FilterString stretches it
    ''' to 00:00:00 on the first day and 23:59:59 on the last.
    ''' </summary>
    Private m_DatumOd As Date
    Private m_DatumDo As Date
    ''' <summary>
    ''' Partner ID to filter on; -1, set by the constructor, leaves the partner condition out.
    ''' </summary>
    Private m_Partner As Integer
    ''' <summary>
    ''' Current filter in DataTable expression syntax. It is the row condition for every Compute in
    ''' Tabla_RowChanged and is what BindFilter returns.
    ''' </summary>
    Private m_StringFilter As String = String.Empty
    ''' <summary>
    ''' Per the formatting code, mode 0 writes the number padded to at least three digits, a slash
    ''' and the four-digit year. Mode 1 writes the year, a dash, the two-digit month and the padded
    ''' number. Mode 2 fills the template in bOpcijeTvrtka.NumeriranjeCustomString and falls back to
    ''' mode 0 when that template is empty.
    ''' </summary>
    Private _Numeriranje As Byte = 0 '0 = 2015-02; 1 = 2015-02000123; 2 = custom
    ''' <summary>
    ''' Compared with Enumi.iSustav.Maloprodaja wherever SQL is built; on a match, table names are
    ''' rewritten to their Malo variants, otherwise the plain tables are used.
    ''' </summary>
    Private _Sustav As Integer = 0
    ''' <summary>
    ''' True while the table is being filled or renumbered. It starts True, so the constructor's
    ''' early FilterString call does not aggregate over a table that does not exist yet; Popuni sets
    ''' it to False when done.
    ''' </summary>
    Private _Popunjavam As Boolean = True
    ''' <summary>
    ''' A value of -1 means no filter on that column. The delivery-person and vehicle IDs only take
    ''' effect when bOpcijeOperater.DostavniceDostavljac is True.
    ''' </summary>
    Private _IDDostavljac As Integer = -1
    Private _IDVozilo As Integer = -1
    ''' <summary>
    ''' ID of the note whose lines PopuniArtikle loads; -1 empties the line table.
    ''' </summary>
    Private _SelektiraniID As Integer = -1
    ''' <summary>
    ''' Widest range ever passed to Popuni. The DatumOd and DatumDo setters only push these outward,
    ''' so narrowing the visible range filters the loaded rows instead of reloading them.
    ''' </summary>
    Private _StariDatumOd As Date
    Private _StariDatumDo As Date
    Private _IDOperater As Integer = -1

    'eventovi
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Changing the delivery person only rebuilds the filter and the totals; no rows are reloaded.
    ''' </summary>
    Public Property IDDostavljac As Integer
        Get
            Return _IDDostavljac
        End Get
        Set(ByVal value As Integer)
            _IDDostavljac = value
            FilterString()
        End Set
    End Property

    ''' <summary>
    ''' Same as IDDostavljac: filter and totals only, and only effective under the
    ''' DostavniceDostavljac option.
    ''' </summary>
    Public Property IDVozilo As Integer
        Get
            Return _IDVozilo
        End Get
        Set(ByVal value As Integer)
            _IDVozilo = value
            FilterString()
        End Set
    End Property

    ''' <summary>
    ''' Setting the ID reloads the lines at once unless a fill is in progress, so a selection change
    ''' during Popuni issues no line query.
    ''' </summary>
    Public Property SelektiraniID As Integer
        Get
            Return _SelektiraniID
        End Get
        Set(ByVal value As Integer)
            _SelektiraniID = value
            If _Popunjavam = False Then
                PopuniArtikle()
            End If
        End Set
    End Property

    ''' <summary>
    ''' The setter discards the value, so callers always receive the instance created in
    ''' InicijalizirajTablice.
    ''' </summary>
    Public Property TAblicaArtikli As DataTable
        Get
            Return m_TablicaArtikli
        End Get
        Set(ByVal value As DataTable)

        End Set
    End Property

    ''' <summary>
    ''' Public access to the fill flag. Setting it True from outside suppresses totals and line
    ''' reloads until Popuni resets it.
    ''' </summary>
    Public Property Popunjavam As Boolean
        Get
            Return _Popunjavam
        End Get
        Set(ByVal value As Boolean)
            _Popunjavam = value
        End Set
    End Property

    ''' <summary>
    ''' Switching between the plain and the retail tables reloads the notes at once for the stored
    ''' widest range. The line table is not reloaded here.
    ''' </summary>
    Public Property Sustav As Integer
        Get
            Return _Sustav
        End Get
        Set(ByVal value As Integer)
            _Sustav = value
            Me.Popuni()
        End Set
    End Property

    ''' <summary>
    ''' Returns the filter last built by FilterString or PopuniFilter; assignments are ignored.
    ''' </summary>
    Public Property BindFilter As String
        Get
            Return m_StringFilter
        End Get
        Set(ByVal value As String)

        End Set
    End Property

    ''' <summary>
    ''' Moving the start earlier than any loaded start triggers a reload, but only when no fill is
    ''' running; otherwise the new start only affects the filter. Moving it later never reloads,
    ''' because those rows are already in memory. Example: with notes loaded from the first day of
    ''' the year, setting the tenth day just filters, while setting a day in the previous year
    ''' reloads.
    ''' </summary>
    Public Property DatumOd As Date
        Get
            Return m_DatumOd
        End Get
        Set(ByVal value As Date)
            m_DatumOd = value
            If Me._Popunjavam = False AndAlso Me._StariDatumOd > m_DatumOd Then
                _StariDatumOd = m_DatumOd
                If Me._Popunjavam = False Then
                    Me.Popuni()
                End If
            End If
            FilterString()
        End Set
    End Property

    ''' <summary>
    ''' Unlike DatumOd, the stored end is widened even while a fill is running; only the reload
    ''' waits until _Popunjavam is False. FilterString runs in every case, so the totals follow the
    ''' new range.
    ''' </summary>
    Public Property DatumDo As Date
        Get
            Return m_DatumDo
        End Get
        Set(ByVal value As Date)
            m_DatumDo = value
            If Me._StariDatumDo < m_DatumDo Then
                _StariDatumDo = m_DatumDo
                If Me._Popunjavam = False Then
                    Me.Popuni()
                End If
            End If

            FilterString()
        End Set
    End Property

    ''' <summary>
    ''' Filter-only change; -1 removes the partner condition.
    ''' </summary>
    Public Property Partner As Integer
        Get
            Return m_Partner
        End Get
        Set(ByVal value As Integer)
            m_Partner = value
            FilterString()
        End Set
    End Property

    ''' <summary>
    ''' Filter-only change. Popuni turns a stored operator of -1 into -4, so such notes never match
    ''' a non-negative operator filter.
    ''' </summary>
    Public Property IDOperater As Integer
        Get
            Return _IDOperater
        End Get
        Set(ByVal value As Integer)
            _IDOperater = value
            FilterString()
        End Set
    End Property


    ''' <summary>
    ''' Same pattern as TAblicaArtikli: assignments are discarded and the table is refreshed in
    ''' place. The constructor attaches Tabla_RowChanged to its RowChanged and RowDeleted events.
    ''' </summary>
    Public Property Tablica As DataTable
        Get
            Return m_Tablica
        End Get
        Set(ByVal value As DataTable)

        End Set
    End Property

    ''' <summary>
    ''' This and the following twenty-three total properties only store the value and raise
    ''' PropertyChanged with their own name. Tabla_RowChanged is their only writer in this class.
    ''' </summary>
    Public Property IznosSUM As Decimal
        Get
            Return m_IznosSUM
        End Get
        Set(ByVal value As Decimal)
            m_IznosSUM = value
            NotifyPropertyChanged("IznosSUM")
        End Set
    End Property

    Public Property IznosMAX As Decimal
        Get
            Return m_IznosMAX
        End Get
        Set(ByVal value As Decimal)
            m_IznosMAX = value
            NotifyPropertyChanged("IznosMAX")
        End Set
    End Property

    Public Property IznosMIN As Decimal
        Get
            Return m_IznosMIN
        End Get
        Set(ByVal value As Decimal)
            m_IznosMIN = value
            NotifyPropertyChanged("IznosMIN")
        End Set
    End Property

    Public Property IznosAVG As Decimal
        Get
            Return m_IznosAVG
        End Get
        Set(ByVal value As Decimal)
            m_IznosAVG = value
            NotifyPropertyChanged("IznosAVG")
        End Set
    End Property

    Public Property RabatSUM As Decimal
        Get
            Return m_RabatSUM
        End Get
        Set(ByVal value As Decimal)
            m_RabatSUM = value
            NotifyPropertyChanged("RabatSUM")
        End Set
    End Property

    Public Property RabatMAX As Decimal
        Get
            Return m_RabatMAX
        End Get
        Set(ByVal value As Decimal)
            m_RabatMAX = value
            NotifyPropertyChanged("RabatMAX")
        End Set
    End Property

    Public Property RabatMIN As Decimal
        Get
            Return m_RabatMIN
        End Get
        Set(ByVal value As Decimal)
            m_RabatMIN = value
            NotifyPropertyChanged("RabatMIN")
        End Set
    End Property

    Public Property RabatAVG As Decimal
        Get
            Return m_RabatAVG
        End Get
        Set(ByVal value As Decimal)
            m_RabatAVG = value
            NotifyPropertyChanged("RabatAVG")
        End Set
    End Property

    Public Property PopustSUM As Decimal
        Get
            Return m_PopustSUM
        End Get
        Set(ByVal value As Decimal)
            m_PopustSUM = value
            NotifyPropertyChanged("PopustSUM")
        End Set
    End Property

    Public Property PopustMAX As Decimal
        Get
            Return m_PopustMAX
        End Get
        Set(ByVal value As Decimal)
            m_PopustMAX = value
            NotifyPropertyChanged("PopustMAX")
        End Set
    End Property

    Public Property PopustMIN As Decimal
        Get
            Return m_PopustMIN
        End Get
        Set(ByVal value As Decimal)
            m_PopustMIN = value
            NotifyPropertyChanged("PopustMIN")
        End Set
    End Property

    Public Property PopustAVG As Decimal
        Get
            Return m_PopustAVG
        End Get
        Set(ByVal value As Decimal)
            m_PopustAVG = value
            NotifyPropertyChanged("PopustAVG")
        End Set
    End Property

    Public Property UkupnoSUM As Decimal
        Get
            Return m_UkupnoSUM
        End Get
        Set(ByVal value As Decimal)
            m_UkupnoSUM = value
            NotifyPropertyChanged("UkupnoSUM")
        End Set
    End Property

    Public Property UkupnoMAX As Decimal
        Get
            Return m_UkupnoMAX
        End Get
        Set(ByVal value As Decimal)
            m_UkupnoMAX = value
            NotifyPropertyChanged("UkupnoMAX")
        End Set
    End Property

    Public Property UkupnoMIN As Decimal
        Get
            Return m_UkupnoMIN
        End Get
        Set(ByVal value As Decimal)
            m_UkupnoMIN = value
            NotifyPropertyChanged("UkupnoMIN")
        End Set
    End Property

    Public Property UkupnoAVG As Decimal
        Get
            Return m_UkupnoAVG
        End Get
        Set(ByVal value As Decimal)
            m_UkupnoAVG = value
            NotifyPropertyChanged("UkupnoAVG")
        End Set
    End Property

    Public Property PorezSUM As Decimal
        Get
            Return m_PorezSUM
        End Get
        Set(ByVal value As Decimal)
            m_PorezSUM = value
            NotifyPropertyChanged("PorezSUM")
        End Set
    End Property

    Public Property PorezMAX As Decimal
        Get
            Return m_PorezMAX
        End Get
        Set(ByVal value As Decimal)
            m_PorezMAX = value
            NotifyPropertyChanged("PorezMAX")
        End Set
    End Property

    Public Property PorezMIN As Decimal
        Get
            Return m_PorezMIN
        End Get
        Set(ByVal value As Decimal)
            m_PorezMIN = value
            NotifyPropertyChanged("PorezMIN")
        End Set
    End Property

    Public Property PorezAVG As Decimal
        Get
            Return m_PorezAVG
        End Get
        Set(ByVal value As Decimal)
            m_PorezAVG = value
            NotifyPropertyChanged("PorezAVG")
        End Set
    End Property

    Public Property SveUkupnoSUM As Decimal
        Get
            Return m_SveUkupnoSUM
        End Get
        Set(ByVal value As Decimal)
            m_SveUkupnoSUM = value
            NotifyPropertyChanged("SveUkupnoSUM")
        End Set
    End Property

    Public Property SveUkupnoMAX As Decimal
        Get
            Return m_SveUkupnoMAX
        End Get
        Set(ByVal value As Decimal)
            m_SveUkupnoMAX = value
            NotifyPropertyChanged("SveUkupnoMAX")
        End Set
    End Property

    Public Property SveUkupnoMIN As Decimal
        Get
            Return m_SveUkupnoMIN
        End Get
        Set(ByVal value As Decimal)
            m_SveUkupnoMIN = value
            NotifyPropertyChanged("SveUkupnoMIN")
        End Set
    End Property

    Public Property SveUkupnoAVG As Decimal
        Get
            Return m_SveUkupnoAVG
        End Get
        Set(ByVal value As Decimal)
            m_SveUkupnoAVG = value
            NotifyPropertyChanged("SveUkupnoAVG")
        End Set
    End Property

    ''' <summary>
    ''' Creates both tables with a fixed column order that the loaders rely on. Popuni copies reader
    ''' columns 0 to 14 into the first fifteen columns here by position. PopuniArtikle copies every
    ''' reader column by position and then sets rbr. Inserting or moving a column before those
    ''' positions would put data into the wrong columns. The function returns no value.
    ''' </summary>
    Private Function InicijalizirajTablice() As Byte

        m_Tablica = New DataTable
        With m_Tablica.Columns
            .Add("ID", GetType(Integer))
            ' The local auto-increment only applies to rows added without an ID; Popuni overwrites
            ' ID with the database key.
            .Item(0).AutoIncrement = True
            .Item(0).AutoIncrementStep = 1
            .Add("Broj", GetType(String))
            .Add("Datum", GetType(Date))
            .Add("Partner", GetType(Integer))
            .Add("Iznos", GetType(Decimal))
            .Add("Rabat", GetType(Decimal))
            .Add("Popust", GetType(Decimal))
            .Add("Ukupno", GetType(Decimal))
            .Add("Porez", GetType(Decimal))
            .Add("Sveukupno", GetType(Decimal))
            .Add("storno", GetType(Integer))
            ' Holds the raw sequential number. Broj holds the text built from it according to
            ' _Numeriranje, and both Renumeriraj and Numeriranje rebuild Broj from this column.
            .Add("BrojInt", GetType(Integer))
            .Add("BrojDodatno", GetType(String))
            .Add("Komentar", GetType(String))
            .Add("IDFaktura", GetType(Integer))
            ' Formatted number of the linked invoice, built in Popuni the same way as Broj.
            .Add("Racun", GetType(String))
            .Add("DatumFaktura", GetType(Date))
            .Add("Kvacica", GetType(Integer))
            ' Paid mark toggled by Kvacica and KvacicaDatum: 0 is unmarked and 1 is marked.
            .Item("Kvacica").DefaultValue = 0
            .Add("IDDostavljac", GetType(Integer))
            .Add("IDVozilo", GetType(Integer))
            .Add("Izradio", GetType(String))
            .Add("ImaPrivitke", GetType(Integer))
            .Add("RUC", GetType(Decimal))
            .Add("ElectronicID", GetType(Integer))
            .Add("ERacunStatus", GetType(String))
            .Add("IDOperater", GetType(Integer))
            .Add("PlacenoDatum", GetType(Date))
        End With

        m_TablicaArtikli = New DataTable("Artikli")

        With m_TablicaArtikli.Columns
            .Clear()
            .Add("Sifra", GetType(String))
            .Add("Naziv", GetType(String))
            .Add("Kolicina", GetType(Decimal))
            .Add("NabCijena", GetType(Decimal))
            .Add("Rabat", GetType(Decimal))
            .Add("Cijena", GetType(Decimal))
            .Add("Iznos", GetType(Decimal))
            .Add("Popust", GetType(Decimal))
            .Add("Porez", GetType(Decimal))
            .Add("Ukupno", GetType(Decimal))
            .Add("RUC", GetType(Decimal))
            .Add("artikal", GetType(Integer))
            ' Dodatno1 to Dodatno8 are text and Dodatno9 and Dodatno10 are decimals, matching the
            ' twenty-two columns the line query returns. rbr follows as the twenty-third column
            ' and is filled by a counter, not by the reader.
            For i As Integer = 1 To 8
                .Add("Dodatno" & i.ToString, GetType(String))
            Next
            For i As Integer = 9 To 10
                .Add("Dodatno" & i.ToString, GetType(Decimal))
            Next
            .Add("rbr", GetType(Integer))
        End With
    End Function

    ''' <summary>
    ''' Reloads the lines of the note in _SelektiraniID, or just empties the table when the ID is
    ''' below zero. Values are copied by position, so the SELECT list must match the column order
    ''' from InicijalizirajTablice. Errors are shown in a message box, and any rows added before the
    ''' failure are kept. The function returns no value.
    ''' </summary>
    Public Function PopuniArtikle() As Byte
        If _SelektiraniID > -1 Then
            Using conn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
                Try
                    ' Cleared first, so after a failed query the table no longer holds lines of
                    ' the previously selected note.
                    Me.m_TablicaArtikli.Rows.Clear()
                    conn.Open()
                    Dim brojac As Integer = 1
                    ' Iznos is computed as Cijena times Kolicina. RUC subtracts the discount and
                    ' the purchase value, and a missing purchase price counts as 0. Example:
                    ' Cijena 10, Kolicina 3, Skonto 2 and CijenaNabava 6 give Iznos 30 and RUC 30
                    ' - 2 - 18 = 10. The LEFT OUTER JOIN leaves Dodatno1 to Dodatno10 null for
                    ' lines without an extra-data row.
                    Dim strSQL As String = "SELECT Sifra, Naziv, Kolicina, NabCijena, Rabat, Cijena, (Cijena * Kolicina), Skonto, PorezIznos, Ukupno," _
                        & "((Cijena * Kolicina) - Skonto )- (ifnull(CijenaNabava,0) * Kolicina) AS RUC, artikal, Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Dodatno7, Dodatno8, Dodatno9, Dodatno10" _
                        & " FROM DostavnicaArtikli LEFT OUTER JOIN DostavnicaArtikliDodatno ON DostavnicaArtikli.ID = DostavnicaArtikliDodatno.ID" _
                        & " WHERE IDDostavnica = " & _SelektiraniID.ToString _
                        & " ORDER BY rbr"
                    If _Sustav = Enumi.iSustav.Maloprodaja Then
                        ' Replacing every occurrence also turns DostavnicaArtikliDodatno into
                        ' DostavnicaMaloArtikliDodatno, so the join switches to the retail
                        ' extra-data table as well.
                        strSQL = strSQL.Replace("DostavnicaArtikli", "DostavnicaMaloArtikli")
                    End If
                    Dim CitacReda As SQLiteDataReader = New SQLiteCommand(strSQL, conn).ExecuteReader(CommandBehavior.CloseConnection)
                    Dim red As DataRow = Nothing
                    While CitacReda.Read() = True
                        red = m_TablicaArtikli.NewRow
                        For i = 0 To CitacReda.FieldCount - 1
                            red(i) = CitacReda(i)
                        Next
                        ' rbr is renumbered 1, 2, 3 in stored rbr order, so any gaps in the stored
                        ' values close up in the table.
                        red("rbr") = brojac
                        m_TablicaArtikli.Rows.Add(red)
                        brojac += 1
                    End While
                    CitacReda.Close()
                    CitacReda = Nothing
                Catch ex As Exception
                    MsgBox(ex.Message)
                Finally
                    conn.Close()
                End Try
            End Using
        Else
            m_TablicaArtikli.Rows.Clear()
        End If
    End Function

    ''' <summary>
    ''' Builds a filter from the date, partner, delivery-person and vehicle conditions, plus the IDs
    ''' of notes that have at least one matching line. Lines with artikal = 1 are matched against
    ''' strArtikli and lines with artikal = 0 against strUsluge. Both arguments are raw SQL
    ''' conditions appended after AND, so they must be valid against the line and header tables. The
    ''' result becomes the current filter, the totals are recomputed, and the string is returned.
    ''' </summary>
    Public Function PopuniFilter(ByVal strArtikli As String, ByVal strUsluge As String) As String
        Dim Povrat As String = String.Empty
        If strArtikli Is Nothing Then strArtikli = String.Empty
        If strUsluge Is Nothing Then strUsluge = String.Empty
        Dim StringOtpremnice As String = String.Empty
        Using conn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                Dim IDFirst As Boolean
                conn.Open()
                Dim strSQL As String = String.Empty
                ' When both conditions are present, the two SELECTs are joined with UNION, which
                ' already drops duplicate IDs. GROUP BY is appended after the last SELECT.
                If strArtikli.Length > 0 Then strSQL &= "SELECT Dostavnice.ID FROM DostavnicaArtikli LEFT JOIN Dostavnice ON DostavnicaArtikli.IDDostavnica = Dostavnice.ID WHERE artikal = 1 AND " & strArtikli
                If strUsluge.Length > 0 And strArtikli.Length > 0 Then strSQL &= " UNION "
                If strUsluge.Length > 0 Then strSQL &= "SELECT Dostavnice.ID FROM DostavnicaArtikli LEFT JOIN Dostavnice ON DostavnicaArtikli.IDDostavnica = Dostavnice.ID WHERE artikal = 0 AND " & strUsluge
                If strUsluge.Length > 0 Or strArtikli.Length > 0 Then strSQL &= " GROUP BY Dostavnice.ID"

                ' Dostavnice is replaced everywhere, including the qualified Dostavnice.ID. The
                ' line table is matched with its leading space.
                If _Sustav = Enumi.iSustav.Maloprodaja Then
                    strSQL = strSQL.Replace("Dostavnice", "DostavniceMalo")
                    strSQL = strSQL.Replace(" DostavnicaArtikli", " DostavnicaMaloArtikli")
                End If

                Dim CitacReda As SQLiteDataReader = New SQLiteCommand(strSQL, conn).ExecuteReader(CommandBehavior.CloseConnection)
                While CitacReda.Read() = True
                    ' Builds an OR chain; for example, IDs 3 and 8 give ID = 3 OR ID = 8.
                    If IDFirst = False Then
                        StringOtpremnice = "ID = " & CitacReda(0).ToString
                        IDFirst = True
                    Else
                        StringOtpremnice &= " OR ID = " & CitacReda(0).ToString
                    End If
                End While
                CitacReda.Close()
                CitacReda = Nothing
            Catch ex As SQLiteException
                MsgBox(ex.Message)
            Finally
                conn.Close()
            End Try
        End Using

        ' Unlike FilterString, the stored dates are used without rounding to whole days, and no
        ' operator condition is added.
        Povrat = "Datum >= " & Vratidatum(m_DatumOd, False, True) & " AND Datum <= " & Vratidatum(m_DatumDo, True, True)
        If m_Partner > -1 Then
            Povrat &= " AND Partner = " & m_Partner.ToString
        End If

        If bOpcijeOperater.DostavniceDostavljac = True And _IDDostavljac > -1 Then
            Povrat &= " AND IDDostavljac = " & _IDDostavljac.ToString
        End If
        If bOpcijeOperater.DostavniceDostavljac = True And _IDVozilo > -1 Then
            Povrat &= " AND IDVozilo = " & _IDVozilo.ToString
        End If

        ' With no matching note, the clause ID = -1 is used instead of dropping the ID
        ' restriction, so a search with no hits does not fall back to every note in the range.
        If StringOtpremnice.Length > 0 Then
            Povrat &= " AND (" & StringOtpremnice & ")"
        Else
            Povrat &= " AND ID = -1"
        End If


        m_StringFilter = Povrat

        ' Tabla_RowChanged ignores its sender and arguments; this call just recomputes the totals
        ' against the new filter.
        Tabla_RowChanged(Nothing, New DataRowChangeEventArgs(Nothing, DataRowAction.Nothing))
        Return Povrat

    End Function

    ''' <summary>
    ''' Toggles the paid mark of one loaded note and records or clears the payment date. A mark of 0
    ''' becomes 1 with PlacenoDatum set to kvacica_datum; any other value becomes 0 with
    ''' PlacenoDatum set to NULL. The database row is updated first and the DataRow only after that
    ''' succeeds, which fires RowChanged and refreshes the totals. Returns False and shows the
    ''' message on any error, including a null Kvacica in the row.
    ''' </summary>
    Public Function KvacicaDatum(ByVal redak As DataRow, ByVal kvacica_datum As Date) As Boolean
        Using conn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                Dim kvacica_status As Integer
                conn.Open()
                ' kvacica_status starts at 0, so only a current 0 flips to 1.
                If CInt(redak("Kvacica")) = 0 Then
                    kvacica_status = 1
                End If


                Dim strsql As String = "UPDATE Dostavnice SET Kvacica = " & kvacica_status.ToString & ", PlacenoDatum = @Datum WHERE ID = " & redak("ID").ToString

                If _Sustav = Enumi.iSustav.Maloprodaja Then
                    strsql = strsql.Replace("Dostavnice", "DostavniceMalo")
                End If

                Dim command As SQLiteCommand = New SQLiteCommand(strsql, conn)
                If kvacica_status = 1 Then
                    command.Parameters.AddWithValue("@Datum", kvacica_datum)
                Else
                    command.Parameters.AddWithValue("@Datum", DBNull.Value)
                End If
                command.ExecuteNonQuery()

                redak("Kvacica") = kvacica_status
                ' Copies back exactly what was written: the date when marking, DBNull when
                ' clearing.
                redak("PlacenoDatum") = command.Parameters(0).Value
                KvacicaDatum = True
            Catch ex As Exception
                KvacicaDatum = False
                MsgBox(ex.Message)
            Finally
                conn.Close()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Same toggle as KvacicaDatum, but PlacenoDatum is left unchanged in both the database and the
    ''' row.
    ''' </summary>
    Public Function Kvacica(ByVal redak As DataRow) As Boolean
        Using conn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                Dim kvacica_status As Integer
                conn.Open()
                If CInt(redak("Kvacica")) = 0 Then
                    kvacica_status = 1
                End If


                Dim strsql As String = "UPDATE Dostavnice SET Kvacica = " & kvacica_status.ToString & " WHERE ID = " & redak("ID").ToString

                If _Sustav = Enumi.iSustav.Maloprodaja Then
                    strsql = strsql.Replace("Dostavnice", "DostavniceMalo")
                End If

                Dim command As SQLiteCommand = New SQLiteCommand(strsql, conn)
                command.ExecuteNonQuery()

                redak("Kvacica") = kvacica_status
                Kvacica = True
            Catch ex As Exception
                Kvacica = False
                MsgBox(ex.Message)
            Finally
                conn.Close()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Loads delivery notes into m_Tablica in one of three modes. With no arguments, the table is
    ''' cleared and refilled with every note between the stored widest start and end days. With
    ''' _id_otpremnica, only that note is fetched. With StrIDPopuniFilter, which is appended after
    ''' IN and so must be a parenthesised list such as (3,5,8), only those notes are fetched. In
    ''' both targeted modes, existing rows are updated in place, missing ones are added, and other
    ''' rows are left alone. Returns the last row processed, or Nothing when no row was read.
    ''' </summary>
    Public Function Popuni(Optional ByVal _id_otpremnica As Integer = -1,
                           Optional ByVal StrIDPopuniFilter As String = "") As DataRow
        Popuni = Nothing

        Dim SearchDataRow As DataRow = Nothing
        Using conn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                ' The query bounds come from the widest loaded range, not from DatumOd and
                ' DatumDo, and are stretched to whole days.
                Dim DatumOd As New Date(_StariDatumOd.Year, _StariDatumOd.Month, _StariDatumOd.Day, 0, 0, 0)
                Dim DatumDo As New Date(_StariDatumDo.Year, _StariDatumDo.Month, _StariDatumDo.Day, 23, 59, 59)
                ' Only a full reload clears the table and sets the fill flag. Targeted loads leave
                ' _Popunjavam as it was, and both paths clear it at the end.
                If _id_otpremnica = -1 AndAlso StrIDPopuniFilter.Length = 0 Then
                    Me._Popunjavam = True
                    m_Tablica.Rows.Clear()
                End If
                conn.Open()

                ' Each CTE gives at most one row per note. RacuniCTE and ERacuniCTE keep rn = 1;
                ' for e-invoices this is the highest ERacuni ID per document. PrivitciCTE counts
                ' attachments, and ArtikliCTE sums the margin of all lines with the same formula
                ' PopuniArtikle uses per line. The first fifteen select columns feed the
                ' positional copy below, so they must stay aligned with the table. A stored
                ' IDOperater of -1 comes back as -4, and the e-invoice status code is turned into
                ' a text label.
                Dim strsql As String = "WITH RacuniCTE AS (
                                                SELECT ID AS RacunID,
                                                       Broj AS BrojRacun,
                                                       Datum AS DatumRacun,
                                                       BrojDodatno AS DodatnoRacun,
                                                       ROW_NUMBER() OVER (PARTITION BY ID ORDER BY ID DESC) AS rn
                                                  FROM Fakture
                                            ),
                                            ERacuniCTE AS (
                                                SELECT IDDokument,
                                                       ElectronicID,
                                                       StatusDokumenta,
                                                       ROW_NUMBER() OVER (PARTITION BY IDDokument ORDER BY ID DESC) AS rn
                                                  FROM ERacuni
                                                 WHERE ERacuni.VrstaDokumenta = 5
                                            ),
                                            PrivitciCTE AS (
                                                SELECT IDDostavnica,
                                                       COUNT( * ) AS RowCount
                                                  FROM DostavnicaPrivitci
                                                 GROUP BY IDDostavnica
                                            ),
                                            ArtikliCTE AS (
                                                SELECT IDDostavnica,
                                                       ifnull(SUM( ( (Cijena * Kolicina) - Skonto) - (ifnull(CijenaNabava, 0) * Kolicina) ), 0) AS RUC
                                                  FROM DostavnicaArtikli
                                                 GROUP BY IDDostavnica
                                            )
                                            SELECT ID,
                                                   Broj,
                                                   Datum,
                                                   Partner,
                                                   Iznos + Rabat,
                                                   Rabat,
                                                   Skonto,
                                                   Ukupno,
                                                   Porez,
                                                   Sveukupno,
                                                   storno,
                                                   Broj,
                                                   BrojDodatno,
                                                   Komentar,
                                                   IDFaktura,
                                                   RacuniCTE.BrojRacun,
                                                   RacuniCTE.DatumRacun,
                                                   RacuniCTE.DodatnoRacun,
                                                   Kvacica,
                                                   IDDostavljac,
                                                   IDVozilo,
                                                   Izradio,
                                                   PrivitciCTE.RowCount AS ImaPrivitke,
                                                   ArtikliCTE.RUC,
                                                   ERacuniCTE.ElectronicID,
                                                   CASE ERacuniCTE.StatusDokumenta WHEN 10 THEN 'U pripremi' WHEN 30 THEN 'Poslan' WHEN 40 THEN 'Dostavljen' WHEN 45 THEN 'Ispisan' WHEN 50 THEN 'Neuspjelo slanje' WHEN 60 THEN 'Storniran' END AS ERacuniStatus,
                                                   CASE WHEN Dostavnice.IDOperater <> -1 THEN Dostavnice.IDOperater ELSE -4 END AS IDOperater,
                                                   PlacenoDatum
                                              FROM Dostavnice
                                                   LEFT JOIN
                                                   RacuniCTE ON Dostavnice.IDFaktura = RacuniCTE.RacunID AND 
                                                                 RacuniCTE.rn = 1
                                                   LEFT JOIN
                                                   ERacuniCTE ON Dostavnice.ID = ERacuniCTE.IDDokument AND 
                                                                 ERacuniCTE.rn = 1
                                                   LEFT JOIN
                                                   PrivitciCTE ON Dostavnice.ID = PrivitciCTE.IDDOstavnica
                                                   LEFT JOIN
                                                   ArtikliCTE ON Dostavnice.ID = ArtikliCTE.IDDOstavnica "

                ' A single ID takes priority over the ID list. Only the date mode orders rows by
                ' Datum and uses parameters.
                If _id_otpremnica > -1 Then
                    strsql &= " WHERE Dostavnice.ID = " & _id_otpremnica.ToString
                ElseIf StrIDPopuniFilter.Length > 0 Then
                    strsql &= " WHERE Dostavnice.ID IN " & StrIDPopuniFilter
                Else
                    strsql &= " WHERE Dostavnice.Datum >= @DatumOd AND Dostavnice.Datum <= @DatumDo ORDER BY Datum"
                End If

                ' Retail mode renames tables by matching their leading space or FROM prefix, so
                ' the same query text serves both systems. Qualified names such as Dostavnice.ID
                ' are caught because a space precedes them. The ERacuni document type changes from
                ' 5 to 6.
                If _Sustav = Enumi.iSustav.Maloprodaja Then
                    strsql = strsql.Replace("FROM DostavnicaArtikli", "FROM DostavnicaMaloArtikli")
                    strsql = strsql.Replace(" DostavnicaPrivitci", " DostavnicaMaloPrivitci")
                    strsql = strsql.Replace(" Dostavnice", " DostavniceMalo")
                    strsql = strsql.Replace(" Fakture", " FaktureMalo")
                    strsql = strsql.Replace("VrstaDokumenta = 5", "VrstaDokumenta = 6")
                End If

                Dim command As SQLiteCommand = New SQLiteCommand(strsql, conn)

                If _id_otpremnica = -1 AndAlso StrIDPopuniFilter.Length = 0 Then
                    command.Parameters.AddWithValue("@DatumOd", DatumOd)
                    command.Parameters.AddWithValue("@DatumDo", DatumDo)
                End If
                Dim CitacReda As SQLiteDataReader = command.ExecuteReader(CommandBehavior.CloseConnection)
                Dim RowExists As Boolean
                While CitacReda.Read() = True
                    'ako ne uzimam jedan sa where uvijeta
                    If _id_otpremnica = -1 AndAlso StrIDPopuniFilter.Length = 0 Then
                        SearchDataRow = m_Tablica.NewRow
                    Else
                        ' In targeted modes, an already loaded row is edited inside BeginEdit and
                        ' EndEdit, so RowChanged fires once per row instead of once per column
                        ' set.
                        If m_Tablica.Select("ID = " & CitacReda(0).ToString).Length = 1 Then
                            RowExists = True
                            SearchDataRow = m_Tablica.Select("ID = " & CitacReda(0).ToString)(0)
                            SearchDataRow.BeginEdit()
                        Else
                            RowExists = False
                            SearchDataRow = m_Tablica.NewRow
                        End If
                    End If

                    ' Positional copy into the first fifteen table columns. The query's fifth
                    ' column is Iznos + Rabat and its seventh is Skonto, so the table's Iznos
                    ' holds the amount before rebate and Popust holds Skonto. Query column 11 is
                    ' the raw Broj, which lands in BrojInt, while column 1 is replaced by the
                    ' formatted number below.
                    For i As Integer = 0 To 14
                        If i = 1 Then
                            ' A null Broj leaves the table column unset instead of formatted.
                            If CitacReda.IsDBNull(i) = False Then
                                Select Case _Numeriranje
                                    Case 0
                                        ' The format 00# pads to at least three digits: Broj 7
                                        ' gives 007 and Broj 1234 stays 1234, followed by a slash
                                        ' and the four-digit year of Datum.
                                        SearchDataRow(i) = Format(CitacReda("Broj"), "00#") & "/" & Format(CitacReda("Datum"), "yyyy")
                                    Case 1
                                        ' Year, dash, two-digit month, then the padded number with
                                        ' no separator; for example, Broj 7 in the second month
                                        ' ends in -02007.
                                        SearchDataRow(i) = Format(CitacReda("Datum"), "yyyy") & "-" & Format(CitacReda("Datum"), "MM") & Format(CitacReda("Broj"), "00#")
                                    Case 2
                                        ' Template tokens are replaced one at a time. The
                                        ' single-letter forms use the % prefix, so a lone
                                        ' specifier such as %y is read as a custom format (year
                                        ' without century, unpadded) and not as a standard one.
                                        ' Each token is a distinct string, so replacing <G> does
                                        ' not touch <GG>.
                                        If bOpcijeTvrtka.NumeriranjeCustomString.Length > 0 Then
                                            Dim StrBroj As String = bOpcijeTvrtka.NumeriranjeCustomString
                                            StrBroj = StrBroj.Replace("<G>", Format(CitacReda("Datum"), "%y"))
                                            StrBroj = StrBroj.Replace("<GG>", Format(CitacReda("Datum"), "yy"))
                                            StrBroj = StrBroj.Replace("<GGG>", Format(CitacReda("Datum"), "yyy"))
                                            StrBroj = StrBroj.Replace("<GGGG>", Format(CitacReda("Datum"), "yyyy"))
                                            StrBroj = StrBroj.Replace("<M>", Format(CitacReda("Datum"), "%M"))
                                            StrBroj = StrBroj.Replace("<MM>", Format(CitacReda("Datum"), "MM"))
                                            StrBroj = StrBroj.Replace("<MMM>", Format(CitacReda("Datum"), "MMM"))
                                            StrBroj = StrBroj.Replace("<MMMM>", Format(CitacReda("Datum"), "MMMM"))
                                            StrBroj = StrBroj.Replace("<D>", Format(CitacReda("Datum"), "%d"))
                                            StrBroj = StrBroj.Replace("<DD>", Format(CitacReda("Datum"), "dd"))
                                            StrBroj = StrBroj.Replace("<DDD>", Format(CitacReda("Datum"), "ddd"))
                                            StrBroj = StrBroj.Replace("<DDDD>", Format(CitacReda("Datum"), "dddd"))
                                            StrBroj = StrBroj.Replace("<B>", CitacReda("Broj").ToString)
                                            ' Pads tokens of two or more B's to that many
                                            ' digits. ib = 2 builds "<BBB>" with format "00#", and
                                            ' ib = 3 builds "<BBBB>" with "000#", so Broj 7 under
                                            ' "<BBBB>" becomes "0007".
                                            ' The upper bound is read once, after the other tokens
                                            ' are replaced. A token of n B's is n + 2 characters
                                            ' long, so any token still in the string is reached.
                                            For ib As Integer = 1 To StrBroj.Length - 1
                                                Dim StrSearch As String = "<"
                                                For ti As Integer = 0 To ib
                                                    StrSearch &= "B"
                                                Next
                                                StrSearch &= ">"
                                                Dim StrReplace As String = String.Empty
                                                For ti As Integer = 0 To ib - 1
                                                    StrReplace &= "0"
                                                Next
                                                StrReplace &= "#"
                                                StrBroj = StrBroj.Replace(StrSearch, Format(CitacReda("Broj"), StrReplace))
                                            Next
                                            ' A null BrojDodatno removes the <DODATNO> token
                                            ' instead of leaving it in the number.
                                            If IsDBNull(CitacReda("BrojDodatno")) = False Then
                                                StrBroj = StrBroj.Replace("<DODATNO>", CitacReda("BrojDodatno").ToString)
                                            Else
                                                StrBroj = StrBroj.Replace("<DODATNO>", String.Empty)
                                            End If


                                            SearchDataRow(i) = StrBroj
                                        Else
                                            SearchDataRow(i) = Format(CitacReda("Broj"), "00#") & "/" & Format(CitacReda("Datum"), "yyyy")
                                        End If
                                End Select
                            End If
                        Else
                            SearchDataRow(i) = CitacReda(i)
                        End If
                    Next
                    ' Invoice fields are filled only for notes linked to an invoice, using the
                    ' invoice's own number, date and extra text. Any formatting error is
                    ' swallowed, so the row still loads, just without Racun.
                    If CitacReda.IsDBNull(CitacReda.GetOrdinal("IDFaktura")) = False Then
                        Try
                            Select Case _Numeriranje
                                Case 0
                                    SearchDataRow("Racun") = Format(CitacReda("BrojRacun"), "00#") & "/" & Format(CitacReda("DatumRacun"), "yyyy")
                                Case 1
                                    SearchDataRow("Racun") = Format(CitacReda("DatumRacun"), "yyyy") & "-" & Format(CitacReda("DatumRacun"), "MM") & Format(CitacReda("BrojRacun"), "00#")
                                Case 2
                                    If bOpcijeTvrtka.NumeriranjeCustomString.Length > 0 Then
                                        Dim StrBroj As String = bOpcijeTvrtka.NumeriranjeCustomString
                                        StrBroj = StrBroj.Replace("<G>", Format(CitacReda("DatumRacun"), "%y"))
                                        StrBroj = StrBroj.Replace("<GG>", Format(CitacReda("DatumRacun"), "yy"))
                                        StrBroj = StrBroj.Replace("<GGG>", Format(CitacReda("DatumRacun"), "yyy"))
                                        StrBroj = StrBroj.Replace("<GGGG>", Format(CitacReda("DatumRacun"), "yyyy"))
                                        StrBroj = StrBroj.Replace("<M>", Format(CitacReda("DatumRacun"), "%M"))
                                        StrBroj = StrBroj.Replace("<MM>", Format(CitacReda("DatumRacun"), "MM"))
                                        StrBroj = StrBroj.Replace("<MMM>", Format(CitacReda("DatumRacun"), "MMM"))
                                        StrBroj = StrBroj.Replace("<MMMM>", Format(CitacReda("DatumRacun"), "MMMM"))
                                        StrBroj = StrBroj.Replace("<D>", Format(CitacReda("DatumRacun"), "%d"))
                                        StrBroj = StrBroj.Replace("<DD>", Format(CitacReda("DatumRacun"), "dd"))
                                        StrBroj = StrBroj.Replace("<DDD>", Format(CitacReda("DatumRacun"), "ddd"))
                                        StrBroj = StrBroj.Replace("<DDDD>", Format(CitacReda("DatumRacun"), "dddd"))
                                        StrBroj = StrBroj.Replace("<B>", CitacReda("BrojRacun").ToString)
                                        ' Same widening B-token padding as for the note number,
                                        ' applied to BrojRacun.
                                        For ib As Integer = 1 To StrBroj.Length - 1
                                            Dim StrSearch As String = "<"
                                            For ti As Integer = 0 To ib
                                                StrSearch &= "B"
                                            Next
                                            StrSearch &= ">"
                                            Dim StrReplace As String = String.Empty
                                            For ti As Integer = 0 To ib - 1
                                                StrReplace &= "0"
                                            Next
                                            StrReplace &= "#"
                                            StrBroj = StrBroj.Replace(StrSearch, Format(CitacReda("BrojRacun"), StrReplace))
                                        Next
                                        If IsDBNull(CitacReda("DodatnoRacun")) = False Then
                                            StrBroj = StrBroj.Replace("<DODATNO>", CitacReda("DodatnoRacun").ToString)
                                        End If

                                        SearchDataRow("Racun") = StrBroj
                                    Else
                                        SearchDataRow("Racun") = Format(CitacReda("BrojRacun"), "00#") & "/" & Format(CitacReda("DatumRacun"), "yyyy")
                                    End If
                            End Select


                        Catch ex As Exception
                        End Try
                        SearchDataRow("DatumFaktura") = CitacReda("DatumRacun")
                    End If
                    ' The remaining columns are copied by name, so their position in the select
                    ' list does not matter. ImaPrivitke, RUC, ElectronicID and ERacunStatus arrive
                    ' as null when the matching CTE has no row for the note.
                    SearchDataRow("Kvacica") = CitacReda("Kvacica")
                    SearchDataRow("IDDostavljac") = CitacReda("IDDostavljac")
                    SearchDataRow("IDVozilo") = CitacReda("IDVozilo")
                    SearchDataRow("Izradio") = CitacReda("Izradio")
                    SearchDataRow("ImaPrivitke") = CitacReda("ImaPrivitke")
                    SearchDataRow("RUC") = CitacReda("RUC")
                    SearchDataRow("ElectronicID") = CitacReda("ElectronicID")
                    SearchDataRow("ERacunStatus") = CitacReda("ERacuniStatus")
                    SearchDataRow("IDOperater") = CitacReda("IDOperater")
                    SearchDataRow("PlacenoDatum") = CitacReda("PlacenoDatum")
                    ' Full reloads always add a new row. Targeted loads either close the edit on
                    ' an existing row or add the new one.
                    If _id_otpremnica = -1 AndAlso StrIDPopuniFilter.Length = 0 Then
                        m_Tablica.Rows.Add(SearchDataRow)
                    Else
                        If RowExists = True Then
                            SearchDataRow.EndEdit()
                            RowExists = False
                        Else
                            m_Tablica.Rows.Add(SearchDataRow)
                        End If
                    End If
                End While
                CitacReda.Close()
                CitacReda = Nothing
            Catch ex As SQLiteException
                MsgBox(ex.Message)
            Finally
                conn.Close()
            End Try
        End Using
        ' Clearing the flag must come before the recomputation, because Tabla_RowChanged does
        ' nothing while _Popunjavam is True.
        _Popunjavam = False
        Tabla_RowChanged(Nothing, Nothing)
        Popuni = SearchDataRow
    End Function

    ''' <summary>
    ''' Rebuilds m_StringFilter from the current range, partner, delivery person, vehicle and
    ''' operator, then recomputes the totals. The dates go through Vratidatum, and the range is
    ''' stretched to whole days; for example, a DatumDo at noon still includes notes later that day
    ''' up to 23:59:59. Any value of -1 leaves its condition out.
    ''' </summary>
    Public Function FilterString() As String
        Dim DatumOd As New Date(m_DatumOd.Year, m_DatumOd.Month, m_DatumOd.Day, 0, 0, 0)
        Dim DatumDo As New Date(m_DatumDo.Year, m_DatumDo.Month, m_DatumDo.Day, 23, 59, 59)

        m_StringFilter = "Datum >= " & Vratidatum(DatumOd, False, True) & " AND Datum <= " & Vratidatum(DatumDo, True, True)
        If m_Partner > -1 Then
            m_StringFilter &= " AND Partner = " & m_Partner.ToString
        End If

        If bOpcijeOperater.DostavniceDostavljac = True And _IDDostavljac > -1 Then
            m_StringFilter &= " AND IDDostavljac = " & _IDDostavljac.ToString
        End If
        If bOpcijeOperater.DostavniceDostavljac = True And _IDVozilo > -1 Then
            m_StringFilter &= " AND IDVozilo = " & _IDVozilo.ToString
        End If

        If _IDOperater > -1 Then
            m_StringFilter &= " AND IDOperater = " & _IDOperater.ToString
        End If


        Tabla_RowChanged(Nothing, New DataRowChangeEventArgs(Nothing, DataRowAction.Nothing))
        Return m_StringFilter
    End Function

    ''' <summary>
    ''' Recomputes the twenty-four totals with DataTable.Compute. Only rows that match
    ''' m_StringFilter, have a non-null value in the column and have storno = 0 are counted, so
    ''' cancelled notes never count. Compute returns DBNull when no row matches; converting that to
    ''' Decimal throws, and the catch turns it into 0, as it does for any error in the filter text.
    ''' Sender and arguments are unused, which is why other methods pass Nothing.
    ''' </summary>
    Private Sub Tabla_RowChanged(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)
        If _Popunjavam = False Then
            ' Each total has its own Try, so one failing aggregate does not stop the rest from
            ' being updated.
            Try
                Me.IznosSUM = m_Tablica.Compute("SUM(Iznos)", "Iznos IS NOT NULL AND " & m_StringFilter & " AND storno = 0")
            Catch ex As Exception
                Me.IznosSUM = 0
            End Try
            Try
                Me.IznosMAX = m_Tablica.Compute("MAX(Iznos)", "Iznos IS NOT NULL AND " & m_StringFilter & " AND storno = 0")
            Catch ex As Exception
                Me.IznosMAX = 0
            End Try
            Try
                Me.IznosMIN = m_Tablica.Compute("MIN(Iznos)", "Iznos IS NOT NULL AND " & m_StringFilter & " AND storno = 0")
            Catch ex As Exception
                Me.IznosMIN = 0
            End Try
            Try
                ' AVG divides by the number of matching non-null rows; for example, amounts 100
                ' and 50 give 75.
                Me.IznosAVG = m_Tablica.Compute("AVG(Iznos)", "Iznos IS NOT NULL AND " & m_StringFilter & " AND storno = 0")
            Catch ex As Exception
                Me.IznosAVG = 0
            End Try
            Try
                Me.RabatSUM = m_Tablica.Compute("SUM(Rabat)", "Rabat IS NOT NULL AND " & m_StringFilter & " AND storno = 0")
            Catch ex As Exception
                Me.RabatSUM = 0
            End Try
            Try
                Me.RabatMAX = m_Tablica.Compute("MAX(Rabat)", "Rabat IS NOT NULL AND " & m_StringFilter & " AND storno = 0")
            Catch ex As Exception
                Me.RabatMAX = 0
            End Try
            Try
                Me.RabatMIN = m_Tablica.Compute("MIN(Rabat)", "Rabat IS NOT NULL AND " & m_StringFilter & " AND storno = 0")
            Catch ex As Exception
                Me.RabatMIN = 0
            End Try
            Try
                Me.RabatAVG = m_Tablica.Compute("AVG(Rabat)", "Rabat IS NOT NULL AND " & m_StringFilter & " AND storno = 0")
            Catch ex As Exception
                Me.RabatAVG = 0
            End Try
            Try
                Me.PopustSUM = m_Tablica.Compute("SUM(Popust)", "Popust IS NOT NULL AND " & m_StringFilter & " AND storno = 0")
            Catch ex As Exception
                Me.PopustSUM = 0
            End Try
            Try
                Me.PopustMAX = m_Tablica.Compute("MAX(Popust)", "Popust IS NOT NULL AND " & m_StringFilter & " AND storno = 0")
            Catch ex As Exception
                Me.PopustMAX = 0
            End Try
            Try
                Me.PopustMIN = m_Tablica.Compute("MIN(Popust)", "Popust IS NOT NULL AND " & m_StringFilter & " AND storno = 0")
            Catch ex As Exception
                Me.PopustMIN = 0
            End Try
            Try
                Me.PopustAVG = m_Tablica.Compute("AVG(Popust)", "Popust IS NOT NULL AND " & m_StringFilter & " AND storno = 0")
            Catch ex As Exception
                Me.PopustAVG = 0
            End Try
            Try
                Me.UkupnoSUM = m_Tablica.Compute("SUM(Ukupno)", "Ukupno IS NOT NULL AND " & m_StringFilter & " AND storno = 0")
            Catch ex As Exception
                Me.UkupnoSUM = 0
            End Try
            Try
                Me.UkupnoMAX = m_Tablica.Compute("MAX(Ukupno)", "Ukupno IS NOT NULL AND " & m_StringFilter & " AND storno = 0")
            Catch ex As Exception
                Me.UkupnoMAX = 0
            End Try
            Try
                Me.UkupnoMIN = m_Tablica.Compute("MIN(Ukupno)", "Ukupno IS NOT NULL AND " & m_StringFilter & " AND storno = 0")
            Catch ex As Exception
                Me.UkupnoMIN = 0
            End Try
            Try
                Me.UkupnoAVG = m_Tablica.Compute("AVG(Ukupno)", "Ukupno IS NOT NULL AND " & m_StringFilter & " AND storno = 0")
            Catch ex As Exception
                Me.UkupnoAVG = 0
            End Try
            Try
                Me.PorezSUM = m_Tablica.Compute("SUM(Porez)", "Porez IS NOT NULL AND " & m_StringFilter & " AND storno = 0")
            Catch ex As Exception
                Me.PorezSUM = 0
            End Try
            Try
                Me.PorezMAX = m_Tablica.Compute("MAX(Porez)", "Porez IS NOT NULL AND " & m_StringFilter & " AND storno = 0")
            Catch ex As Exception
                Me.PorezMAX = 0
            End Try
            Try
                Me.PorezMIN = m_Tablica.Compute("MIN(Porez)", "Porez IS NOT NULL AND " & m_StringFilter & " AND storno = 0")
            Catch ex As Exception
                Me.PorezMIN = 0
            End Try
            Try
                Me.PorezAVG = m_Tablica.Compute("AVG(Porez)", "Porez IS NOT NULL AND " & m_StringFilter & " AND storno = 0")
            Catch ex As Exception
                Me.PorezAVG = 0
            End Try
            Try
                Me.SveUkupnoSUM = m_Tablica.Compute("SUM(Sveukupno)", "Sveukupno IS NOT NULL AND " & m_StringFilter & " AND storno = 0")
            Catch ex As Exception
                Me.SveUkupnoSUM = 0
            End Try
            Try
                Me.SveUkupnoMAX = m_Tablica.Compute("MAX(Sveukupno)", "Sveukupno IS NOT NULL AND " & m_StringFilter & " AND storno = 0")
            Catch ex As Exception
                Me.SveUkupnoMAX = 0
            End Try
            Try
                Me.SveUkupnoMIN = m_Tablica.Compute("MIN(Sveukupno)", "Sveukupno IS NOT NULL AND " & m_StringFilter & " AND storno = 0")
            Catch ex As Exception
                Me.SveUkupnoMIN = 0
            End Try
            Try
                Me.SveUkupnoAVG = m_Tablica.Compute("AVG(Sveukupno)", "Sveukupno IS NOT NULL AND " & m_StringFilter & " AND storno = 0")
            Catch ex As Exception
                Me.SveUkupnoAVG = 0
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Disposes the note table and clears the shared kDostavnice reference set by the constructor.
    ''' disposedValue makes repeated calls do nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then

            m_Tablica.Dispose()
            kDostavnice = Nothing
        End If
        Me.disposedValue = True
    End Sub

    ''' <summary>
    ''' Runs the cleanup above once and tells the runtime no finalization is needed.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Cancels a delivery note; m_IDFakture is the note ID. The note must be loaded in m_Tablica,
    ''' or the lookup throws before any write. When storno is 0 and the note has no linked invoice,
    ''' its goods are returned to stock and their article IDs appended to indexiArtikli, which is
    ''' ByRef, grows one element at a time and keeps existing entries. All writes run in one
    ''' transaction, which commits only if exactly one note row was marked cancelled.
    ''' </summary>
    Public Function StornoDostavnice(ByVal m_IDFakture As Integer, ByVal storno As Integer,
                               ByRef indexiArtikli() As Integer) As Boolean
        Dim ima_racun_faktura As Boolean = False
        StornoDostavnice = False
        Dim sqltr As SQLiteTransaction = Nothing
        Dim ArtikliIndex As Integer = indexiArtikli.Length
        Using conn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                If Me.m_Tablica.Select(("ID = " & m_IDFakture.ToString))(0)("IDFaktura").Equals(DBNull.Value) = False Then ima_racun_faktura = True
                Dim artikalimaju As Boolean
                conn.Open()
                sqltr = conn.BeginTransaction
                Dim command As New SQLiteCommand(String.Empty, conn)
                command.Transaction = sqltr
                Dim strsql As String = String.Empty

                ' Stock is restored only for a note not yet cancelled and not invoiced. storno
                ' comes from the caller, not from the row.
                If storno = 0 And ima_racun_faktura = False Then
                    ' UNION lists each article once, whether it appears directly as a line or as a
                    ' DostavnicaNormativ component of a line.
                    strsql = "SELECT IDArtikal FROM DostavnicaArtikli WHERE IDDostavnica = @IDFakture AND artikal = 1" &
                 " UNION" &
                 " SELECT DostavnicaNormativ.IDArtikal FROM DostavnicaNormativ LEFT OUTER JOIN DostavnicaArtikli ON DostavnicaNormativ.IDDostavnicaArtikli = DostavnicaArtikli.ID " &
                 " WHERE DostavnicaNormativ.IDDostavnica = @IDFakture AND DostavnicaNormativ.Artikal = 1"

                    If _Sustav = Enumi.iSustav.Maloprodaja Then
                        strsql = strsql.Replace(" DostavnicaArtikli", " DostavnicaMaloArtikli")
                        strsql = strsql.Replace(" DostavnicaNormativ", " DostavnicaMaloNormativ")
                    End If
                    command.CommandText = strsql
                    With command.Parameters
                        .Clear()
                        .AddWithValue("@IDFakture", m_IDFakture)
                    End With
                    Dim CitacReda As SQLiteDataReader = command.ExecuteReader

                    While CitacReda.Read = True
                        Array.Resize(indexiArtikli, ArtikliIndex + 1)
                        indexiArtikli.SetValue(CInt(CitacReda(0)), ArtikliIndex)
                        ArtikliIndex += 1
                        artikalimaju = True
                    End While
                    CitacReda.Close()
                    CitacReda = Nothing
                    If artikalimaju = True Then
                        ' Adds back the summed quantity of every direct goods line per article.
                        ' The IN clause limits the update to articles on this note; otherwise the
                        ' empty SUM for other articles would be NULL and make their Kolicina NULL.
                        strsql = "UPDATE Artikli SET Kolicina = Kolicina + (SELECT SUM(Kolicina) FROM DostavnicaArtikli WHERE IDDostavnica = @IDFakture AND IDArtikal = Artikli.ID AND artikal = 1)" & _
                                        " where ID IN (SELECT IDArtikal FROM DostavnicaArtikli WHERE IDDostavnica = @IDFakture AND IDArtikal = Artikli.ID AND artikal = 1) "
                        If _Sustav = Enumi.iSustav.Maloprodaja Then
                            strsql = strsql.Replace(" DostavnicaArtikli", " DostavnicaMaloArtikli")
                        End If
                        command.CommandText = strsql
                        command.ExecuteNonQuery()

                        ' Adds back components: each DostavnicaNormativ quantity times its line
                        ' quantity, summed per article. Example: a line of 2 units whose norm uses
                        ' 3 units of article X returns 6 units of X.
                        strsql = "UPDATE Artikli SET Kolicina = Kolicina + (SELECT SUM( DostavnicaNormativ.Kolicina * DostavnicaArtikli.Kolicina) FROM DostavnicaNormativ " &
                            " JOIN DostavnicaArtikli ON DostavnicaNormativ.IDDostavnicaArtikli = DostavnicaArtikli.ID " &
                            " WHERE DostavnicaNormativ.IDDostavnica = @IDFakture AND DostavnicaNormativ.Artikal = 1 AND DostavnicaNormativ.IDArtikal =  Artikli.ID)" & _
                                        " where ID IN (SELECT DostavnicaNormativ.IDArtikal FROM DostavnicaNormativ " &
                            " JOIN DostavnicaArtikli ON DostavnicaNormativ.IDDostavnicaArtikli = DostavnicaArtikli.ID " &
                            " WHERE DostavnicaNormativ.IDDostavnica = @IDFakture AND DostavnicaNormativ.Artikal = 1)"

                        If _Sustav = Enumi.iSustav.Maloprodaja Then
                            strsql = strsql.Replace(" DostavnicaArtikli", " DostavnicaMaloArtikli")
                            strsql = strsql.Replace(" DostavnicaNormativ", " DostavnicaMaloNormativ")
                        End If

                        command.CommandText = strsql
                        command.ExecuteNonQuery()
                    End If
                End If

                'ista veza
                command.CommandText = "UPDATE RadniNalogVeza SET IDOtpremnica = NULL, SustavOtpremnica = NULL WHERE IDOtpremnica = " & m_IDFakture.ToString & " AND SustavOtpremnica = " & _Sustav.ToString
                ' Unlinks work-order links to this note in the current system, inside the same
                ' transaction.
                command.ExecuteNonQuery()

                ' IDFaktura is cleared together with setting storno, so a cancelled note no longer
                ' points at an invoice.
                strsql = "UPDATE Dostavnice SET storno = 1, IDFaktura = NULL WHERE ID = " & m_IDFakture.ToString
                If _Sustav = Enumi.iSustav.Maloprodaja Then
                    strsql = strsql.Replace("Dostavnice", "DostavniceMalo")
                End If

                command.CommandText = strsql
                ' Exactly one affected row is required to commit. Zero rows raises the exception
                ' below, which also rolls back the stock changes.
                If command.ExecuteNonQuery = 1 Then
                    StornoDostavnice = True
                    sqltr.Commit()
                Else
                    Throw New Exception("Storniranje otpremnice nije uspijelo !!!")
                End If
            Catch ex As Exception
                StornoDostavnice = False
                If sqltr IsNot Nothing Then sqltr.Rollback()
                MsgBox(ex.Message)
                Exit Try
            Finally
                conn.Close()
            End Try
        End Using
        ' Logging happens after the connection is closed, and its errors are ignored, so a logging
        ' failure never turns a committed cancellation into False. The row is serialised as it is
        ' held in memory.
        If StornoDostavnice = True AndAlso bLog IsNot Nothing Then
            Try
                Dim redak_old As DataRow = Tablica.Select("ID = " & m_IDFakture.ToString)(0)
                Dim serijalizirani_redak As String = bLog.SerijalizirajXML(redak_old)
                bLog.Upis(LogK.ZapisTipoviLog.Storniraj_dostavnicu, redak_old("Broj").ToString & " - " & kGlavna.DajPartnerNaziv(redak_old("Partner")), serijalizirani_redak, redak_old("ID"), _Sustav)
            Catch ex As Exception

            End Try
        End If

    End Function

    ''' <summary>
    ''' Renumbers every note of the year of DatumOd in date order, 1, 2, 3 and so on, in one
    ''' transaction. It then rebuilds BrojInt and Broj of the loaded rows that were renumbered. The
    ''' fill flag stays True throughout, so the row edits do not recompute the totals, and Finally
    ''' clears it whatever the outcome. Returns True after a commit and logs the year when bLog
    ''' exists.
    ''' </summary>
    Public Function Renumeriraj() As Boolean
        Dim sqltr As SQLiteTransaction = Nothing
        Using conn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                _Popunjavam = True
                Dim Redoslijed As New Hashtable
                conn.Open()
                sqltr = conn.BeginTransaction
                ' strftime('%Y', ...) yields a four-digit year string, which is compared as text
                ' with the year of DatumOd.
                Dim command As SQLiteCommand = New SQLiteCommand("SELECT ID FROM Dostavnice WHERE strftime('%Y',datum) = '" & Me.m_DatumOd.Year.ToString & "' ORDER BY Datum", conn)
                ' The replacement needs a space on both sides, which both the FROM text and the
                ' UPDATE text provide.
                If _Sustav = Enumi.iSustav.Maloprodaja Then command.CommandText = command.CommandText.Replace(" Dostavnice ", " DostavniceMalo ")
                command.Transaction = sqltr


                Dim CitacReda As SQLiteDataReader = command.ExecuteReader

                Dim br As Integer = 1
                With CitacReda
                    While .Read
                        ' The number is fixed while reading, so the Hashtable's unordered
                        ' enumeration below cannot change which note gets which number. Example:
                        ' notes read in date order as IDs 40, 12 and 57 get Broj 1, 2 and 3.
                        Redoslijed.Add(.Item(0), br)
                        br += 1
                    End While
                End With
                CitacReda.Close()
                CitacReda = Nothing

                Dim de As IDictionaryEnumerator = Redoslijed.GetEnumerator
                Dim row_edit() As DataRow
                While de.MoveNext
                    Dim sd As DictionaryEntry = de.Current
                    command.CommandText = "UPDATE Dostavnice SET Broj = " & sd.Value.ToString & " WHERE ID = " & sd.Key.ToString
                    If _Sustav = Enumi.iSustav.Maloprodaja Then command.CommandText = command.CommandText.Replace(" Dostavnice ", " DostavniceMalo ")

                    ' Only rows present in m_Tablica are updated in memory; notes of that year
                    ' outside the loaded range change only in the database.
                    If command.ExecuteNonQuery > 0 Then
                        row_edit = m_Tablica.Select("ID=" & sd.Key.ToString)
                        If row_edit.Length = 1 Then
                            row_edit(0).Item("BrojInt") = sd.Value
                            ' Same three numbering modes as in Popuni, built from the new BrojInt.
                            Select Case _Numeriranje
                                Case 0
                                    row_edit(0).Item("Broj") = Format(row_edit(0).Item("BrojInt"), "00#") & "/" & Format(row_edit(0).Item("Datum"), "yyyy")
                                Case 1
                                    row_edit(0).Item("Broj") = Format(row_edit(0).Item("Datum"), "yyyy") & "-" & Format(row_edit(0).Item("Datum"), "MM") & Format(row_edit(0).Item("BrojInt"), "00#")
                                Case 2
                                    If bOpcijeTvrtka.NumeriranjeCustomString.Length > 0 Then
                                        Dim StrBroj As String = bOpcijeTvrtka.NumeriranjeCustomString
                                        StrBroj = StrBroj.Replace("<G>", Format(row_edit(0).Item("Datum"), "%y"))
                                        StrBroj = StrBroj.Replace("<GG>", Format(row_edit(0).Item("Datum"), "yy"))
                                        StrBroj = StrBroj.Replace("<GGG>", Format(row_edit(0).Item("Datum"), "yyy"))
                                        StrBroj = StrBroj.Replace("<GGGG>", Format(row_edit(0).Item("Datum"), "yyyy"))
                                        StrBroj = StrBroj.Replace("<M>", Format(row_edit(0).Item("Datum"), "%M"))
                                        StrBroj = StrBroj.Replace("<MM>", Format(row_edit(0).Item("Datum"), "MM"))
                                        StrBroj = StrBroj.Replace("<MMM>", Format(row_edit(0).Item("Datum"), "MMM"))
                                        StrBroj = StrBroj.Replace("<MMMM>", Format(row_edit(0).Item("Datum"), "MMMM"))
                                        StrBroj = StrBroj.Replace("<D>", Format(row_edit(0).Item("Datum"), "%d"))
                                        StrBroj = StrBroj.Replace("<DD>", Format(row_edit(0).Item("Datum"), "dd"))
                                        StrBroj = StrBroj.Replace("<DDD>", Format(row_edit(0).Item("Datum"), "ddd"))
                                        StrBroj = StrBroj.Replace("<DDDD>", Format(row_edit(0).Item("Datum"), "dddd"))
                                        StrBroj = StrBroj.Replace("<B>", row_edit(0).Item("BrojInt").ToString)
                                        ' Same B-token padding as in Popuni.
                                        For ib As Integer = 1 To StrBroj.Length - 1
                                            Dim StrSearch As String = "<"
                                            For ti As Integer = 0 To ib
                                                StrSearch &= "B"
                                            Next
                                            StrSearch &= ">"
                                            Dim StrReplace As String = String.Empty
                                            For ti As Integer = 0 To ib - 1
                                                StrReplace &= "0"
                                            Next
                                            StrReplace &= "#"

                                            StrBroj = StrBroj.Replace(StrSearch, Format(row_edit(0).Item("BrojInt"), StrReplace))
                                        Next
                                        If IsDBNull(row_edit(0).Item("BrojDodatno")) = False Then
                                            StrBroj = StrBroj.Replace("<DODATNO>", row_edit(0).Item("BrojDodatno").ToString)
                                        Else
                                            StrBroj = StrBroj.Replace("<DODATNO>", String.Empty)
                                        End If

                                        row_edit(0).Item("Broj") = StrBroj
                                    Else
                                        row_edit(0).Item("Broj") = Format(row_edit(0).Item("BrojInt"), "00#") & "/" & Format(row_edit(0).Item("Datum"), "yyyy")
                                    End If
                            End Select

                        End If
                    End If
                End While
                sqltr.Commit()
                Renumeriraj = True
            Catch ex As Exception
                Renumeriraj = False
                If sqltr IsNot Nothing Then sqltr.Rollback()
                MsgBox(ex.Message)
            Finally
                conn.Close()
                _Popunjavam = False
            End Try
        End Using
        If Renumeriraj = True AndAlso bLog IsNot Nothing Then
            Try
                bLog.Upis(LogK.ZapisTipoviLog.RenumeracijaOtpremnica, " godina " & m_DatumOd.Year.ToString, String.Empty, -1, _Sustav)
            Catch ex As Exception
            End Try
        End If
    End Function

    ''' <summary>
    ''' Deletes a loaded note and everything attached to it in one transaction. Stock is returned
    ''' under the same conditions and queries as in StornoDostavnice. Then extra line data, lines,
    ''' norm rows and attachments are deleted, AWB and work-order links are cleared, and the header
    ''' is deleted last. The commit needs exactly one deleted header row. The row in m_Tablica is
    ''' not removed here; MrezaBrisiDostavnicu removes loaded rows.
    ''' </summary>
    Public Function BrisiDostavnicu(ByVal m_IDFakture As Integer, ByVal storno As Integer,
                                ByRef indexiArtikli() As Integer) As Boolean
        Dim Red_old As DataRow = Nothing
        Dim ima_racun_faktura As Boolean = False
        BrisiDostavnicu = False
        Dim sqltr As SQLiteTransaction = Nothing
        Dim ArtikliIndex As Integer = indexiArtikli.Length
        Using conn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                Dim dtRow() As DataRow = Me.m_Tablica.Select(("ID = " & m_IDFakture.ToString))
                Red_old = dtRow(0)
                If dtRow(0)("IDFaktura").Equals(DBNull.Value) = False Then ima_racun_faktura = True
                Dim artikalimaju As Boolean
                conn.Open()
                sqltr = conn.BeginTransaction
                Dim command As New SQLiteCommand(String.Empty, conn)
                command.Transaction = sqltr
                Dim strsql As String = String.Empty

                If storno = 0 And ima_racun_faktura = False Then
                    strsql = "SELECT IDArtikal FROM DostavnicaArtikli WHERE IDDostavnica = @IDFakture AND artikal = 1" &
                " UNION" &
                " SELECT DostavnicaNormativ.IDArtikal FROM DostavnicaNormativ LEFT OUTER JOIN DostavnicaArtikli ON DostavnicaNormativ.IDDostavnicaArtikli = DostavnicaArtikli.ID " &
                " WHERE DostavnicaNormativ.IDDostavnica = @IDFakture AND DostavnicaNormativ.Artikal = 1"
                    If _Sustav = Enumi.iSustav.Maloprodaja Then
                        strsql = strsql.Replace(" DostavnicaArtikli", " DostavnicaMaloArtikli")
                        strsql = strsql.Replace(" DostavnicaNormativ", " DostavnicaMaloNormativ")
                    End If

                    command.CommandText = strsql
                    With command.Parameters
                        .Clear()
                        .AddWithValue("@IDFakture", m_IDFakture)
                    End With
                    Dim CitacReda As SQLiteDataReader = command.ExecuteReader

                    While CitacReda.Read = True
                        Array.Resize(indexiArtikli, ArtikliIndex + 1)
                        indexiArtikli.SetValue(CInt(CitacReda(0)), ArtikliIndex)
                        ArtikliIndex += 1
                        artikalimaju = True
                    End While
                    CitacReda.Close()
                    CitacReda = Nothing
                    If artikalimaju = True Then
                        strsql = "UPDATE Artikli SET Kolicina = Kolicina + (SELECT SUM(Kolicina) FROM DostavnicaArtikli WHERE IDDostavnica = @IDFakture AND IDArtikal = Artikli.ID AND artikal = 1)" &
                            " where ID IN (SELECT IDArtikal FROM DostavnicaArtikli WHERE IDDostavnica = @IDFakture AND IDArtikal = Artikli.ID AND artikal = 1) "
                        If _Sustav = Enumi.iSustav.Maloprodaja Then
                            strsql = strsql.Replace(" DostavnicaArtikli", " DostavnicaMaloArtikli")
                        End If
                        command.CommandText = strsql
                        command.ExecuteNonQuery()

                        strsql = "UPDATE Artikli SET Kolicina = Kolicina + (SELECT SUM( DostavnicaNormativ.Kolicina * DostavnicaArtikli.Kolicina) FROM DostavnicaNormativ " &
                            " JOIN DostavnicaArtikli ON DostavnicaNormativ.IDDostavnicaArtikli = DostavnicaArtikli.ID " &
                            " WHERE DostavnicaNormativ.IDDostavnica = @IDFakture AND DostavnicaNormativ.Artikal = 1 AND DostavnicaNormativ.IDArtikal =  Artikli.ID)" &
                            " where ID IN (SELECT DostavnicaNormativ.IDArtikal FROM DostavnicaNormativ " &
                            " JOIN DostavnicaArtikli ON DostavnicaNormativ.IDDostavnicaArtikli = DostavnicaArtikli.ID " &
                            " WHERE DostavnicaNormativ.IDDostavnica = @IDFakture AND DostavnicaNormativ.Artikal = 1)"

                        If _Sustav = Enumi.iSustav.Maloprodaja Then
                            strsql = strsql.Replace(" DostavnicaArtikli", " DostavnicaMaloArtikli")
                            strsql = strsql.Replace(" DostavnicaNormativ", " DostavnicaMaloNormativ")
                        End If

                        command.CommandText = strsql
                        command.ExecuteNonQuery()
                    End If
                End If

                ' Must run before the lines are deleted, because its subquery finds the extra-data
                ' rows through the line IDs.
                strsql = "DELETE FROM DostavnicaArtikliDodatno WHERE ID IN (SELECT ID FROM DostavnicaArtikli WHERE IDDostavnica = " & m_IDFakture.ToString & ")"
                If _Sustav = Enumi.iSustav.Maloprodaja Then
                    ' The first replacement already turns DostavnicaArtikliDodatno into
                    ' DostavnicaMaloArtikliDodatno, because the shorter name is its prefix; the
                    ' second finds nothing left to change.
                    strsql = strsql.Replace(" DostavnicaArtikli", " DostavnicaMaloArtikli")
                    strsql = strsql.Replace(" DostavnicaArtikliDodatno", " DostavnicaMaloArtikliDodatno")
                End If

                command.CommandText = strsql
                command.ExecuteNonQuery()


                'zatim artikli
                strsql = "DELETE FROM DostavnicaArtikli WHERE IDDostavnica = " & m_IDFakture.ToString
                If _Sustav = Enumi.iSustav.Maloprodaja Then
                    strsql = strsql.Replace(" DostavnicaArtikli", " DostavnicaMaloArtikli")
                End If

                command.CommandText = strsql
                command.ExecuteNonQuery()

                strsql = "DELETE FROM DostavnicaNormativ WHERE IDDostavnica = " & m_IDFakture.ToString
                If _Sustav = Enumi.iSustav.Maloprodaja Then
                    strsql = strsql.Replace(" DostavnicaNormativ", " DostavnicaMaloNormativ")
                End If
                command.CommandText = strsql
                command.ExecuteNonQuery()


                'dodatni privitci
                strsql = "DELETE FROM DostavnicaPrivitci WHERE IDDostavnica = " & m_IDFakture.ToString
                If _Sustav = Enumi.iSustav.Maloprodaja Then
                    strsql = strsql.Replace("DostavnicaPrivitci", "DostavnicaMaloPrivitci")
                End If
                command.CommandText = strsql
                command.ExecuteNonQuery()

                'ista veza
                command.CommandText = "UPDATE AWB SET IDOtpremnica = NULL, OtpremnicaSustav= NULL WHERE IDOtpremnica = " & m_IDFakture.ToString & " AND OtpremnicaSustav = " & _Sustav.ToString
                ' Clears AWB links that point at this note in the current system.
                command.ExecuteNonQuery()

                'radni nalog veza
                command.CommandText = "UPDATE RadniNalogVeza SET IDOtpremnica = NULL, SustavOtpremnica = NULL WHERE IDOtpremnica = " & m_IDFakture.ToString & " AND SustavOtpremnica = " & _Sustav.ToString
                command.ExecuteNonQuery()

                strsql = "DELETE FROM Dostavnice WHERE ID = " & m_IDFakture.ToString
                If _Sustav = Enumi.iSustav.Maloprodaja Then
                    strsql = strsql.Replace("Dostavnice", "DostavniceMalo")
                End If

                command.CommandText = strsql
                ' On commit, kGlavna.TablaArtikli gets AcceptChanges; on any failure it gets
                ' RejectChanges after the rollback. kGlavna.Popunjavam is reset in Finally either
                ' way.
                If command.ExecuteNonQuery = 1 Then
                    BrisiDostavnicu = True
                    sqltr.Commit()
                    kGlavna.TablaArtikli.AcceptChanges()
                Else
                    Throw New Exception("Brisanje otpremnice nije uspijelo !!!")
                End If
            Catch ex As Exception
                BrisiDostavnicu = False
                If sqltr IsNot Nothing Then sqltr.Rollback()
                kGlavna.TablaArtikli.RejectChanges()
                MsgBox(ex.Message)
                Exit Try
            Finally
                conn.Close()
                kGlavna.Popunjavam = False
            End Try
        End Using

        ' Logged from the row captured before the delete; unlike in StornoDostavnice, errors here
        ' are not caught.
        If BrisiDostavnicu = True AndAlso Red_old IsNot Nothing AndAlso bLog IsNot Nothing Then
            Dim serijalizirani_redak As String = bLog.SerijalizirajXML(Red_old)
            bLog.Upis(LogK.ZapisTipoviLog.Obriši_dostavnicu, Red_old("Broj").ToString & " - " & kGlavna.DajPartnerNaziv(Red_old("Partner")), serijalizirani_redak, Red_old("ID"), _Sustav)
        End If
    End Function


    ''' <summary>
    ''' Removes a note from the loaded table only, without touching the database. Returns True only
    ''' when exactly one loaded row has the ID; otherwise the function's default False is returned.
    ''' The removal raises RowDeleted, so the totals are recomputed, and PropertyChanged for Tablica
    ''' is raised in every case.
    ''' </summary>
    Public Function MrezaBrisiDostavnicu(ByVal _id_dostavnica As Integer) As Boolean
        Try
            If Me.Tablica.Select("ID = " & _id_dostavnica.ToString).Length = 1 Then
                Dim rowzabrisati As DataRow = Me.Tablica.Select("ID = " & _id_dostavnica.ToString)(0)
                Me.Tablica.Rows.Remove(rowzabrisati)
                MrezaBrisiDostavnicu = True
            End If
        Catch ex As Exception

        Finally
            NotifyPropertyChanged("Tablica")
        End Try
    End Function

    ''' <summary>
    ''' Changing the mode rewrites Broj of every loaded row from BrojInt, Datum and BrojDodatno.
    ''' AcceptChanges before and after keeps the rewrite from leaving rows marked as modified. Each
    ''' assignment raises RowChanged, so the totals are recomputed per row when no fill is running.
    ''' </summary>
    Public WriteOnly Property Numeriranje As Byte
        Set(ByVal value As Byte)
            _Numeriranje = value
            If Me.Tablica.Rows.Count > 0 Then
                Tablica.AcceptChanges()
                For i As Integer = 0 To Me.Tablica.Rows.Count - 1
                    Select Case _Numeriranje
                        Case 0
                            Me.Tablica.Rows(i).Item("Broj") = Format(Me.Tablica.Rows(i).Item("BrojInt"), "00#") & "/" & Format(Me.Tablica.Rows(i).Item("Datum"), "yyyy")
                        Case 1
                            Me.Tablica.Rows(i).Item("Broj") = Format(Me.Tablica.Rows(i).Item("Datum"), "yyyy") & "-" & Format(Me.Tablica.Rows(i).Item("Datum"), "MM") & Format(Me.Tablica.Rows(i).Item("BrojInt"), "00#")
                        Case 2
                            If bOpcijeTvrtka.NumeriranjeCustomString.Length > 0 Then
                                Dim StrBroj As String = bOpcijeTvrtka.NumeriranjeCustomString
                                StrBroj = StrBroj.Replace("<G>", Format(Me.Tablica.Rows(i).Item("Datum"), "%y"))
                                StrBroj = StrBroj.Replace("<GG>", Format(Me.Tablica.Rows(i).Item("Datum"), "yy"))
                                StrBroj = StrBroj.Replace("<GGG>", Format(Me.Tablica.Rows(i).Item("Datum"), "yyy"))
                                StrBroj = StrBroj.Replace("<GGGG>", Format(Me.Tablica.Rows(i).Item("Datum"), "yyyy"))
                                StrBroj = StrBroj.Replace("<M>", Format(Me.Tablica.Rows(i).Item("Datum"), "%M"))
                                StrBroj = StrBroj.Replace("<MM>", Format(Me.Tablica.Rows(i).Item("Datum"), "MM"))
                                StrBroj = StrBroj.Replace("<MMM>", Format(Me.Tablica.Rows(i).Item("Datum"), "MMM"))
                                StrBroj = StrBroj.Replace("<MMMM>", Format(Me.Tablica.Rows(i).Item("Datum"), "MMMM"))
                                StrBroj = StrBroj.Replace("<D>", Format(Me.Tablica.Rows(i).Item("Datum"), "%d"))
                                StrBroj = StrBroj.Replace("<DD>", Format(Me.Tablica.Rows(i).Item("Datum"), "dd"))
                                StrBroj = StrBroj.Replace("<DDD>", Format(Me.Tablica.Rows(i).Item("Datum"), "ddd"))
                                StrBroj = StrBroj.Replace("<DDDD>", Format(Me.Tablica.Rows(i).Item("Datum"), "dddd"))
                                StrBroj = StrBroj.Replace("<B>", Me.Tablica.Rows(i).Item("BrojInt").ToString)
                                ' Same B-token padding as in Popuni.
                                For ib As Integer = 1 To StrBroj.Length - 1
                                    Dim StrSearch As String = "<"
                                    For ti As Integer = 0 To ib
                                        StrSearch &= "B"
                                    Next
                                    StrSearch &= ">"
                                    Dim StrReplace As String = String.Empty
                                    For ti As Integer = 0 To ib - 1
                                        StrReplace &= "0"
                                    Next
                                    StrReplace &= "#"

                                    StrBroj = StrBroj.Replace(StrSearch, Format(Me.Tablica.Rows(i).Item("BrojInt"), StrReplace))
                                Next
                                If IsDBNull(Me.Tablica.Rows(i).Item("BrojDodatno")) = False Then
                                    StrBroj = StrBroj.Replace("<DODATNO>", Me.Tablica.Rows(i).Item("BrojDodatno").ToString)
                                Else
                                    StrBroj = StrBroj.Replace("<DODATNO>", String.Empty)
                                End If
                                Me.Tablica.Rows(i).Item("Broj") = StrBroj


                            Else
                                Me.Tablica.Rows(i).Item("Broj") = Format(Me.Tablica.Rows(i).Item("BrojInt"), "00#") & "/" & Format(Me.Tablica.Rows(i).Item("Datum"), "yyyy")
                            End If
                    End Select

                Next
                Tablica.AcceptChanges()
            End If

        End Set
    End Property

    ''' <summary>
    ''' Setup order matters: the filter is built while _Popunjavam is still True, the tables are
    ''' created before Popuni fills them, and the change handlers are attached only after the first
    ''' fill. The instance is stored in kDostavnice, which Dispose clears.
    ''' </summary>
    Public Sub New(ByVal numer As Byte, ByVal mSustav As Integer)
        _Numeriranje = numer
        _Sustav = mSustav

        kDostavnice = Me
        ' Both stored bounds start equal to the visible range, so the first Popuni loads the
        ' current year up to the end of today. Popuni and FilterString round the 00:00:01 start
        ' down to midnight.
        m_DatumOd = New Date(Now.Year, 1, 1, 0, 0, 1)
        _StariDatumOd = m_DatumOd
        m_DatumDo = New Date(Now.Year, Now.Month, Now.Day, 23, 59, 59)
        _StariDatumDo = m_DatumDo
        m_Partner = -1
        FilterString()
        InicijalizirajTablice()
        Popuni()
        ' RowChanged and RowDeleted both go to Tabla_RowChanged, so edits, additions and removals
        ' all refresh the totals.
        AddHandler Tablica.RowChanged, AddressOf Tabla_RowChanged
        AddHandler Tablica.RowDeleted, AddressOf Tabla_RowChanged
    End Sub

    ''' <summary>
    ''' Raises PropertyChanged for bindings; info must match a property name for bound controls to
    ''' refresh.
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub
    ''' <summary>
    ''' Set by Dispose so the cleanup runs only once.
    ''' </summary>
    Private disposedValue As Boolean = False        ' To detect redundant calls

End Class
