' Keeps an in-memory DataTable of advance invoices loaded from SQLite, joined with their offer,
' the newest linked invoice, fiscal and e-invoice records, plus a second table with the item lines
' of the selected row. It recomputes SUM, MAX, MIN and AVG figures over the rows that match the
' current filter expression. Setting the date, partner or operator properties rebuilds that
' filter, and when the requested date range grows beyond what is already loaded they call Popuni
' to reload. The _Popunjavam flag is raised during loads, renumbering and reformatting, and while
' it is set the statistics handler and item reloads are skipped. Other methods write straight to
' the database: cancel, undo cancel, delete, renumber, payment toggling and mail marking.
Option Compare Text
Imports System.ComponentModel
Imports System.Data.SQLite
Imports Tipovi.Tipovi
''' <summary>
''' PropertyChanged is raised by each statistic setter so bound controls refresh. Dispose releases
''' the main table and clears the shared kAvansRacun reference that the constructor sets.
''' </summary>
Public Class AvansRacunBaza
    Implements INotifyPropertyChanged, IDisposable
    ''' <summary>
    ''' Popuni copies the first eleven reader columns into this table by ordinal, so the order of
    ''' the first eleven columns added in InicijalizirajTablice must match the order of the first
    ''' eleven columns of the Popuni query.
    ''' </summary>
    Private m_Tablica As DataTable
    ''' <summary>
    ''' Holds the item lines of the row chosen through SelektiraniID. PopuniArtikle clears and
    ''' refills it, matching columns by position.
    ''' </summary>
    Private m_TablicaArtikli As DataTable
    ''' <summary>
    ''' Each amount has a group of four statistics (SUM, MAX, MIN, AVG). Tabla_RowChanged writes
    ''' them through the public setters so every change raises PropertyChanged.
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
    ''' The range the user currently sees. It can be narrower than the range already loaded, which
    ''' is kept in _StariDatumOd and _StariDatumDo.
    ''' </summary>
    Private m_DatumOd As DateTime
    Private m_DatumDo As DateTime
    ''' <summary>
    ''' -1 means no partner condition. Any other value adds "Partner = n" to the filter expression.
    ''' </summary>
    Private m_Partner As Integer
    ''' <summary>
    ''' A DataTable filter expression, not SQL. Tabla_RowChanged joins it into each Compute
    ''' condition. FilterString, PopuniFilter and PopuniFilterProlazni replace it.
    ''' </summary>
    Private m_StringFilter As String = String.Empty
    ''' <summary>
    ''' Starts as True so that nothing reacts to property changes before the constructor has built
    ''' the tables. The constructor's call to Popuni resets it to False in its Finally block.
    ''' </summary>
    Private _Popunjavam As Boolean = True
    ''' <summary>
    ''' -1 means that no row is selected. PopuniArtikle then only empties the item table.
    ''' </summary>
    Private _SelektiraniID As Integer = -1
    ''' <summary>
    ''' Assigning a value stores the ID and, unless a load is running, reloads the item lines at
    ''' once. Callers therefore get fresh items just by changing the selection.
    ''' </summary>
    Public Property SelektiraniID() As Integer
        Get
            Return _SelektiraniID
        End Get
        Set(ByVal Value As Integer)
            _SelektiraniID = Value
            If _Popunjavam = False Then PopuniArtikle()
        End Set
    End Property
    ''' <summary>
    ''' While this is True, changes to DatumOd and DatumDo still widen the recorded load range but
    ''' do not reload. SelektiraniID does not reload items, and the statistics are not recomputed.
    ''' The Popuni call after it uses the widened range.
    ''' </summary>
    Public Property Popunjavam() As Boolean
        Get
            Return _Popunjavam
        End Get
        Set(ByVal Value As Boolean)
            _Popunjavam = Value
        End Set
    End Property
    ''' <summary>
    ''' The getter exposes the current filter expression. Assigning to it has no effect, so the
    ''' filter can only be changed through the filter methods and the range, partner and operator
    ''' properties.
    ''' </summary>
    Public Property BindFilter() As String
        Get
            Return m_StringFilter
        End Get
        Set(ByVal Value As String)

        End Set
    End Property
    ''' <summary>
    ''' These hold the earliest start and latest end requested so far. They only ever widen, and
    ''' Popuni queries exactly this window. Shrinking the visible range therefore narrows the filter
    ''' without reloading.
    ''' </summary>
    Private _StariDatumOd As DateTime
    Private _StariDatumDo As DateTime
    Public Property DatumOd() As DateTime
        Get
            Return m_DatumOd
        End Get
        Set(ByVal Value As DateTime)
            m_DatumOd = Value
            ' Reload only when the new start lies before everything loaded so far. For example, if
            ' the loaded range starts on the 1st of a month, moving the start to the 5th only
            ' refilters, but moving it into the previous month widens _StariDatumOd and reloads.
            ' FilterString runs in both cases.
            If _StariDatumOd > m_DatumOd Then
                _StariDatumOd = m_DatumOd
                If Popunjavam = False Then Popuni()
            End If
            FilterString()
        End Set
    End Property
    Public Property DatumDo() As DateTime
        Get
            Return m_DatumDo
        End Get
        Set(ByVal Value As DateTime)
            m_DatumDo = Value
            ' This mirrors DatumOd for the end of the range: a later end widens _StariDatumDo and
            ' reloads, and an earlier end only refilters in memory.
            If _StariDatumDo < m_DatumDo Then
                _StariDatumDo = m_DatumDo
                If Popunjavam = False Then Popuni()
            End If
            FilterString()
        End Set
    End Property
    ''' <summary>
    ''' Changing the partner never touches the database. It only rebuilds the filter and recomputes
    ''' the statistics over rows that are already loaded.
    ''' </summary>
    Public Property Partner() As Integer
        Get
            Return m_Partner
        End Get
        Set(ByVal Value As Integer)
            m_Partner = Value
            FilterString()
        End Set
    End Property
    ''' <summary>
    ''' -1 turns the operator condition off. Popuni maps an operator of -1 stored in the database to
    ''' -4, so filtering on -4 selects those rows.
    ''' </summary>
    Private _IDOperater As Integer = -1
    Public Property IDOperater() As Integer
        Get
            Return _IDOperater
        End Get
        Set(ByVal Value As Integer)
            _IDOperater = Value
            FilterString()
        End Set
    End Property
    ''' <summary>
    ''' Returns the shared table that Popuni fills. Assigning to it has no effect, so the table
    ''' created in InicijalizirajTablice stays in place for the life of the object.
    ''' </summary>
    Public Property Tablica() As DataTable
        Get
            Return m_Tablica
        End Get
        Set(ByVal Value As DataTable)

        End Set
    End Property
    ''' <summary>
    ''' A caller may supply its own table here. PopuniArtikle then fills it by column position, so
    ''' it needs at least the thirteen columns that InicijalizirajTablice defines, in the same
    ''' order.
    ''' </summary>
    Public Property TAblicaArtikli() As DataTable
        Get
            Return m_TablicaArtikli
        End Get
        Set(ByVal value As DataTable)
            m_TablicaArtikli = value
        End Set
    End Property
    ''' <summary>
    ''' Every statistic setter raises PropertyChanged on each assignment, even when the value has
    ''' not changed. Each recalculation therefore fires one event per statistic.
    ''' </summary>
    Public Property IznosSUM() As Decimal
        Get
            Return m_IznosSUM
        End Get
        Set(ByVal Value As Decimal)
            m_IznosSUM = Value
            NotifyPropertyChanged("IznosSUM")
        End Set
    End Property
    Public Property IznosMAX() As Decimal
        Get
            Return m_IznosMAX
        End Get
        Set(ByVal Value As Decimal)
            m_IznosMAX = Value
            NotifyPropertyChanged("IznosMAX")
        End Set
    End Property
    Public Property IznosMIN() As Decimal
        Get
            Return m_IznosMIN
        End Get
        Set(ByVal Value As Decimal)
            m_IznosMIN = Value
            NotifyPropertyChanged("IznosMIN")
        End Set
    End Property
    Public Property IznosAVG() As Decimal
        Get
            Return m_IznosAVG
        End Get
        Set(ByVal Value As Decimal)
            m_IznosAVG = Value
            NotifyPropertyChanged("IznosAVG")
        End Set
    End Property
    Public Property RabatSUM() As Decimal
        Get
            Return m_RabatSUM
        End Get
        Set(ByVal Value As Decimal)
            m_RabatSUM = Value
            NotifyPropertyChanged("RabatSUM")
        End Set
    End Property
    Public Property RabatMAX() As Decimal
        Get
            Return m_RabatMAX
        End Get
        Set(ByVal Value As Decimal)
            m_RabatMAX = Value
            NotifyPropertyChanged("RabatMAX")
        End Set
    End Property
    Public Property RabatMIN() As Decimal
        Get
            Return m_RabatMIN
        End Get
        Set(ByVal Value As Decimal)
            m_RabatMIN = Value
            NotifyPropertyChanged("RabatMIN")
        End Set
    End Property
    Public Property RabatAVG() As Decimal
        Get
            Return m_RabatAVG
        End Get
        Set(ByVal Value As Decimal)
            m_RabatAVG = Value
            NotifyPropertyChanged("RabatAVG")
        End Set
    End Property
    Public Property PopustSUM() As Decimal
        Get
            Return m_PopustSUM
        End Get
        Set(ByVal Value As Decimal)
            m_PopustSUM = Value
            NotifyPropertyChanged("PopustSUM")
        End Set
    End Property
    Public Property PopustMAX() As Decimal
        Get
            Return m_PopustMAX
        End Get
        Set(ByVal Value As Decimal)
            m_PopustMAX = Value
            NotifyPropertyChanged("PopustMAX")
        End Set
    End Property
    Public Property PopustMIN() As Decimal
        Get
            Return m_PopustMIN
        End Get
        Set(ByVal Value As Decimal)
            m_PopustMIN = Value
            NotifyPropertyChanged("PopustMIN")
        End Set
    End Property
    Public Property PopustAVG() As Decimal
        Get
            Return m_PopustAVG
        End Get
        Set(ByVal Value As Decimal)
            m_PopustAVG = Value
            NotifyPropertyChanged("PopustAVG")
        End Set
    End Property
    Public Property UkupnoSUM() As Decimal
        Get
            Return m_UkupnoSUM
        End Get
        Set(ByVal Value As Decimal)
            m_UkupnoSUM = Value
            NotifyPropertyChanged("UkupnoSUM")
        End Set
    End Property
    Public Property UkupnoMAX() As Decimal
        Get
            Return m_UkupnoMAX
        End Get
        Set(ByVal Value As Decimal)
            m_UkupnoMAX = Value
            NotifyPropertyChanged("UkupnoMAX")
        End Set
    End Property
    Public Property UkupnoMIN() As Decimal
        Get
            Return m_UkupnoMIN
        End Get
        Set(ByVal Value As Decimal)
            m_UkupnoMIN = Value
            NotifyPropertyChanged("UkupnoMIN")
        End Set
    End Property
    Public Property UkupnoAVG() As Decimal
        Get
            Return m_UkupnoAVG
        End Get
        Set(ByVal Value As Decimal)
            m_UkupnoAVG = Value
            NotifyPropertyChanged("UkupnoAVG")
        End Set
    End Property
    Public Property PorezSUM() As Decimal
        Get
            Return m_PorezSUM
        End Get
        Set(ByVal Value As Decimal)
            m_PorezSUM = Value
            NotifyPropertyChanged("PorezSUM")
        End Set
    End Property
    Public Property PorezMAX() As Decimal
        Get
            Return m_PorezMAX
        End Get
        Set(ByVal Value As Decimal)
            m_PorezMAX = Value
            NotifyPropertyChanged("PorezMAX")
        End Set
    End Property
    Public Property PorezMIN() As Decimal
        Get
            Return m_PorezMIN
        End Get
        Set(ByVal Value As Decimal)
            m_PorezMIN = Value
            NotifyPropertyChanged("PorezMIN")
        End Set
    End Property
    Public Property PorezAVG() As Decimal
        Get
            Return m_PorezAVG
        End Get
        Set(ByVal Value As Decimal)
            m_PorezAVG = Value
            NotifyPropertyChanged("PorezAVG")
        End Set
    End Property
    Public Property SveUkupnoSUM() As Decimal
        Get
            Return m_SveUkupnoSUM
        End Get
        Set(ByVal Value As Decimal)
            m_SveUkupnoSUM = Value
            NotifyPropertyChanged("SveUkupnoSUM")
        End Set
    End Property
    Public Property SveUkupnoMAX() As Decimal
        Get
            Return m_SveUkupnoMAX
        End Get
        Set(ByVal Value As Decimal)
            m_SveUkupnoMAX = Value
            NotifyPropertyChanged("SveUkupnoMAX")
        End Set
    End Property
    Public Property SveUkupnoMIN() As Decimal
        Get
            Return m_SveUkupnoMIN
        End Get
        Set(ByVal Value As Decimal)
            m_SveUkupnoMIN = Value
            NotifyPropertyChanged("SveUkupnoMIN")
        End Set
    End Property
    Public Property SveUkupnoAVG() As Decimal
        Get
            Return m_SveUkupnoAVG
        End Get
        Set(ByVal Value As Decimal)
            m_SveUkupnoAVG = Value
            NotifyPropertyChanged("SveUkupnoAVG")
        End Set
    End Property
    ''' <summary>
    ''' Builds the schemas of both tables and hooks the statistics handler. The constructor must
    ''' call it before Popuni, because Popuni and the handler use m_Tablica.
    ''' </summary>
    Private Function InicijalizirajTablice() As Byte
        m_Tablica = New DataTable
        With m_Tablica.Columns
            .Add("ID", GetType(Integer))
            ' Only rows added without an ID get automatic numbers. Popuni sets ID from the
            ' database for every row it reads.
            .Item(0).AutoIncrement = True
            .Item(0).AutoIncrementStep = 1
            .Add("Broj", GetType(String))
            .Add("Datum", GetType(Date))
            .Add("Partner", GetType(Integer))
            .Add("Ukupno", GetType(Decimal))
            .Add("Porez", GetType(Decimal))
            .Add("Sveukupno", GetType(Decimal))
            .Add("storno", GetType(Integer))
            ' Popuni fills this column with the raw stored number, because the query selects
            ' T1.Broj a second time. Renumeriraj and PromijeniNumeriranje rebuild the formatted
            ' Broj from it.
            .Add("BrojInt", GetType(Integer))
            .Add("Komentar", GetType(String))
            ' PopuniArtikle compares this value with "0" to decide whether to read item lines from
            ' PonudaArtikliProlazni or from PonudaArtikli.
            .Add("Prolazna", GetType(Integer))
            .Add("IDDokument", GetType(Integer))
            ' Popuni sets 0 when the offer has a linked invoice in Fakture and 1 when it has one
            ' in FaktureMalo. When both exist, the FaktureMalo values are written last and win.
            .Add("Vrsta", GetType(Byte))
            .Add("BrojDokumenta", GetType(String))
            .Add("DatumDokumenta", GetType(DateTime))
            .Add("ImaPrivitke", GetType(Integer))
            .Add("IDPonuda", GetType(Integer))
            .Add("BrojPonuda", GetType(String))
            .Add("DatumPonuda", GetType(DateTime))
            .Add("IDFiskal", GetType(Integer))
            .Add("JIR", GetType(String))
            .Add("IDNacinPlacanja", GetType(Integer))
            .Add("StornoREF", GetType(Integer))
            .Add("MailCheck", GetType(Date))
            .Add("ElectronicID", GetType(String))
            .Add("ERacunStatus", GetType(String))
            .Add("IDValute", GetType(Integer))
            .Add("IDOperater", GetType(Integer))
            .Add("IspisJezik", GetType(Integer))
            ' Mirrors whether MailCheck holds a value (1) or is empty (0). MailCheck reads it to
            ' decide which way to toggle.
            .Add("MailCheckBOOL", GetType(Integer))
        End With
        ' The same handler is hooked to row changes and to row deletions, so removing a row also
        ' refreshes the statistics. Popuni removes and re-adds the RowChanged hook around a load.
        AddHandler m_Tablica.RowChanged, New DataRowChangeEventHandler(AddressOf Tabla_RowChanged)
        AddHandler m_Tablica.RowDeleted, New DataRowChangeEventHandler(AddressOf Tabla_RowChanged)
        ' Columns 0 to 11 line up with the twelve columns of both PopuniArtikle queries. The
        ' trailing rbr column is filled with a running count instead.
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
            .Add("artikal", GetType(Integer))
            .Add("RUC", GetType(Decimal))
            .Add("rbr", GetType(Integer))
        End With
    End Function
    ''' <summary>
    ''' Toggles the mail-sent mark for each listed ID. A row without a mark gets the current time,
    ''' and a marked row gets NULL. The in-memory MailCheck and MailCheckBOOL columns are updated to
    ''' match. There is no transaction, so rows handled before a failure keep their new value.
    ''' </summary>
    Public Function MailCheck(ByVal indexi() As Integer) As Boolean
        Dim Ispis As Integer
        Using dbKonekcija As SQLiteConnection = New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                dbKonekcija.Open()
                Dim dbKomanda As SQLiteCommand
                For i As Integer = 0 To indexi.Length - 1
                    ' Select(...)(0) throws when the ID is not in the loaded table. The Catch
                    ' block then shows the message and returns False.
                    Dim row As DataRow = Me.Tablica.Select("ID = " & indexi(i).ToString)(0)
                    Ispis = 0
                    ' The new state is the opposite of the cached flag: a 0 flag becomes 1 with
                    ' the current time, and a 1 flag becomes 0 with NULL.
                    If CInt(row.Item("MailCheckBOOL")) = 0 Then
                        Ispis = 1
                    End If
                    dbKomanda = New SQLiteCommand("UPDATE AvansRacun SET MailCheck = @Datum WHERE ID = " & row.Item("ID").ToString, dbKonekcija)

                    If Ispis = 0 Then
                        dbKomanda.Parameters.AddWithValue("@Datum", DBNull.Value)
                    Else
                        dbKomanda.Parameters.AddWithValue("@Datum", Now)
                    End If

                    dbKomanda.ExecuteNonQuery()

                    ' Reads the value back from the parameter, so the cached row holds exactly
                    ' what was written: the same timestamp, or DBNull.
                    row.Item("MailCheck") = dbKomanda.Parameters(0).Value
                    row.Item("MailCheckBOOL") = Ispis
                Next
                MailCheck = True
            Catch ex As Exception
                MailCheck = False
                MsgBox(ex.Message)
                Exit Function
            Finally
                dbKonekcija.Close()
            End Try
        End Using

    End Function
    ''' <summary>
    ''' Finds the advance invoices whose offer has pass-through item lines that match the caller's
    ''' SQL condition. It turns their IDs into a filter expression together with the current date
    ''' and partner bounds, stores that as the active filter and recomputes the statistics.
    ''' </summary>
    Public Function PopuniFilterProlazni(ByVal strArtikli As String) As String
        Dim PrviUpisan As Boolean
        Dim glString As String = String.Empty
        If strArtikli Is Nothing Then strArtikli = String.Empty
        Dim MyFiltriraj As String = String.Empty
        Using dbkonekcija As SQLiteConnection = New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                dbkonekcija.Open()
                Dim dbKomanda As SQLiteCommand
                Dim dbRead As SQLiteDataReader
                Dim StrSql As String = String.Empty
                ' strArtikli is appended after WHERE as a raw SQL condition on the joined
                ' PonudaArtikliProlazni, Ponude and AvansRacun columns. The caller must therefore
                ' pass valid SQL, not a DataTable expression.
                If strArtikli.Length > 0 Then StrSql &= "SELECT AvansRacun.ID FROM PonudaArtikliProlazni LEFT JOIN (Ponude inner join AvansRacun ON Ponude.ID = AvansRacun.IDPonuda) ON PonudaArtikliProlazni.IDPonuda = Ponude.ID WHERE " & strArtikli
                ' Grouping by AvansRacun.ID gives one row per invoice, even when several item
                ' lines of the same offer match.
                StrSql &= " GROUP BY AvansRacun.ID"
                dbKomanda = New SQLiteCommand(StrSql, dbkonekcija)
                dbRead = dbKomanda.ExecuteReader(CommandBehavior.CloseConnection)

                ' Builds an OR chain from the IDs. IDs 3, 8 and 12 give "ID = 3 OR ID = 8 OR ID =
                ' 12", which is later wrapped in parentheses so it binds correctly against the
                ' ANDed date condition.
                Do While dbRead.Read = True
                    If PrviUpisan = False Then
                        MyFiltriraj = "ID = " & dbRead.Item(0).ToString
                        PrviUpisan = True
                    Else
                        MyFiltriraj &= " OR ID = " & dbRead.Item(0).ToString
                    End If
                Loop
                dbRead.Close()
                dbRead = Nothing
            Catch ex As SQLiteException
                MsgBox(ex.Message)
            Finally
                dbkonekcija.Close()
            End Try
        End Using
        ' Unlike FilterString, this passes m_DatumOd and m_DatumDo to Vratidatum as they are,
        ' without widening them to whole days, and it adds no IDOperater condition.
        glString = "Datum >= " & Vratidatum(m_DatumOd, False, True) & " AND Datum <= " & Vratidatum(m_DatumDo, True, True)
        If m_Partner > -1 Then
            glString &= " AND Partner = " & m_Partner.ToString
        End If
        If MyFiltriraj.Length > 0 Then
            glString &= " AND (" & MyFiltriraj & ")"
        Else
            ' With no matching IDs, "ID = -1" is appended so the filter keeps narrowing the rows
            ' instead of dropping the article condition.
            glString &= " AND ID = -1"
        End If
        ' The stored filter lasts until the next FilterString call. Any later change to DatumOd,
        ' DatumDo, Partner or IDOperater rebuilds it without the ID list.
        m_StringFilter = glString
        ' The handler ignores its arguments. A dummy event argument is enough to force the
        ' statistics to be recomputed against the new filter.
        Tabla_RowChanged(Nothing, New DataRowChangeEventArgs(Nothing, DataRowAction.Nothing))
        PopuniFilterProlazni = glString
    End Function
    ''' <summary>
    ''' Works like PopuniFilterProlazni but searches the regular PonudaArtikli lines. It combines a
    ''' condition on goods (artikal = 1) and a condition on services (artikal = 0), so an invoice
    ''' qualifies if either condition matches.
    ''' </summary>
    Public Function PopuniFilter(ByVal strArtikli As String, ByVal strUsluge As String) As String
        Dim PrviUpisan As Boolean
        Dim glString As String = String.Empty
        If strArtikli Is Nothing Then strArtikli = String.Empty
        If strUsluge Is Nothing Then strUsluge = String.Empty
        Dim MyFiltriraj As String = String.Empty
        Using dbkonekcija As SQLiteConnection = New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                dbkonekcija.Open()
                Dim dbKomanda As SQLiteCommand
                Dim dbRead As SQLiteDataReader
                Dim StrSql As String = String.Empty
                If strArtikli.Length > 0 Then StrSql &= "SELECT AvansRacun.ID FROM PonudaArtikli LEFT JOIN (Ponude inner join AvansRacun ON Ponude.ID = AvansRacun.IDPonuda) ON PonudaArtikli.IDPonuda = Ponude.ID WHERE artikal = 1 AND " & strArtikli
                ' UNION joins the two SELECTs and removes IDs that both branches return. It is
                ' used only when both conditions are given.
                If strUsluge.Length > 0 And strArtikli.Length > 0 Then StrSql &= " UNION "
                If strUsluge.Length > 0 Then StrSql &= "SELECT AvansRacun.ID FROM PonudaArtikli LEFT JOIN (Ponude inner join AvansRacun ON Ponude.ID = AvansRacun.IDPonuda) ON PonudaArtikli.IDPonuda = Ponude.ID WHERE artikal = 0 AND " & strUsluge
                ' GROUP BY is appended only when at least one condition built a SELECT, so each
                ' invoice ID appears once.
                If strUsluge.Length > 0 Or strArtikli.Length > 0 Then StrSql &= " GROUP BY AvansRacun.ID"
                dbKomanda = New SQLiteCommand(StrSql, dbkonekcija)
                dbRead = dbKomanda.ExecuteReader(CommandBehavior.CloseConnection)

                Do While dbRead.Read = True
                    If PrviUpisan = False Then
                        MyFiltriraj = "ID = " & dbRead.Item(0).ToString
                        PrviUpisan = True
                    Else
                        MyFiltriraj &= " OR ID = " & dbRead.Item(0).ToString
                    End If
                Loop
                dbRead.Close()
                dbRead = Nothing
            Catch ex As SQLiteException
                MsgBox(ex.Message)
            Finally
                dbkonekcija.Close()
            End Try
        End Using
        glString = "Datum >= " & Vratidatum(m_DatumOd, False, True) & " AND Datum <= " & Vratidatum(m_DatumDo, True, True)
        If m_Partner > -1 Then
            glString &= " AND Partner = " & m_Partner.ToString
        End If
        If MyFiltriraj.Length > 0 Then
            glString &= " AND (" & MyFiltriraj & ")"
        Else
            glString &= " AND ID = -1"
        End If
        m_StringFilter = glString
        Tabla_RowChanged(Nothing, New DataRowChangeEventArgs(Nothing, DataRowAction.Nothing))
        PopuniFilter = glString
    End Function
    ''' <summary>
    ''' Toggles the paid flag of an invoice in the Fakture table inside one transaction. Paying adds
    ''' a FakturePlacanje record and, for a given account, a ZiracPromet deposit, and raises the
    ''' cached balance. Unpaying removes those records and lowers the balance. Returns True only
    ''' when the transaction commits.
    ''' </summary>
    Public Function CheckFakture(ByVal redak As DataRow, ByVal IDZiro As Integer) As Boolean
        Dim NovoPlaceno As Integer
        Dim FiskalCheckList As New ArrayList
        Using dbKonekcija As SQLiteConnection = New SQLiteConnection(bOpcijeLokalno.ConnectionString)

            Dim dbTrans As SQLiteTransaction = Nothing
            Try
                ' kGlavna.Popunjavam stays True for the whole operation, and the Finally block
                ' always resets it to False.
                kGlavna.Popunjavam = True
                dbKonekcija.Open()
                dbTrans = dbKonekcija.BeginTransaction
                ' NovoPlaceno starts at 0, so a row already marked paid becomes unpaid and an
                ' unpaid row becomes paid.
                If CInt(redak("Placeno")) = 0 Then
                    NovoPlaceno = 1
                End If
                ' The status is written into the SQL text, while the date goes in as a parameter:
                ' the current time when paying, NULL when unpaying.
                Dim Sql = "UPDATE Fakture SET Placeno = " & NovoPlaceno.ToString & ", PlacenoDatum = @PlacenoDatum WHERE ID = " & redak.Item("ID").ToString
                Dim dbKomanda As New SQLiteCommand(Sql, dbKonekcija)
                dbKomanda.Transaction = dbTrans
                If NovoPlaceno = 1 Then
                    dbKomanda.Parameters.AddWithValue("@PlacenoDatum", Now)
                Else
                    dbKomanda.Parameters.AddWithValue("@PlacenoDatum", DBNull.Value)
                End If
                ' Only an update that hits exactly one invoice continues. Any other count throws,
                ' which rolls the transaction back in the Catch block.
                If dbKomanda.ExecuteNonQuery = 1 Then
                    If NovoPlaceno = 0 Then
                        Sql = "DELETE FROM FakturePlacanje WHERE IDFakture =" & redak.Item("ID").ToString
                    Else
                        ' The payment amount is read from Fakture.Sveukupno inside the same
                        ' statement, so it matches the stored total and not the cached row.
                        Sql = "INSERT INTO FakturePlacanje (IDFakture, Datum, Iznos, rbr) VALUES (" & redak.Item("ID").ToString & ", @PlacenoDatum, (SELECT Sveukupno FROM Fakture WHERE ID =" & redak.Item("ID").ToString & "), 0)"
                    End If
                    ' The @PlacenoDatum parameter added for the first UPDATE is still attached to
                    ' the command. The INSERT therefore reuses the same timestamp.
                    dbKomanda.CommandText = Sql
                    dbKomanda.ExecuteNonQuery()


                    redak("Placeno") = NovoPlaceno
                    Dim row() As DataRow
                    If NovoPlaceno = 1 Then
                        If IDZiro > -1 Then
                            ' The new ZiracPromet ID is the current maximum plus one. An empty
                            ' table, where MAX returns NULL, gives 0; a maximum of 41 gives 42.
                            dbKomanda.CommandText = "SELECT MAX(ID) FROM ZiracPromet"
                            Dim o As Object = dbKomanda.ExecuteScalar
                            Dim IIDZirac As Integer
                            If Not o Is Nothing Then
                                If Not o.Equals(DBNull.Value) Then
                                    IIDZirac = CInt(o) + 1
                                Else
                                    IIDZirac = 0
                                End If
                            Else
                                IIDZirac = 0
                            End If

                            ' Inside the open transaction the highest FakturePlacanje ID for this
                            ' invoice is the payment row inserted just before. The deposit records
                            ' that ID, or -1 if none is found.
                            dbKomanda.CommandText = "SELECT MAX(ID) FROM FakturePlacanje WHERE IDFakture = " & redak.Item("ID").ToString
                            o = dbKomanda.ExecuteScalar
                            Dim IDDokument As Integer
                            If Not o Is Nothing Then
                                If Not o.Equals(DBNull.Value) Then
                                    IDDokument = CInt(o)
                                Else
                                    IDDokument = -1
                                End If
                            Else
                                IDDokument = -1
                            End If

                            ' The parameters are cleared first, because the command still carries
                            ' @PlacenoDatum from the earlier statements.
                            dbKomanda.CommandText = "INSERT INTO ZiracPromet(ID, Datum, Iznos, Vrsta, Komentar, IDZirac, IDDokument) VALUES (@ID, @Datum, @Iznos, 1, @Komentar, @IDZirac,@IDDokument)"
                            With dbKomanda.Parameters
                                .Clear()
                                .AddWithValue("@ID", IIDZirac)
                                .AddWithValue("@Datum", Now)
                                .AddWithValue("@Iznos", CDec(redak.Item("Sveukupno")))
                                .AddWithValue("@Komentar", "Uplata generirana plaćanjem izlaznog računa br.""" & redak.Item("Broj").ToString & """")
                                .AddWithValue("@IDZirac", IDZiro)
                                .AddWithValue("@IDDokument", IDDokument)
                            End With
                            If dbKomanda.ExecuteNonQuery > 0 Then
                                ' The open deposits view gets the same record only when it shows
                                ' the account being credited. AcceptChanges marks the new row as
                                ' unchanged, so it does not count as a pending insert.
                                If Not kGlavna.kZiroUplateIsplate Is Nothing Then
                                    If kGlavna.kZiroUplateIsplate.IDOdabraniZiro = IDZiro Then
                                        Dim RowNewUplata As DataRow = kGlavna.kZiroUplateIsplate.TablicaUplate.NewRow
                                        RowNewUplata.Item("ID") = IIDZirac
                                        RowNewUplata.Item("Datum") = Now
                                        RowNewUplata.Item("Iznos") = CDec(redak.Item("Sveukupno"))
                                        RowNewUplata.Item("Opis") = "Uplata generirana plaćanjem izlaznog računa br.""" & redak.Item("Broj").ToString & """"
                                        RowNewUplata.Item("Vrsta") = 1
                                        RowNewUplata.Item("Zaduzenje") = CDec(redak.Item("Sveukupno"))
                                        RowNewUplata.Item("IDDokumenta") = redak.Item("ID")
                                        kGlavna.kZiroUplateIsplate.TablicaUplate.Rows.Add(RowNewUplata)
                                        kGlavna.kZiroUplateIsplate.TablicaUplate.AcceptChanges()
                                    End If
                                End If
                                ' Raises the cached balance of the account in kGlavna.TablaZiro by
                                ' the invoice total. If the account row is not found exactly once,
                                ' the balance is left as it is.
                                row = kGlavna.TablaZiro.Select("ID = " & IDZiro.ToString)
                                If row.Length = 1 Then
                                    kGlavna.Popunjavam = True
                                    row(0).Item("Stanje") = CDec(row(0).Item("Stanje")) + CDec(redak.Item("Sveukupno"))
                                    kGlavna.Popunjavam = False
                                End If
                            End If
                        End If
                    Else

                        ' When unpaying, the account is looked up from the deposit that points at
                        ' this invoice's ID with Vrsta 1. If ExecuteScalar finds no such row, no
                        ' deposit is deleted and no balance changes.
                        dbKomanda.CommandText = "SELECT IDZirac FROM ZiracPromet WHERE IDDokument = " & redak.Item("ID").ToString & " AND Vrsta = 1"
                        Dim o As Object = dbKomanda.ExecuteScalar
                        If Not o Is Nothing Then
                            If Not o.Equals(DBNull.Value) Then
                                IDZiro = CInt(o)
                            End If
                            ' The invoice ID goes in as a parameter here, after the leftover
                            ' parameters have been cleared.
                            dbKomanda.CommandText = "DELETE FROM  ZiracPromet WHERE IDDokument = @ID AND Vrsta = 1"
                            With dbKomanda.Parameters
                                .Clear()
                                .AddWithValue("@ID", redak.Item("ID"))
                            End With
                            If dbKomanda.ExecuteNonQuery > 0 Then
                                If Not kGlavna.kZiroUplateIsplate Is Nothing Then
                                    If kGlavna.kZiroUplateIsplate.IDOdabraniZiro = IDZiro Then
                                        row = kGlavna.kZiroUplateIsplate.TablicaUplate.Select("IDDokumenta = " & redak.Item("ID").ToString & " AND Vrsta = 1")
                                        If row.Length = 1 Then kGlavna.kZiroUplateIsplate.TablicaUplate.Rows.Remove(row(0))
                                    End If
                                End If
                                ' Lowers the cached balance by the invoice total. This runs only
                                ' when at least one deposit row was deleted.
                                row = kGlavna.TablaZiro.Select("ID = " & IDZiro.ToString)
                                If row.Length = 1 Then
                                    row(0).Item("Stanje") = CDec(row(0).Item("Stanje")) - CDec(redak.Item("Sveukupno"))
                                End If
                            End If
                        End If
                    End If
                    ' Committing only here means the Fakture update, the payment records and the
                    ' deposit succeed or fail together.
                    dbTrans.Commit()
                    CheckFakture = True
                Else
                    Throw New Exception("Promjena nije uspijela !!!")
                End If
            Catch ex As Exception
                dbTrans.Rollback()
                CheckFakture = False
                MsgBox(ex.Message)
            Finally
                dbKonekcija.Close()
                kGlavna.Popunjavam = False
            End Try
        End Using
        If FiskalCheckList.Count > 0 And CheckFakture Then
            For i As Integer = 0 To FiskalCheckList.Count - 1
                kGlavna.RefreshFond(CInt(FiskalCheckList(i)), True)
            Next
        End If
    End Function
    ''' <summary>
    ''' Reloads the item lines of the selected advance invoice from the lines of its offer, in
    ''' stored rbr order. With no selection it only empties the table. Errors are shown in a message
    ''' box and leave whatever rows were loaded before the failure.
    ''' </summary>
    Public Function PopuniArtikle() As Byte
        If _SelektiraniID > -1 Then
            Using dbKonekcija As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
                Dim dbKomanda As SQLiteCommand
                Dim dbRead As SQLiteDataReader
                Try
                    ' BeginLoadData suspends notifications and index upkeep while the rows are
                    ' replaced. EndLoadData runs in Finally, so the table is never left in load
                    ' mode.
                    m_TablicaArtikli.BeginLoadData()
                    m_TablicaArtikli.Rows.Clear()
                    dbKonekcija.Open()
                    Dim Rbr As Integer = 1
                    Dim Prolazni As Boolean
                    ' The selected ID must be present in m_Tablica, otherwise Select(...)(0)
                    ' throws. Because of Option Compare Text, the string comparison with "0" is
                    ' done as text.
                    If m_Tablica.Select("ID = " & _SelektiraniID.ToString)(0).Item("Prolazna").ToString = "0" Then
                        Prolazni = False
                    Else
                        Prolazni = True
                    End If
                    Dim strSql As String = String.Empty
                    If Prolazni = True Then
                        ' Pass-through lines have no code, article flag or margin. They get "---"
                        ' as Sifra, -1 for artikal and NULL for RUC, so the column count stays at
                        ' twelve like the other query.
                        strSql = "SELECT '---', Naziv, Kolicina, NabCijena, Rabat, Cijena, (Cijena * Kolicina), Skonto, PorezIznos, Ukupno, -1,null FROM PonudaArtikliProlazni WHERE IDPonuda =(SELECT IDPonuda FROM AvansRacun WHERE ID = " & _SelektiraniID.ToString & ") ORDER BY rbr"
                    Else
                        ' RUC is the net line value minus the purchase cost, with a missing
                        ' purchase price counted as 0. Cijena 10, Kolicina 3, Skonto 2 and
                        ' CijenaNabava 6 give (30 - 2) - 18 = 10.
                        strSql = "SELECT Sifra, Naziv, Kolicina, NabCijena, Rabat, Cijena, (Cijena * Kolicina), Skonto, PorezIznos, Ukupno, artikal,((Cijena * Kolicina) - Skonto )- (ifnull(CijenaNabava,0) * Kolicina) AS RUC FROM PonudaArtikli WHERE IDPonuda = (SELECT IDPonuda FROM AvansRacun WHERE ID = " & _SelektiraniID.ToString & ") ORDER BY rbr"
                    End If

                    dbKomanda = New SQLiteCommand(strSql, dbKonekcija)
                    dbRead = dbKomanda.ExecuteReader(CommandBehavior.CloseConnection)
                    Dim dbNewRow As DataRow = Nothing
                    Do While dbRead.Read = True
                        dbNewRow = m_TablicaArtikli.NewRow
                        ' Values are copied by ordinal: Cijena * Kolicina fills Iznos, Skonto
                        ' fills Popust and PorezIznos fills Porez.
                        For i As Integer = 0 To dbRead.FieldCount - 1
                            dbNewRow(i) = dbRead.Item(i)
                        Next
                        ' rbr is renumbered 1, 2, 3 in read order and is not taken from the
                        ' database. Gaps in the stored sequence therefore disappear in the grid.
                        dbNewRow.Item("rbr") = Rbr
                        m_TablicaArtikli.Rows.Add(dbNewRow)
                        Rbr = Rbr + 1
                    Loop
                    dbRead.Close()
                    dbRead = Nothing
                Catch ex As Exception
                    MsgBox(ex.Message)
                Finally
                    dbKonekcija.Close()
                    m_TablicaArtikli.EndLoadData()
                End Try
            End Using
        Else
            ' With no valid selection the table is only emptied, without opening a connection.
            m_TablicaArtikli.Rows.Clear()
        End If
    End Function
    ''' <summary>
    ''' Removes a row from the in-memory table only. The database is not touched. Returns True when
    ''' exactly one row has that ID and False otherwise. PropertyChanged("Tablica") is raised on
    ''' every call.
    ''' </summary>
    Public Function MrezaBrisiAvans(ByVal _id_avans As Integer) As Boolean
        Try
            If m_Tablica.Select("ID = " & _id_avans.ToString).Length = 1 Then
                Dim RowAvans As DataRow = m_Tablica.Select("ID = " & _id_avans.ToString)(0)
                ' Removing the row fires RowDeleted, which runs Tabla_RowChanged and recomputes
                ' the statistics, unless a load is in progress.
                m_Tablica.Rows.Remove(RowAvans)
                Return True
            End If
        Catch ex As Exception

        Finally
            NotifyPropertyChanged("Tablica")
        End Try
    End Function
    ''' <summary>
    ''' Loads advance invoices in one of three modes. With no arguments it clears the table and
    ''' reloads the whole recorded date window. With _id_racun it refreshes a single invoice. With
    ''' StrIDPopuniFilter it refreshes a list of IDs. In the two refresh modes, existing rows are
    ''' edited in place and unknown ones are appended. Returns the last row processed, or Nothing
    ''' when the query returns no rows.
    ''' </summary>
    Public Function Popuni(Optional ByVal _id_racun As Integer = -1, Optional ByVal StrIDPopuniFilter As String = "") As DataRow
        Dim Selektirana As DataRow = Nothing
        Using dbKonekcija As SQLiteConnection = New SQLiteConnection(bOpcijeLokalno.ConnectionString)

            Try
                _Popunjavam = True
                ' The handler is detached and _Popunjavam is raised so that the many row writes do
                ' not each trigger a recalculation. Both are restored in Finally, and one
                ' recalculation follows the load.
                RemoveHandler Tablica.RowChanged, New DataRowChangeEventHandler(AddressOf Tabla_RowChanged)
                ' The range is widened to whole days, from midnight to 23:59:59. The query
                ' compares with >= and <=, so times exactly on those bounds are inside.
                Dim DatumOd = New Date(_StariDatumOd.Year, _StariDatumOd.Month, _StariDatumOd.Day, 0, 0, 0)
                Dim DatumDo = New Date(_StariDatumDo.Year, _StariDatumDo.Month, _StariDatumDo.Day, 23, 59, 59)

                ' Only a full reload clears the table. The refresh modes keep all other rows.
                If _id_racun = -1 AndAlso StrIDPopuniFilter.Length = 0 Then
                    m_Tablica.Rows.Clear()
                End If
                dbKonekcija.Open()
                Dim dbKomanda As SQLiteCommand
                Dim dbRead As SQLiteDataReader
                Dim PostojiRow As Boolean
                Dim SqlString As String
                ' Each CTE numbers its rows per key by descending ID, and the joins keep rn = 1.
                ' Every advance invoice therefore joins at most the newest Fakture row, the newest
                ' FaktureMalo row, the newest fiscal record with VrstaRacun 2 and the newest
                ' e-invoice with VrstaDokumenta 3. It also joins an attachment count, which is
                ' NULL when there are no attachments. Unknown e-invoice status codes give a NULL
                ' status text.
                SqlString = "WITH FaktureCTE AS (
                                                SELECT IDPonuda,
                                                       ID AS FaktureID,
                                                       Broj AS FaktureBroj,
                                                       Datum AS FaktureDatum,
                                                       BrojDodatno AS FaktureDodatno,
                                                       ROW_NUMBER() OVER (PARTITION BY IDPonuda ORDER BY ID DESC) AS rn
                                                  FROM Fakture
                                            ),
                                            FaktureMaloCTE AS (
                                                SELECT IDPonuda,
                                                       ID AS FaktureMaloID,
                                                       Broj AS FaktureMaloBroj,
                                                       Datum AS FaktureMaloDatum,
                                                       BrojDodatno AS FaktureMaloDodatno,
                                                       ROW_NUMBER() OVER (PARTITION BY IDPonuda ORDER BY ID DESC) AS rn
                                                  FROM FaktureMalo
                                            ),
                                            AvansRacunPrivitciCTE AS (
                                                SELECT IDAvansRacun,
                                                       COUNT( * ) AS FileCount
                                                  FROM AvansRacunPrivitci
                                                 GROUP BY IDAvansRacun
                                            ),
                                            FiskalizacijaRacuniCTE AS (
                                                SELECT IDRacun,
                                                       ID AS IDFiskal,
                                                       JIR,
                                                       ROW_NUMBER() OVER (PARTITION BY IDRacun ORDER BY ID DESC) AS rn
                                                  FROM FiskalizacijaRacuni
                                                 WHERE VrstaRacun = 2
                                            ),
                                            ERacuniCTE AS (
                                                SELECT IDDokument,
                                                       ElectronicID,
                                                       StatusDokumenta,
                                                       ROW_NUMBER() OVER (PARTITION BY IDDokument ORDER BY ID DESC) AS rn
                                                  FROM ERacuni
                                                 WHERE ERacuni.VrstaDokumenta = 3
                                            )
                                            SELECT T1.ID,
                                                   T1.Broj,
                                                   T1.Datum,
                                                   Partner,
                                                   T1.Ukupno,
                                                   T1.Porez,
                                                   T1.Sveukupno,
                                                   T1.storno,
                                                   T1.Broj,
                                                   T1.Komentar,
                                                   FaktureCTE.FaktureID,
                                                   FaktureCTE.FaktureBroj,
                                                   FaktureCTE.FaktureDatum,
                                                   FaktureCTE.FaktureDodatno,
                                                   FaktureMaloCTE.FaktureMaloID,
                                                   FaktureMaloCTE.FaktureMaloBroj,
                                                   FaktureMaloCTE.FaktureMaloDatum,
                                                   FaktureMaloCTE.FaktureMaloDodatno,
                                                   NULL,
                                                   T1.Izradio,
                                                   T1.Model,
                                                   T1.PozivBroj,
                                                   T2.Prolazna,
                                                   AvansRacunPrivitciCTE.FIleCount AS ImaPrivitke,
                                                   T2.ID AS IDPonuda,
                                                   T2.Broj AS BrojPonuda,
                                                   T2.Datum AS DatumPonuda,
                                                   T2.BrojDodatno AS DodatnoPonuda,
                                                   FiskalizacijaRacuniCTE.IDFiskal,
                                                   FiskalizacijaRacuniCTE.JIR,
                                                   IDNacPlac,
                                                   StornoREF,
                                                   MailCheck,
                                                   ERacuniCTE.ElectronicID,
                                                   CASE StatusDokumenta WHEN 10 THEN 'U pripremi' WHEN 30 THEN 'Poslan' WHEN 40 THEN 'Dostavljen' WHEN 45 THEN 'Ispisan' WHEN 50 THEN 'Neuspjelo slanje' WHEN 60 THEN 'Storniran' END AS ERacuniStatus,
                                                   T2.IDValuta,
                                                   CASE WHEN T1.IDOperater <> -1 THEN T1.IDOperater ELSE -4 END AS IDOperater,
                                                   T1.IspisJezik
                                              FROM AvansRacun T1
                                                   INNER JOIN
                                                   Ponude T2 ON T1.IDPonuda = T2.ID
                                                   LEFT JOIN
                                                   FaktureCTE ON FaktureCTE.IDPonuda = T2.ID AND 
                                                                 FaktureCTE.rn = 1
                                                   LEFT JOIN
                                                   FaktureMaloCTE ON FaktureMaloCTE.IDPonuda = T2.ID AND 
                                                                     FaktureMaloCTE.rn = 1
                                                   LEFT JOIN
                                                   AvansRacunPrivitciCTE ON AvansRacunPrivitciCTE.IDAvansRacun = T1.ID
                                                   LEFT JOIN
                                                   FiskalizacijaRacuniCTE ON FiskalizacijaRacuniCTE.IDRacun = T1.ID AND 
                                                                             FiskalizacijaRacuniCTE.rn = 1
                                                   LEFT JOIN
                                                   ERacuniCTE ON ERacuniCTE.IDDokument = T1.ID AND 
                                                                 ERacuniCTE.rn = 1 "

                ' The three modes are exclusive. A single ID takes priority over an ID list, and
                ' only the full load adds the date condition and sorts by Datum.
                If _id_racun > -1 Then
                    SqlString &= " WHERE T1.ID =" & _id_racun.ToString
                ElseIf StrIDPopuniFilter.Length > 0 Then
                    ' StrIDPopuniFilter is inserted as is after IN, so it must be a complete
                    ' parenthesized SQL list, for example "(3,5,8)".
                    SqlString &= " WHERE T1.ID IN " & StrIDPopuniFilter
                Else
                    SqlString &= " WHERE T1.Datum >= @DatumOd AND T1.Datum <= @DatumDo ORDER BY T1.Datum"
                End If
                dbKomanda = New SQLiteCommand(SqlString, dbKonekcija)
                ' The date parameters exist only in the full-load mode, because only that branch
                ' of the SQL refers to them.
                If _id_racun = -1 AndAlso StrIDPopuniFilter.Length = 0 Then
                    dbKomanda.Parameters.AddWithValue("@DatumOd", DatumOd)
                    dbKomanda.Parameters.AddWithValue("@DatumDo", DatumDo)
                End If
                dbRead = dbKomanda.ExecuteReader(CommandBehavior.CloseConnection)
                Do While dbRead.Read = True
                    ' A full load always creates new rows because the table was cleared. The
                    ' refresh modes first look the ID up, so an existing row is edited between
                    ' BeginEdit and EndEdit instead of being duplicated.
                    If _id_racun = -1 AndAlso StrIDPopuniFilter.Length = 0 Then
                        Selektirana = Tablica.NewRow
                    Else
                        If m_Tablica.Select("ID = " & dbRead.Item(0).ToString).Length = 1 Then
                            PostojiRow = True
                            Selektirana = Tablica.Select("ID = " & dbRead.Item(0).ToString)(0)
                            Selektirana.BeginEdit()
                        Else
                            PostojiRow = False
                            Selektirana = Tablica.NewRow
                        End If
                    End If
                    ' Copies reader columns 0 to 10 into table columns 0 to 10 by position. Column
                    ' 1 is formatted as a document number, column 8 receives the raw Broj as
                    ' BrojInt, and column 10 receives FaktureID for the moment, until Prolazna
                    ' overwrites it further down.
                    Dim lIndex As Integer = 0
                    Do
                        If lIndex = 1 Then
                            ' Schemes 0 and 1 are fixed layouts and 2 is a custom template. Any
                            ' other value assigns nothing here, so Broj stays DBNull on new rows
                            ' and keeps its old text on refreshed ones.
                            Select Case bOpcijeTvrtka.NumeriranjeRacuna
                                Case 0
                                    ' "00#" pads to at least three digits. Number 7 becomes "007",
                                    ' followed by a slash and the four-digit year of column 2
                                    ' (Datum), while 1234 stays "1234".
                                    Selektirana.Item(lIndex) = Format(dbRead.Item(lIndex), "00#") & "/" & Format(dbRead.Item(lIndex + 1), "yyyy")
                                Case 1
                                    ' Year, hyphen, two-digit month, then the padded number:
                                    ' number 7 in March gives the year followed by "-03007".
                                    Selektirana.Item(lIndex) = Format(dbRead.Item(lIndex + 1), "yyyy") & "-" & Format(dbRead.Item(lIndex + 1), "MM") & Format(dbRead.Item(lIndex), "00#")
                                Case 2
                                    ' An empty custom template falls back to the scheme 0 layout.
                                    If bOpcijeTvrtka.NumeriranjeCustomString.Length > 0 Then
                                        Dim PrilagodjeniTekst As String = bOpcijeTvrtka.NumeriranjeCustomString
                                        ' Format passes these strings to DateTime.ToString. A
                                        ' single letter there would be a .NET standard format, so
                                        ' "%y", "%M" and "%d" mark it as a custom specifier that
                                        ' gives one part. The two- to four-letter forms are
                                        ' custom specifiers.
                                        PrilagodjeniTekst = PrilagodjeniTekst.Replace("<G>", Format(dbRead.Item("Datum"), "%y"))
                                        PrilagodjeniTekst = PrilagodjeniTekst.Replace("<GG>", Format(dbRead.Item("Datum"), "yy"))
                                        PrilagodjeniTekst = PrilagodjeniTekst.Replace("<GGG>", Format(dbRead.Item("Datum"), "yyy"))
                                        PrilagodjeniTekst = PrilagodjeniTekst.Replace("<GGGG>", Format(dbRead.Item("Datum"), "yyyy"))

                                        PrilagodjeniTekst = PrilagodjeniTekst.Replace("<M>", Format(dbRead.Item("Datum"), "%M"))
                                        PrilagodjeniTekst = PrilagodjeniTekst.Replace("<MM>", Format(dbRead.Item("Datum"), "MM"))
                                        PrilagodjeniTekst = PrilagodjeniTekst.Replace("<MMM>", Format(dbRead.Item("Datum"), "MMM"))
                                        PrilagodjeniTekst = PrilagodjeniTekst.Replace("<MMMM>", Format(dbRead.Item("Datum"), "MMMM"))

                                        PrilagodjeniTekst = PrilagodjeniTekst.Replace("<D>", Format(dbRead.Item("Datum"), "%d"))
                                        PrilagodjeniTekst = PrilagodjeniTekst.Replace("<DD>", Format(dbRead.Item("Datum"), "dd"))
                                        PrilagodjeniTekst = PrilagodjeniTekst.Replace("<DDD>", Format(dbRead.Item("Datum"), "ddd"))
                                        PrilagodjeniTekst = PrilagodjeniTekst.Replace("<DDDD>", Format(dbRead.Item("Datum"), "dddd"))

                                        ' "<B>" inserts the number without padding. Since each
                                        ' token includes its angle brackets, "<B>" never matches
                                        ' inside "<BB>", and the order of the replacements does
                                        ' not matter.
                                        PrilagodjeniTekst = PrilagodjeniTekst.Replace("<B>", dbRead.Item("Broj").ToString)


                                        ' Replaces padded number tokens. Pass i looks for "<" plus
                                        ' i+1 letters B plus ">" and pads the number to i+1
                                        ' digits: i = 1 turns "<BB>" into "07" for 7, and i = 2
                                        ' turns "<BBB>" into "007". The upper bound is the
                                        ' template length, so every token that fits inside the
                                        ' template is reached.
                                        For i As Integer = 1 To PrilagodjeniTekst.Length - 1
                                            Dim Tekst As String = "<"
                                            For j As Integer = 0 To i
                                                Tekst &= "B"
                                            Next
                                            Tekst &= ">"
                                            Dim Brojke As String = String.Empty
                                            For j As Integer = 0 To i - 1
                                                Brojke &= "0"
                                            Next
                                            Brojke &= "#"
                                            PrilagodjeniTekst = PrilagodjeniTekst.Replace(Tekst, Format(dbRead.Item("Broj"), Brojke))
                                        Next


                                        ' The advance invoice's own extra number is not selected
                                        ' by the query, so "<DODATNO>" is always removed from its
                                        ' number.
                                        PrilagodjeniTekst = PrilagodjeniTekst.Replace("<DODATNO>", String.Empty)

                                        Selektirana.Item(lIndex) = PrilagodjeniTekst

                                    Else
                                        Selektirana.Item(lIndex) = Format(dbRead.Item(lIndex), "00#") & "/" & Format(dbRead.Item(lIndex + 1), "yyyy")
                                    End If
                            End Select
                        Else
                            Selektirana.Item(lIndex) = dbRead.Item(lIndex)
                        End If
                        lIndex += 1
                    Loop Until lIndex = 11
                    ' When a regular invoice is linked to the offer, the document columns describe
                    ' it with Vrsta 0, and its number is formatted by the same scheme and prefixed
                    ' with "RN. ".
                    If dbRead.IsDBNull(dbRead.GetOrdinal("FaktureID")) = False Then
                        Selektirana.Item("IDDokument") = dbRead.Item(dbRead.GetOrdinal("FaktureID"))
                        Selektirana.Item("Vrsta") = 0
                        Selektirana.Item("DatumDokumenta") = dbRead.Item("FaktureDatum")
                        Select Case bOpcijeTvrtka.NumeriranjeRacuna
                            Case 0
                                Selektirana.Item("BrojDokumenta") = Format(dbRead.Item("FaktureBroj"), "00#") & "/" & Format(dbRead.Item("FaktureDatum"), "yyyy")
                            Case 1
                                Selektirana.Item("BrojDokumenta") = Format(dbRead.Item("FaktureDatum"), "yyyy") & "-" & Format(dbRead.Item("FaktureDatum"), "MM") & Format(dbRead.Item("FaktureBroj"), "00#")
                            Case 2
                                If bOpcijeTvrtka.NumeriranjeCustomString.Length > 0 Then
                                    Dim PrilagodjeniTekst As String = bOpcijeTvrtka.NumeriranjeCustomString
                                    PrilagodjeniTekst = PrilagodjeniTekst.Replace("<G>", Format(dbRead.Item("FaktureDatum"), "%y"))
                                    PrilagodjeniTekst = PrilagodjeniTekst.Replace("<GG>", Format(dbRead.Item("FaktureDatum"), "yy"))
                                    PrilagodjeniTekst = PrilagodjeniTekst.Replace("<GGG>", Format(dbRead.Item("FaktureDatum"), "yyy"))
                                    PrilagodjeniTekst = PrilagodjeniTekst.Replace("<GGGG>", Format(dbRead.Item("FaktureDatum"), "yyyy"))

                                    PrilagodjeniTekst = PrilagodjeniTekst.Replace("<M>", Format(dbRead.Item("FaktureDatum"), "%M"))
                                    PrilagodjeniTekst = PrilagodjeniTekst.Replace("<MM>", Format(dbRead.Item("FaktureDatum"), "MM"))
                                    PrilagodjeniTekst = PrilagodjeniTekst.Replace("<MMM>", Format(dbRead.Item("FaktureDatum"), "MMM"))
                                    PrilagodjeniTekst = PrilagodjeniTekst.Replace("<MMMM>", Format(dbRead.Item("FaktureDatum"), "MMMM"))

                                    PrilagodjeniTekst = PrilagodjeniTekst.Replace("<D>", Format(dbRead.Item("FaktureDatum"), "%d"))
                                    PrilagodjeniTekst = PrilagodjeniTekst.Replace("<DD>", Format(dbRead.Item("FaktureDatum"), "dd"))
                                    PrilagodjeniTekst = PrilagodjeniTekst.Replace("<DDD>", Format(dbRead.Item("FaktureDatum"), "ddd"))
                                    PrilagodjeniTekst = PrilagodjeniTekst.Replace("<DDDD>", Format(dbRead.Item("FaktureDatum"), "dddd"))

                                    PrilagodjeniTekst = PrilagodjeniTekst.Replace("<B>", dbRead.Item("FaktureBroj").ToString)

                                    For i As Integer = 1 To PrilagodjeniTekst.Length - 1
                                        Dim Tekst As String = "<"
                                        For j As Integer = 0 To i
                                            Tekst &= "B"
                                        Next
                                        Tekst &= ">"
                                        Dim Brojke As String = String.Empty
                                        For j As Integer = 0 To i - 1
                                            Brojke &= "0"
                                        Next
                                        Brojke &= "#"
                                        PrilagodjeniTekst = PrilagodjeniTekst.Replace(Tekst, Format(dbRead.Item("FaktureBroj"), Brojke))
                                    Next


                                    If IsDBNull("FaktureDodatno") = False Then
                                        PrilagodjeniTekst = PrilagodjeniTekst.Replace("<DODATNO>", dbRead.Item("FaktureDodatno").ToString)
                                    Else
                                        PrilagodjeniTekst = PrilagodjeniTekst.Replace("<DODATNO>", String.Empty)
                                    End If

                                    Selektirana.Item("BrojDokumenta") = PrilagodjeniTekst
                                Else
                                    Selektirana.Item("BrojDokumenta") = Format(dbRead.Item("FaktureBroj"), "00#") & "/" & Format(dbRead.Item("FaktureDatum"), "yyyy")
                                End If
                        End Select
                        ' The prefix is added after formatting, so it appears in every scheme,
                        ' including the fallback layout.
                        Selektirana.Item("BrojDokumenta") = "RN. " & Selektirana.Item("BrojDokumenta").ToString
                        Selektirana.Item("Vrsta") = 0
                    End If
                    ' This runs after the regular invoice block. When the offer also has a retail
                    ' invoice, it overwrites IDDokument, DatumDokumenta, BrojDokumenta and Vrsta
                    ' with the retail values and the "MAL.RN. " prefix.
                    If dbRead.IsDBNull(dbRead.GetOrdinal("FaktureMaloID")) = False Then
                        Selektirana.Item("IDDokument") = dbRead.Item(dbRead.GetOrdinal("FaktureMaloID"))
                        Selektirana.Item("Vrsta") = 1

                        Selektirana.Item("DatumDokumenta") = dbRead.Item("FaktureMaloDatum")
                        Select Case bOpcijeTvrtka.NumeriranjeRacuna
                            Case 0
                                Selektirana.Item("BrojDokumenta") = Format(dbRead.Item("FaktureMaloBroj"), "00#") & "/" & Format(dbRead.Item("FaktureMaloDatum"), "yyyy")
                            Case 1
                                Selektirana.Item("BrojDokumenta") = Format(dbRead.Item("FaktureMaloDatum"), "yyyy") & "-" & Format(dbRead.Item("FaktureMaloDatum"), "MM") & Format(dbRead.Item("FaktureMaloBroj"), "00#")
                            Case 2
                                If bOpcijeTvrtka.NumeriranjeCustomString.Length > 0 Then
                                    Dim PrilagodjeniTekst As String = bOpcijeTvrtka.NumeriranjeCustomString
                                    PrilagodjeniTekst = PrilagodjeniTekst.Replace("<G>", Format(dbRead.Item("FaktureMaloDatum"), "%y"))
                                    PrilagodjeniTekst = PrilagodjeniTekst.Replace("<GG>", Format(dbRead.Item("FaktureMaloDatum"), "yy"))
                                    PrilagodjeniTekst = PrilagodjeniTekst.Replace("<GGG>", Format(dbRead.Item("FaktureMaloDatum"), "yyy"))
                                    PrilagodjeniTekst = PrilagodjeniTekst.Replace("<GGGG>", Format(dbRead.Item("FaktureMaloDatum"), "yyyy"))

                                    PrilagodjeniTekst = PrilagodjeniTekst.Replace("<M>", Format(dbRead.Item("FaktureMaloDatum"), "%M"))
                                    PrilagodjeniTekst = PrilagodjeniTekst.Replace("<MM>", Format(dbRead.Item("FaktureMaloDatum"), "MM"))
                                    PrilagodjeniTekst = PrilagodjeniTekst.Replace("<MMM>", Format(dbRead.Item("FaktureMaloDatum"), "MMM"))
                                    PrilagodjeniTekst = PrilagodjeniTekst.Replace("<MMMM>", Format(dbRead.Item("FaktureMaloDatum"), "MMMM"))

                                    PrilagodjeniTekst = PrilagodjeniTekst.Replace("<D>", Format(dbRead.Item("FaktureMaloDatum"), "%d"))
                                    PrilagodjeniTekst = PrilagodjeniTekst.Replace("<DD>", Format(dbRead.Item("FaktureMaloDatum"), "dd"))
                                    PrilagodjeniTekst = PrilagodjeniTekst.Replace("<DDD>", Format(dbRead.Item("FaktureMaloDatum"), "ddd"))
                                    PrilagodjeniTekst = PrilagodjeniTekst.Replace("<DDDD>", Format(dbRead.Item("FaktureMaloDatum"), "dddd"))

                                    PrilagodjeniTekst = PrilagodjeniTekst.Replace("<B>", dbRead.Item("FaktureMaloBroj").ToString)


                                    For i As Integer = 1 To PrilagodjeniTekst.Length - 1
                                        Dim Tekst As String = "<"
                                        For j As Integer = 0 To i
                                            Tekst &= "B"
                                        Next
                                        Tekst &= ">"
                                        Dim Brojke As String = String.Empty
                                        For j As Integer = 0 To i - 1
                                            Brojke &= "0"
                                        Next
                                        Brojke &= "#"
                                        PrilagodjeniTekst = PrilagodjeniTekst.Replace(Tekst, Format(dbRead.Item("FaktureMaloBroj"), Brojke))
                                    Next


                                    If IsDBNull("FaktureMaloDodatno") = False Then
                                        PrilagodjeniTekst = PrilagodjeniTekst.Replace("<DODATNO>", dbRead.Item("FaktureMaloDodatno").ToString)
                                    Else
                                        PrilagodjeniTekst = PrilagodjeniTekst.Replace("<DODATNO>", String.Empty)
                                    End If

                                    Selektirana.Item("BrojDokumenta") = PrilagodjeniTekst

                                Else
                                    Selektirana.Item("BrojDokumenta") = Format(dbRead.Item("FaktureMaloBroj"), "00#") & "/" & Format(dbRead.Item("FaktureMaloDatum"), "yyyy")
                                End If
                        End Select
                        Selektirana.Item("BrojDokumenta") = "MAL.RN. " & Selektirana.Item("BrojDokumenta").ToString
                        Selektirana.Item("Vrsta") = 1

                    End If

                    ' The remaining columns are copied by name, so their position in the SELECT
                    ' list does not matter, unlike the first eleven.
                    Selektirana.Item("IDFiskal") = dbRead.Item("IDFiskal")
                    Selektirana.Item("JIR") = dbRead.Item("JIR")
                    Selektirana.Item("ImaPrivitke") = dbRead.Item("ImaPrivitke")
                    ' Overwrites the FaktureID that the positional loop put into this column with
                    ' the offer's real Prolazna value.
                    Selektirana.Item("Prolazna") = dbRead.Item("Prolazna")
                    Selektirana.Item("IDPonuda") = dbRead.Item("IDPonuda")
                    Selektirana.Item("DatumPonuda") = dbRead.Item("DatumPonuda")

                    Selektirana.Item("IDNacinPlacanja") = dbRead.Item("IDNacPlac")

                    Selektirana.Item("StornoREF") = dbRead.Item("StornoREF")
                    Selektirana.Item("MailCheck") = dbRead.Item("MailCheck")
                    ' ToString of DBNull gives an empty string, so a missing MailCheck date yields
                    ' 0 and any stored value yields 1.
                    If Selektirana.Item("MailCheck").ToString.Length = 0 Then
                        Selektirana.Item("MailCheckBOOL") = 0
                    Else
                        Selektirana.Item("MailCheckBOOL") = 1
                    End If
                    Selektirana.Item("ElectronicID") = dbRead.Item("ElectronicID")
                    Selektirana.Item("ERacunStatus") = dbRead.Item("ERacuniStatus")
                    Selektirana.Item("IDValute") = dbRead.Item("IDValuta")
                    Selektirana.Item("IspisJezik") = dbRead.Item("IspisJezik")
                    Selektirana.Item("IDOperater") = dbRead.Item("IDOperater")

                    ' The offer number is formatted by the same company-wide scheme as the invoice
                    ' numbers, using the offer's own number and date.
                    Select Case bOpcijeTvrtka.NumeriranjeRacuna
                        Case 0
                            Selektirana.Item("BrojPonuda") = Format(dbRead.Item("BrojPonuda"), "00#") & "/" & Format(dbRead.Item("DatumPonuda"), "yyyy")
                        Case 1
                            Selektirana.Item("BrojPonuda") = Format(dbRead.Item("DatumPonuda"), "yyyy") & "-" & Format(dbRead.Item("DatumPonuda"), "MM") & Format(dbRead.Item("BrojPonuda"), "00#")
                        Case 2
                            If bOpcijeTvrtka.NumeriranjeCustomString.Length > 0 Then
                                Dim PrilagodjeniTekst As String = bOpcijeTvrtka.NumeriranjeCustomString
                                PrilagodjeniTekst = PrilagodjeniTekst.Replace("<G>", Format(dbRead.Item("DatumPonuda"), "%y"))
                                PrilagodjeniTekst = PrilagodjeniTekst.Replace("<GG>", Format(dbRead.Item("DatumPonuda"), "yy"))
                                PrilagodjeniTekst = PrilagodjeniTekst.Replace("<GGG>", Format(dbRead.Item("DatumPonuda"), "yyy"))
                                PrilagodjeniTekst = PrilagodjeniTekst.Replace("<GGGG>", Format(dbRead.Item("DatumPonuda"), "yyyy"))

                                PrilagodjeniTekst = PrilagodjeniTekst.Replace("<M>", Format(dbRead.Item("DatumPonuda"), "%M"))
                                PrilagodjeniTekst = PrilagodjeniTekst.Replace("<MM>", Format(dbRead.Item("DatumPonuda"), "MM"))
                                PrilagodjeniTekst = PrilagodjeniTekst.Replace("<MMM>", Format(dbRead.Item("DatumPonuda"), "MMM"))
                                PrilagodjeniTekst = PrilagodjeniTekst.Replace("<MMMM>", Format(dbRead.Item("DatumPonuda"), "MMMM"))

                                PrilagodjeniTekst = PrilagodjeniTekst.Replace("<D>", Format(dbRead.Item("DatumPonuda"), "%d"))
                                PrilagodjeniTekst = PrilagodjeniTekst.Replace("<DD>", Format(dbRead.Item("DatumPonuda"), "dd"))
                                PrilagodjeniTekst = PrilagodjeniTekst.Replace("<DDD>", Format(dbRead.Item("DatumPonuda"), "ddd"))
                                PrilagodjeniTekst = PrilagodjeniTekst.Replace("<DDDD>", Format(dbRead.Item("DatumPonuda"), "dddd"))

                                PrilagodjeniTekst = PrilagodjeniTekst.Replace("<B>", dbRead.Item("BrojPonuda").ToString)

                                For i As Integer = 1 To PrilagodjeniTekst.Length - 1
                                    Dim Tekst As String = "<"
                                    For j As Integer = 0 To i
                                        Tekst &= "B"
                                    Next
                                    Tekst &= ">"
                                    Dim Brojke As String = String.Empty
                                    For j As Integer = 0 To i - 1
                                        Brojke &= "0"
                                    Next
                                    Brojke &= "#"
                                    PrilagodjeniTekst = PrilagodjeniTekst.Replace(Tekst, Format(dbRead.Item("BrojPonuda"), Brojke))
                                Next

                                If IsDBNull("FaktureMaloDodatno") = False Then
                                    PrilagodjeniTekst = PrilagodjeniTekst.Replace("<DODATNO>", dbRead.Item("DodatnoPonuda").ToString)
                                Else
                                    PrilagodjeniTekst = PrilagodjeniTekst.Replace("<DODATNO>", String.Empty)
                                End If

                                Selektirana.Item("BrojPonuda") = PrilagodjeniTekst
                            Else
                                Selektirana.Item("BrojPonuda") = Format(dbRead.Item("BrojPonuda"), "00#") & "/" & Format(dbRead.Item("DatumPonuda"), "yyyy")
                            End If
                    End Select

                    ' New rows are added to the table. Edited rows are closed with EndEdit, and
                    ' PostojiRow is reset so the next reader row starts clean.
                    If _id_racun = -1 AndAlso StrIDPopuniFilter.Length = 0 Then
                        m_Tablica.Rows.Add(Selektirana)
                    Else
                        If PostojiRow = True Then
                            Selektirana.EndEdit()
                            PostojiRow = False
                        Else
                            m_Tablica.Rows.Add(Selektirana)
                        End If
                    End If

                Loop
                dbRead.Close()
                dbRead = Nothing
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                ' Finally resets _Popunjavam and re-attaches the handler even after an error, so
                ' later edits update the statistics again.
                dbKonekcija.Close()
                _Popunjavam = False
                m_Tablica.EndLoadData()
                AddHandler Tablica.RowChanged, New DataRowChangeEventHandler(AddressOf Tabla_RowChanged)
            End Try
            ' One recalculation after the load reflects all rows at once. It runs after the
            ' handler is back and _Popunjavam is False.
            Tabla_RowChanged(Nothing, Nothing)
        End Using
        ' In the single-ID mode this is the refreshed or added row. After a full load it is simply
        ' the last row read.
        Popuni = Selektirana
    End Function
    ''' <summary>
    ''' Builds the in-memory filter from the visible date range, widened to whole days, plus the
    ''' optional partner and operator conditions. It stores the filter, recomputes the statistics
    ''' and returns the filter. It never queries the database.
    ''' </summary>
    Public Function FilterString() As String
        Dim DatumOd = New Date(m_DatumOd.Year, m_DatumOd.Month, m_DatumOd.Day, 0, 0, 0)
        Dim DatumDo = New Date(m_DatumDo.Year, m_DatumDo.Month, m_DatumDo.Day, 23, 59, 59)
        m_StringFilter = "Datum >= " & Vratidatum(DatumOd, False, True) & " AND Datum <= " & Vratidatum(DatumDo, True, True)
        If m_Partner > -1 Then
            m_StringFilter &= " AND Partner = " & m_Partner.ToString
        End If
        ' -1 turns the condition off. Other values, including the -4 that Popuni uses for rows
        ' stored with -1, are matched exactly.
        If _IDOperater > -1 Then
            m_StringFilter &= " AND IDOperater = " & _IDOperater.ToString
        End If
        Tabla_RowChanged(Nothing, New DataRowChangeEventArgs(Nothing, DataRowAction.Nothing))
        FilterString = m_StringFilter
    End Function
    ''' <summary>
    ''' Recomputes every statistic over the rows that match the active filter and have storno = 0,
    ''' so cancelled invoices never count. Nothing happens while a load is running or before the
    ''' table exists. For non-cancelled Sveukupno values 100 and 50 plus a cancelled 30, the results
    ''' are SUM 150, MAX 100, MIN 50 and AVG 75.
    ''' </summary>
    Private Sub Tabla_RowChanged(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        If Not m_Tablica Is Nothing AndAlso _Popunjavam = False Then
            Try
                ' Each figure has its own Try block, so one failure does not stop the others. When
                ' no row matches, Compute returns DBNull and CDec throws, so the figure becomes 0.
                ' Any other Compute error, such as a column the expression cannot resolve, also
                ' gives 0.
                IznosSUM = CDec(m_Tablica.Compute("SUM(Iznos)", "Iznos IS NOT NULL  AND " & m_StringFilter & " AND storno = 0"))
            Catch ex As Exception
                IznosSUM = 0
            End Try
            Try
                IznosMAX = CDec(m_Tablica.Compute("MAX(Iznos)", "Iznos IS NOT NULL  AND " & m_StringFilter & " AND storno = 0"))
            Catch ex As Exception
                IznosMAX = 0
            End Try
            Try
                IznosMIN = CDec(m_Tablica.Compute("MIN(Iznos)", "Iznos IS NOT NULL  AND " & m_StringFilter & " AND storno = 0"))
            Catch ex As Exception
                IznosMIN = 0
            End Try
            Try
                IznosAVG = CDec(m_Tablica.Compute("AVG(Iznos)", "Iznos IS NOT NULL  AND " & m_StringFilter & " AND storno = 0"))
            Catch ex As Exception
                IznosAVG = 0
            End Try

            Try
                RabatSUM = CDec(m_Tablica.Compute("SUM(Rabat)", "Rabat IS NOT NULL  AND " & m_StringFilter & " AND storno = 0"))
            Catch ex As Exception
                RabatSUM = 0
            End Try
            Try
                RabatMAX = CDec(m_Tablica.Compute("MAX(Rabat)", "Rabat IS NOT NULL  AND " & m_StringFilter & " AND storno = 0"))
            Catch ex As Exception
                RabatMAX = 0
            End Try
            Try
                RabatMIN = CDec(m_Tablica.Compute("MIN(Rabat)", "Rabat IS NOT NULL  AND " & m_StringFilter & " AND storno = 0"))
            Catch ex As Exception
                RabatMIN = 0
            End Try
            Try
                RabatAVG = CDec(m_Tablica.Compute("AVG(Rabat)", "Rabat IS NOT NULL  AND " & m_StringFilter & " AND storno = 0"))
            Catch ex As Exception
                RabatAVG = 0
            End Try

            Try
                UkupnoSUM = CDec(m_Tablica.Compute("SUM(Ukupno)", "Ukupno IS NOT NULL  AND " & m_StringFilter & " AND storno = 0"))
            Catch ex As Exception
                UkupnoSUM = 0
            End Try
            Try
                UkupnoMAX = CDec(m_Tablica.Compute("MAX(Ukupno)", "Ukupno IS NOT NULL  AND " & m_StringFilter & " AND storno = 0"))
            Catch ex As Exception
                UkupnoMAX = 0
            End Try
            Try
                UkupnoMIN = CDec(m_Tablica.Compute("MIN(Ukupno)", "Ukupno IS NOT NULL  AND " & m_StringFilter & " AND storno = 0"))
            Catch ex As Exception
                UkupnoMIN = 0
            End Try
            Try
                UkupnoAVG = CDec(m_Tablica.Compute("AVG(Ukupno)", "Ukupno IS NOT NULL  AND " & m_StringFilter & " AND storno = 0"))
            Catch ex As Exception
                UkupnoAVG = 0
            End Try

            Try
                PorezSUM = CDec(m_Tablica.Compute("SUM(Porez)", "Porez IS NOT NULL  AND " & m_StringFilter & " AND storno = 0"))
            Catch ex As Exception
                PorezSUM = 0
            End Try
            Try
                PorezMAX = CDec(m_Tablica.Compute("MAX(Porez)", "Porez IS NOT NULL  AND " & m_StringFilter & " AND storno = 0"))
            Catch ex As Exception
                PorezMAX = 0
            End Try
            Try
                PorezMIN = CDec(m_Tablica.Compute("MIN(Porez)", "Porez IS NOT NULL  AND " & m_StringFilter & " AND storno = 0"))
            Catch ex As Exception
                PorezMIN = 0
            End Try
            Try
                PorezAVG = CDec(m_Tablica.Compute("AVG(Porez)", "Porez IS NOT NULL  AND " & m_StringFilter & " AND storno = 0"))
            Catch ex As Exception
                PorezAVG = 0
            End Try

            Try
                SveUkupnoSUM = CDec(m_Tablica.Compute("SUM(Sveukupno)", "Sveukupno IS NOT NULL  AND " & m_StringFilter & " AND storno = 0"))
            Catch ex As Exception
                SveUkupnoSUM = 0
            End Try
            Try
                SveUkupnoMAX = CDec(m_Tablica.Compute("MAX(Sveukupno)", "Sveukupno IS NOT NULL  AND " & m_StringFilter & " AND storno = 0"))
            Catch ex As Exception
                SveUkupnoMAX = 0
            End Try
            Try
                SveUkupnoMIN = CDec(m_Tablica.Compute("MIN(Sveukupno)", "Sveukupno IS NOT NULL  AND " & m_StringFilter & " AND storno = 0"))
            Catch ex As Exception
                SveUkupnoMIN = 0
            End Try
            Try
                SveUkupnoAVG = CDec(m_Tablica.Compute("AVG(Sveukupno)", "Sveukupno IS NOT NULL  AND " & m_StringFilter & " AND storno = 0"))
            Catch ex As Exception
                SveUkupnoAVG = 0
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Set after the first Dispose call so that later calls do nothing.
    ''' </summary>
    Private disposedValue As Boolean = False        ' To detect redundant calls
    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Disposes the loaded table and clears the shared kAvansRacun reference that the
        ' constructor set, so the instance is no longer reachable through it.
        If Not Me.disposedValue Then
            m_Tablica.Dispose()
            kAvansRacun = Nothing
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean).
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Runs the cleanup and tells the garbage collector that no finalizer needs to run for this
        ' object.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region


    ''' <summary>
    ''' Returns the next advance invoice number for the given date. A fiscalization component with a
    ''' configured business unit supplies it; otherwise it is read from the table. It runs on the
    ''' caller's command and changes its CommandText, so it runs inside the caller's transaction and
    ''' the caller must set its own SQL text afterward. Returns -1 when the lookup fails.
    ''' </summary>
    Private Function DajBrojRacuna(ByVal datumRacun As Date, ByVal dbKomanda As SQLiteCommand) As Integer
        Dim BrojRacuna As Integer = -1

        ' With fiscalization configured, numbering comes from kFiskalizacija.DajBrojRacuna with
        ' code 2 and the date, and the local table is not queried.
        If Not kFiskalizacija Is Nothing AndAlso kFiskalizacija.JePoslovnaJedinicaPostavljena Then
            BrojRacuna = kFiskalizacija.DajBrojRacuna(2, datumRacun)
            DajBrojRacuna = BrojRacuna
        Else
            Try


                Dim Sql As String = String.Empty
                ' Numbering restarts every calendar year. If the highest Broj in the date's year
                ' is 41 the result is 42, and a year with no rows gives 1 through IFNULL.
                Sql = "SELECT IFNULL(MAX(Broj),0) +1 FROM AvansRacun WHERE strftime('%Y',Datum) = '" & datumRacun.Year.ToString & "'"

                dbKomanda.CommandText = Sql
                Dim o As Object = dbKomanda.ExecuteScalar
                If Not o Is Nothing AndAlso o.Equals(DBNull.Value) = False Then
                    BrojRacuna = CInt(o)
                End If
            Catch ex As Exception

            End Try
            DajBrojRacuna = BrojRacuna
        End If
    End Function
    ''' <summary>
    ''' Writes the IDOperater of each row of dt back to AvansRacun, matched by ID. There is no
    ''' transaction: it returns True only when every update ran, and errors are swallowed without a
    ''' message.
    ''' </summary>
    Public Function UpdateFaktureBezOperatera(ByVal dt As DataTable) As Boolean
        UpdateFaktureBezOperatera = False
        Using dbKonekcija As SQLiteConnection = New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                dbKonekcija.Open()
                Dim dbKomanda As SQLiteCommand
                For Each row As DataRow In dt.Rows
                    ' Both values are placed in the SQL text by ToString, so the rows need
                    ' non-empty numeric ID and IDOperater values.
                    dbKomanda = New SQLiteCommand("UPDATE AvansRacun SET IDOperater = " & row.Item("IDOperater").ToString & " WHERE ID = " & row.Item("ID").ToString, dbKonekcija)
                    dbKomanda.ExecuteNonQuery()
                Next
                UpdateFaktureBezOperatera = True
            Catch ex As Exception

            Finally
                dbKonekcija.Close()
            End Try
        End Using

    End Function
    ''' <summary>
    ''' Returns a table with ID, display number and date for the requested invoice IDs. IDOperater
    ''' is left empty for the caller to fill before it is passed to UpdateFaktureBezOperatera.
    ''' Errors are swallowed, and the rows read before the failure are returned.
    ''' </summary>
    Public Function PopuniFaktureBezOperatera(ByVal FaktureID() As Integer) As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("ID", GetType(Integer))
        dt.Columns.Add("Broj", GetType(String))
        dt.Columns.Add("Datum", GetType(DateTime))
        dt.Columns.Add("IDOperater", GetType(Integer))
        Using dbKonekcija As SQLiteConnection = New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                dbKonekcija.Open()

                ' In SQLite, concatenating NULL with || gives NULL. An invoice without a fiscal
                ' record therefore gets an empty FiskalniBroj, which sends it to the fallback
                ' branches below.
                Dim dbKomanda As SQLiteCommand = New SQLiteCommand("SELECT ID,Broj, Datum, Broj || (SELECT '/' || PoslovnaJedinica || '/' || NaplatniUredjaj FROM FiskalizacijaRacuni WHERE VrstaRacun = 2 AND IDRacun= AvansRacun.ID) AS FiskalniBroj FROM AvansRacun WHERE ID IN " & DajIndexiSqlIn(FaktureID), dbKonekcija)
                Dim dbRead As SQLiteDataReader = dbKomanda.ExecuteReader(CommandBehavior.CloseConnection)

                Dim dbRow As DataRow = Nothing
                Do While dbRead.Read = True
                    dbRow = dt.NewRow
                    dbRow.Item("ID") = dbRead.GetInt32(0)
                    dbRow.Item("Datum") = dbRead.GetDateTime(2)
                    Dim FiskaniBroj As String = String.Empty
                    ' The fiscal number is used only when fiscalization is on in kGlavna and the
                    ' invoice actually has a fiscal record.
                    If kGlavna.Fiskalizacija = True AndAlso dbRead.Item("FiskalniBroj").ToString.Length > 0 Then
                        FiskaniBroj = dbRead.Item("FiskalniBroj").ToString
                    Else
                        ' Otherwise the number is built from Broj and the configured business unit
                        ' and device values for advances, or, when that option is off, from Broj
                        ' and the year, so 12 becomes "12/" followed by the four-digit year.
                        If bOpcijeTvrtka.FakturaIspisFiskal = True Then
                            FiskaniBroj = dbRead.Item("Broj").ToString & "/" & bOpcijeTvrtka.FakturaNazivPoslovnePredujmovi & "/" & bOpcijeTvrtka.FakturaBrojUredjajaPredujmovi
                        Else
                            FiskaniBroj = dbRead.Item("Broj").ToString & "/" & Format(dbRead.GetDateTime(2), "yyyy")
                        End If
                    End If
                    dbRow.Item("Broj") = FiskaniBroj
                    dt.Rows.Add(dbRow)
                Loop
                dbRead.Close()
                dbRead = Nothing
            Catch ex As Exception

            Finally
                dbKonekcija.Close()
            End Try
        End Using

        Return dt
    End Function
    ''' <summary>
    ''' Resets only the storno flag of one invoice. It returns True when exactly one row changed,
    ''' and otherwise shows a message and returns False. A negative copy created earlier by
    ''' StornoAvansRacun is not removed.
    ''' </summary>
    Public Function PonistiStornoAvansRacun(ByVal m_IDFakture As Integer) As Boolean
        Using DBKonekcija As SQLiteConnection = New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                DBKonekcija.Open()
                Dim DbKomanda As SQLiteCommand = New SQLiteCommand(String.Empty, DBKonekcija)
                DbKomanda.CommandText = "UPDATE AvansRacun Set storno = 0 WHERE ID = " & m_IDFakture.ToString
                If DbKomanda.ExecuteNonQuery = 1 Then
                    Return True
                Else
                    Throw New Exception("Storniranje računa nije uspijelo !!!")
                End If

            Catch ex As Exception
                PonistiStornoAvansRacun = False
                MsgBox(ex.Message)
            Finally
                DBKonekcija.Close()
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Marks an invoice as cancelled and, when KopijaUMinus is set, inserts a negative copy dated
    ''' DatumStorno with a new number. The copy references the original through StornoREF, and the
    ''' original's tax lines and e-invoice extra data are copied as well. All writes share one
    ''' transaction. IDFiskalizacija receives the ID of the inserted copy and is left unchanged when
    ''' no copy is made.
    ''' </summary>
    Public Function StornoAvansRacun(ByVal m_IDFakture As Integer, ByVal KopijaUMinus As Boolean, ByVal DatumStorno As Date, ByRef IDFiskalizacija As Integer) As Boolean
        Dim StrSql As String = String.Empty
        Using DBKonekcija As SQLiteConnection = New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Dim DBtrans As SQLiteTransaction = Nothing
            Try
                DBKonekcija.Open()
                DBtrans = DBKonekcija.BeginTransaction

                ' The original amounts are read first, divided by kGlavna.PretvaracValuta. Those
                ' divided values are used only when the conversion condition below holds.
                Dim dbKomanda As SQLiteCommand = New SQLiteCommand("Select storno, Datum, Ukupno, Porez, Sveukupno FROM AvansRacun WHERE ID = " & m_IDFakture.ToString, DBKonekcija)
                Dim dbRed As SQLiteDataReader = dbKomanda.ExecuteReader(CommandBehavior.SingleRow)
                Dim Ukupno As Decimal
                Dim Porez As Decimal
                Dim Sveukupno As Decimal
                Dim KonvertiranoIzKuneUEUR As Boolean = False
                If dbRed.Read = True Then
                    Ukupno = CDec(dbRed.Item("Ukupno")) / kGlavna.PretvaracValuta
                    Porez = CDec(dbRed.Item("Porez")) / kGlavna.PretvaracValuta
                    Sveukupno = CDec(dbRed.Item("Sveukupno")) / kGlavna.PretvaracValuta
                    ' Conversion applies only when the original is dated before 2023, the
                    ' cancellation date is in 2023 or later, and kGlavna.UcitajEuroIzKune is set.
                    KonvertiranoIzKuneUEUR = CDate(dbRed.Item("Datum")).Year < 2023 AndAlso DatumStorno.Year > 2022 AndAlso kGlavna.UcitajEuroIzKune
                End If
                dbRed.Close()

                ' The same command now joins the transaction. Every write after this point can
                ' roll back together.
                dbKomanda.Transaction = DBtrans
                dbKomanda.CommandText = "UPDATE AvansRacun Set storno = 1 WHERE ID = " & m_IDFakture.ToString
                ' Exactly one updated row is required. Zero rows, for example an unknown ID,
                ' throws, and the Catch block rolls back.
                If dbKomanda.ExecuteNonQuery = 1 Then
                    StornoAvansRacun = True
                    If KopijaUMinus = True Then
                        dbKomanda.Parameters.AddWithValue("@Datum", DatumStorno)
                        ' DajBrojRacuna changes CommandText, which is why the INSERT text is
                        ' assigned after this call. The @Datum parameter stays attached for the
                        ' INSERT.
                        Dim BrojRacuna As Integer = DajBrojRacuna(dbKomanda.Parameters("@Datum").Value, dbKomanda)
                        StrSql = "INSERT INTO AvansRacun (IDPonuda, Datum, Broj,  Ukupno, Porez, Sveukupno, IDNacPlac, Izradio, Komentar, Storno, IDOperater, StornoREF)  "
                        If KonvertiranoIzKuneUEUR = True Then
                            dbKomanda.Parameters.AddWithValue("@Ukupno", Ukupno)
                            dbKomanda.Parameters.AddWithValue("@Porez", Porez)
                            dbKomanda.Parameters.AddWithValue("@Sveukupno", Sveukupno)
                            ' In the conversion case, the negated amounts come from the divided
                            ' parameters instead of the stored columns. In both cases Komentar is
                            ' NULL, Storno is 1 and StornoREF points back to the original ID.
                            StrSql &= vbNewLine & "Select IDPonuda, @Datum, " & BrojRacuna.ToString & ", -1* @Ukupno,-1 * @Porez, -1 * @Sveukupno, IDNacPlac, Izradio, NULL, 1, IDOperater, ID FROM AvansRacun where ID = " & m_IDFakture.ToString & vbNewLine & ";Select last_insert_rowid()"
                        Else
                            ' In the normal case the stored Ukupno, Porez and Sveukupno are
                            ' negated inside the same INSERT ... SELECT, so they match the
                            ' original exactly.
                            StrSql &= vbNewLine & "Select IDPonuda, @Datum, " & BrojRacuna.ToString & ", -1* Ukupno,-1 * Porez, -1 *Sveukupno, IDNacPlac, Izradio, NULL, 1, IDOperater, ID FROM AvansRacun where ID = " & m_IDFakture.ToString & ";Select last_insert_rowid()"
                        End If

                        dbKomanda.CommandText = StrSql
                        ' The trailing "Select last_insert_rowid()" makes ExecuteScalar return the
                        ' ID of the copy just inserted. The tax and e-invoice copies use that ID.
                        Dim o As Object = dbKomanda.ExecuteScalar
                        If Not o Is Nothing AndAlso o.Equals(DBNull.Value) = False Then
                            IDFiskalizacija = CInt(o)

                            StrSql = "insert into AvansRacunPorezi (IDAvans, IDPorez, Stopa, Osnovica, Iznos)"
                            If KonvertiranoIzKuneUEUR = True Then
                                ' Converted tax lines are divided and rounded to two decimals
                                ' before they are negated. A base of 100.005 with a divisor of 2
                                ' gives 50.0025, which rounds to 50.00 and is stored as -50.00.
                                StrSql &= vbNewLine & " Select " & IDFiskalizacija.ToString & ", IDPorez, Stopa, -1* round((Osnovica/" & kGlavna.PretvaracValuta & "),2), -1* round((Iznos/" & kGlavna.PretvaracValuta & "),2) FROM AvansRacunPorezi WHERE IDAvans = " & m_IDFakture.ToString
                            Else
                                StrSql &= vbNewLine & " Select " & IDFiskalizacija.ToString & ", IDPorez, Stopa, -1*Osnovica, -1*Iznos FROM AvansRacunPorezi WHERE IDAvans = " & m_IDFakture.ToString
                            End If
                            dbKomanda.CommandText = StrSql
                            dbKomanda.ExecuteNonQuery()

                            ' The e-invoice extra data of the original (VrstaDokument 3) is copied
                            ' unchanged except for IDDokument, which now points at the negative
                            ' copy.
                            dbKomanda.CommandText = "INSERT INTO ERacuniDodatno (RefNarudzbenica, RefOtpremnica, RefPonuda, RefUgovor, RefPrimka, RefProjekt, RefKupac, RefDatum, SifraFina, IDDokument, VrstaDokument, DeliveryID, DeliveryCity, DeliveryAdress, ProfileID, InvoiceTypeCode, HRObracunPDVPoNaplati)
                              SELECT RefNarudzbenica, RefOtpremnica, RefPonuda, RefUgovor, RefPrimka, RefProjekt, RefKupac, RefDatum, SifraFina, " & IDFiskalizacija.ToString & ", VrstaDokument, DeliveryID, DeliveryCity, DeliveryAdress, ProfileID, InvoiceTypeCode, HRObracunPDVPoNaplati
                              FROM ERacuniDodatno WHERE VrstaDokument = 3 AND IDDokument = " & m_IDFakture.ToString
                            dbKomanda.ExecuteNonQuery()
                        End If
                    End If
                    ' The commit happens only after the optional copy, so a failure while copying
                    ' also undoes the storno flag.
                    DBtrans.Commit()
                Else
                    Throw New Exception("Storniranje računa nije uspijelo !!!")
                End If

            Catch ex As Exception
                StornoAvansRacun = False
                If Not DBtrans Is Nothing Then DBtrans.Rollback()
                MsgBox(ex.Message)
            Finally
                DBKonekcija.Close()
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Deletes an invoice and its dependent rows in one transaction. Attachments, tax lines and
    ''' fiscal records with VrstaRacun 2 go first, then the invoice. After a successful delete, a
    ''' log entry with the serialized cached row is written when a logger exists. The cached row
    ''' itself stays in m_Tablica.
    ''' </summary>
    Public Function BrisiAvansRacun(ByVal m_IDFakture As Integer) As Boolean

        Dim DBtrans As SQLiteTransaction = Nothing
        Using DBKonekcija As SQLiteConnection = New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                DBKonekcija.Open()
                DBtrans = DBKonekcija.BeginTransaction
                Dim DbKomanda As SQLiteCommand = New SQLiteCommand(String.Empty, DBKonekcija)
                DbKomanda.Transaction = DBtrans
                ' Dependent rows are deleted before the invoice. If the final delete finds no
                ' invoice, the exception rolls all of these deletes back as well.
                DbKomanda.CommandText = "DELETE FROM AvansRacunPrivitci WHERE IDAvansRacun = " & m_IDFakture.ToString
                DbKomanda.ExecuteNonQuery()

                DbKomanda.CommandText = "DELETE FROM AvansRacunPorezi WHERE IDAvans = " & m_IDFakture.ToString
                DbKomanda.ExecuteNonQuery()

                DbKomanda.CommandText = "DELETE FROM FiskalizacijaRacuni WHERE IDRacun = " & m_IDFakture.ToString & " And VrstaRacun = 2"
                DbKomanda.ExecuteNonQuery()

                DbKomanda.CommandText = "DELETE FROM AvansRacun WHERE ID = " & m_IDFakture.ToString
                ' Commit only when exactly one invoice row was removed.
                If DbKomanda.ExecuteNonQuery = 1 Then
                    BrisiAvansRacun = True
                    DBtrans.Commit()
                Else
                    Throw New Exception("Brisanje računa nije uspijelo !!!")
                End If

            Catch ex As Exception
                BrisiAvansRacun = False
                If Not DBtrans Is Nothing Then DBtrans.Rollback()
                MsgBox(ex.Message)
            Finally
                DBKonekcija.Close()
            End Try
        End Using
        ' Logging runs after the connection is closed, and any failure is swallowed, so a missing
        ' cached row or a logging error never changes the returned result.
        If BrisiAvansRacun = True AndAlso Not bLog Is Nothing Then
            Try
                ' The cached row is read to serialize it and to build the "Broj - partner name"
                ' text passed to bLog.Upis with code 62 and the invoice ID.
                Dim RowStorno As DataRow = Me.Tablica.Select("ID = " & m_IDFakture.ToString)(0)
                Dim SerData As String = bLog.SerijalizirajXML(RowStorno)
                bLog.Upis(62, RowStorno.Item("Broj").ToString & " - " & kGlavna.DajPartnerNaziv(CInt(RowStorno.Item("Partner"))), SerData, CInt(RowStorno.Item("ID")), -1)
            Catch ex As Exception

            End Try
        End If
    End Function
    ''' <summary>
    ''' Renumbers every advance invoice in the calendar year of DatumOd as 1, 2, 3 in Datum order,
    ''' inside one transaction. It then updates BrojInt and the formatted Broj of the loaded rows.
    ''' _Popunjavam is raised throughout so that the row edits do not trigger recalculations.
    ''' </summary>
    Public Function Renumeriraj() As Boolean
        Dim StrSql As String = String.Empty
        Dim dbTrans As SQLiteTransaction = Nothing

        Using dbKonekcija As SQLiteConnection = New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                _Popunjavam = True
                Dim HashTable As New Hashtable

                dbKonekcija.Open()
                dbTrans = dbKonekcija.BeginTransaction
                ' Only the year of DatumOd is used. Rows with equal Datum come back in whatever
                ' order SQLite returns them, which decides their relative numbers.
                Dim dbKomanda As New SQLiteCommand("Select ID FROM AvansRacun WHERE strftime('%Y',datum) = '" & m_DatumOd.Year.ToString & "' ORDER BY Datum", dbKonekcija)
                dbKomanda.Transaction = dbTrans
                Dim dbRead As SQLiteDataReader = dbKomanda.ExecuteReader
                Dim iAvansRacun As Integer = 1
                With dbRead
                    Do While .Read
                        ' Maps each ID to its new number. The first invoice of the year gets 1,
                        ' the next gets 2, and so on.
                        HashTable.Add(.Item(0), iAvansRacun)
                        iAvansRacun += 1
                    Loop
                    .Close()
                End With

                ' A Hashtable enumerates in no fixed order. Each ID still gets the number it was
                ' mapped to, so the order of the UPDATEs does not change the result.
                Dim Enume As IDictionaryEnumerator = HashTable.GetEnumerator
                Dim RowAvansRacun() As DataRow
                Do While Enume.MoveNext = True
                    Dim Novi_Broj As DictionaryEntry = CType(Enume.Current, DictionaryEntry)
                    dbKomanda.CommandText = "UPDATE AvansRacun SET Broj = " & Novi_Broj.Value.ToString & " WHERE ID = " & Novi_Broj.Key.ToString
                    If dbKomanda.ExecuteNonQuery > 0 Then
                        ' Only rows already loaded in m_Tablica are updated in memory. Renumbered
                        ' rows outside the loaded range change only in the database.
                        RowAvansRacun = m_Tablica.Select("ID=" & Novi_Broj.Key.ToString)
                        If RowAvansRacun.Length = 1 Then
                            RowAvansRacun(0).Item("BrojInt") = Novi_Broj.Value
                            Select Case bOpcijeTvrtka.NumeriranjeRacuna
                                Case 0
                                    RowAvansRacun(0).Item("Broj") = Format(RowAvansRacun(0).Item("BrojInt"), "00#") & "/" & Format(RowAvansRacun(0).Item("Datum"), "yyyy")
                                Case 1
                                    RowAvansRacun(0).Item("Broj") = Format(RowAvansRacun(0).Item("Datum"), "yyyy") & "-" & Format(RowAvansRacun(0).Item("Datum"), "MM") & Format(RowAvansRacun(0).Item("BrojInt"), "00#")
                                Case 2
                                    If bOpcijeTvrtka.NumeriranjeCustomString.Length > 0 Then
                                        Dim PrilagodjeniTekst As String = bOpcijeTvrtka.NumeriranjeCustomString
                                        PrilagodjeniTekst = PrilagodjeniTekst.Replace("<G>", Format(RowAvansRacun(0).Item("Datum"), "%y"))
                                        PrilagodjeniTekst = PrilagodjeniTekst.Replace("<GG>", Format(RowAvansRacun(0).Item("Datum"), "yy"))
                                        PrilagodjeniTekst = PrilagodjeniTekst.Replace("<GGG>", Format(RowAvansRacun(0).Item("Datum"), "yyy"))
                                        PrilagodjeniTekst = PrilagodjeniTekst.Replace("<GGGG>", Format(RowAvansRacun(0).Item("Datum"), "yyyy"))

                                        PrilagodjeniTekst = PrilagodjeniTekst.Replace("<M>", Format(RowAvansRacun(0).Item("Datum"), "%M"))
                                        PrilagodjeniTekst = PrilagodjeniTekst.Replace("<MM>", Format(RowAvansRacun(0).Item("Datum"), "MM"))
                                        PrilagodjeniTekst = PrilagodjeniTekst.Replace("<MMM>", Format(RowAvansRacun(0).Item("Datum"), "MMM"))
                                        PrilagodjeniTekst = PrilagodjeniTekst.Replace("<MMMM>", Format(RowAvansRacun(0).Item("Datum"), "MMMM"))

                                        PrilagodjeniTekst = PrilagodjeniTekst.Replace("<D>", Format(RowAvansRacun(0).Item("Datum"), "%d"))
                                        PrilagodjeniTekst = PrilagodjeniTekst.Replace("<DD>", Format(RowAvansRacun(0).Item("Datum"), "dd"))
                                        PrilagodjeniTekst = PrilagodjeniTekst.Replace("<DDD>", Format(RowAvansRacun(0).Item("Datum"), "ddd"))
                                        PrilagodjeniTekst = PrilagodjeniTekst.Replace("<DDDD>", Format(RowAvansRacun(0).Item("Datum"), "dddd"))

                                        PrilagodjeniTekst = PrilagodjeniTekst.Replace("<B>", RowAvansRacun(0).Item("BrojInt").ToString)


                                        For i As Integer = 1 To PrilagodjeniTekst.Length - 1
                                            Dim Tekst As String = "<"
                                            For j As Integer = 0 To i
                                                Tekst &= "B"
                                            Next
                                            Tekst &= ">"
                                            Dim Brojke As String = String.Empty
                                            For j As Integer = 0 To i - 1
                                                Brojke &= "0"
                                            Next
                                            Brojke &= "#"
                                            PrilagodjeniTekst = PrilagodjeniTekst.Replace(Tekst, Format(RowAvansRacun(0).Item("BrojInt"), Brojke))
                                        Next
                                        ' The table built in InicijalizirajTablice has no
                                        ' BrojDodatno column, so for it "<DODATNO>" is replaced
                                        ' with an empty string.
                                        If m_Tablica.Columns.Contains("BrojDodatno") AndAlso IsDBNull(RowAvansRacun(0).Item("BrojDodatno")) = False Then
                                            PrilagodjeniTekst = PrilagodjeniTekst.Replace("<DODATNO>", RowAvansRacun(0).Item("BrojDodatno").ToString)
                                        Else
                                            PrilagodjeniTekst = PrilagodjeniTekst.Replace("<DODATNO>", String.Empty)
                                        End If


                                        RowAvansRacun(0).Item("Broj") = PrilagodjeniTekst

                                    Else
                                        RowAvansRacun(0).Item("Broj") = Format(RowAvansRacun(0).Item("BrojInt"), "00#") & "/" & Format(RowAvansRacun(0).Item("Datum"), "yyyy")
                                    End If
                            End Select
                        End If

                    End If
                Loop
                ' All UPDATEs are committed together. Any exception rolls them back, while the
                ' cached rows changed before the failure keep their new values.
                dbTrans.Commit()
                Renumeriraj = True
            Catch ex As Exception
                Renumeriraj = False
                If Not dbTrans Is Nothing Then dbTrans.Rollback()
                MsgBox(ex.Message)
            Finally
                dbKonekcija.Close()
                _Popunjavam = False
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Stores the numbering scheme in bOpcijeTvrtka and reformats every loaded Broj at once. The
    ''' value is kept in the shared company options, not in this class.
    ''' </summary>
    Public WriteOnly Property Numeriranje() As Byte

        Set(ByVal Value As Byte)
            bOpcijeTvrtka.NumeriranjeRacuna = Value
            PromijeniNumeriranje()
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds Broj for every loaded row from BrojInt and Datum, using the current scheme and the
    ''' same token rules as Popuni. Errors are swallowed, and the rows reformatted before the
    ''' failure keep their new text.
    ''' </summary>
    Private Function PromijeniNumeriranje() As Byte
        Try
            _Popunjavam = True
            Tablica.BeginLoadData()
            ' BeginLoadData and the raised _Popunjavam keep each cell write from causing a
            ' recalculation. Finally restores both.
            If Tablica.Rows.Count > 0 Then
                For i = 0 To Tablica.Rows.Count - 1
                    Select Case bOpcijeTvrtka.NumeriranjeRacuna
                        Case 0
                            Tablica.Rows(i).Item("Broj") = Format(Tablica.Rows(i).Item("BrojInt"), "00#") & "/" & Format(Tablica.Rows(i).Item("Datum"), "yyyy")
                        Case 1
                            Tablica.Rows(i).Item("Broj") = Format(Tablica.Rows(i).Item("Datum"), "yyyy") & "-" & Format(Tablica.Rows(i).Item("Datum"), "MM") & Format(Tablica.Rows(i).Item("BrojInt"), "00#")
                        Case 2
                            If bOpcijeTvrtka.NumeriranjeCustomString.Length > 0 Then
                                Dim PrilagodjeniTekst As String = bOpcijeTvrtka.NumeriranjeCustomString
                                PrilagodjeniTekst = PrilagodjeniTekst.Replace("<G>", Format(Tablica.Rows(i).Item("Datum"), "%y"))
                                PrilagodjeniTekst = PrilagodjeniTekst.Replace("<GG>", Format(Tablica.Rows(i).Item("Datum"), "yy"))
                                PrilagodjeniTekst = PrilagodjeniTekst.Replace("<GGG>", Format(Tablica.Rows(i).Item("Datum"), "yyy"))
                                PrilagodjeniTekst = PrilagodjeniTekst.Replace("<GGGG>", Format(Tablica.Rows(i).Item("Datum"), "yyyy"))

                                PrilagodjeniTekst = PrilagodjeniTekst.Replace("<M>", Format(Tablica.Rows(i).Item("Datum"), "%M"))
                                PrilagodjeniTekst = PrilagodjeniTekst.Replace("<MM>", Format(Tablica.Rows(i).Item("Datum"), "MM"))
                                PrilagodjeniTekst = PrilagodjeniTekst.Replace("<MMM>", Format(Tablica.Rows(i).Item("Datum"), "MMM"))
                                PrilagodjeniTekst = PrilagodjeniTekst.Replace("<MMMM>", Format(Tablica.Rows(i).Item("Datum"), "MMMM"))

                                PrilagodjeniTekst = PrilagodjeniTekst.Replace("<D>", Format(Tablica.Rows(i).Item("Datum"), "%d"))
                                PrilagodjeniTekst = PrilagodjeniTekst.Replace("<DD>", Format(Tablica.Rows(i).Item("Datum"), "dd"))
                                PrilagodjeniTekst = PrilagodjeniTekst.Replace("<DDD>", Format(Tablica.Rows(i).Item("Datum"), "ddd"))
                                PrilagodjeniTekst = PrilagodjeniTekst.Replace("<DDDD>", Format(Tablica.Rows(i).Item("Datum"), "dddd"))

                                PrilagodjeniTekst = PrilagodjeniTekst.Replace("<B>", Tablica.Rows(i).Item("BrojInt").ToString)


                                For j As Integer = 1 To PrilagodjeniTekst.Length - 1
                                    Dim Tekst As String = "<"
                                    For k As Integer = 0 To j
                                        Tekst &= "B"
                                    Next
                                    Tekst &= ">"
                                    Dim Brojke As String = String.Empty
                                    For k As Integer = 0 To j - 1
                                        Brojke &= "0"
                                    Next
                                    Brojke &= "#"
                                    PrilagodjeniTekst = PrilagodjeniTekst.Replace(Tekst, Format(Tablica.Rows(i).Item("BrojInt"), Brojke))
                                Next
                                If Tablica.Columns.Contains("BrojDodatno") AndAlso IsDBNull(Tablica.Rows(i).Item("BrojDodatno")) = False Then
                                    PrilagodjeniTekst = PrilagodjeniTekst.Replace("<DODATNO>", Tablica.Rows(i).Item("BrojDodatno").ToString)
                                Else
                                    PrilagodjeniTekst = PrilagodjeniTekst.Replace("<DODATNO>", String.Empty)
                                End If

                                Tablica.Rows(i).Item("Broj") = PrilagodjeniTekst
                            Else
                                ' A custom scheme with an empty template falls back to the scheme
                                ' 0 layout, as in Popuni.
                                Tablica.Rows(i).Item("Broj") = Format(Tablica.Rows(i).Item("BrojInt"), "00#") & "/" & Format(Tablica.Rows(i).Item("Datum"), "yyyy")
                            End If
                    End Select
                Next
            End If
        Catch ex As Exception

        Finally
            Tablica.EndLoadData()
            _Popunjavam = False
        End Try
    End Function
    ''' <summary>
    ''' Registers itself as the shared kAvansRacun, sets the default range, builds the tables and
    ''' loads data. The order matters: the range must be set before Popuni uses the load window, and
    ''' InicijalizirajTablice must run before Popuni.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        kAvansRacun = Me
        ' The default range runs from January 1 of the current year, one second after midnight, to
        ' the end of today. Both load-window fields start equal to it, so the first Popuni loads
        ' exactly this range.
        m_DatumOd = New Date(Now.Year, 1, 1, 0, 0, 1)
        _StariDatumOd = m_DatumOd
        m_DatumDo = New Date(Now.Year, Now.Month, Now.Day, 23, 59, 59)
        _StariDatumDo = m_DatumDo

        m_Partner = -1
        ' Runs before the tables exist. Tabla_RowChanged sees m_Tablica as Nothing and skips the
        ' statistics, so the only effect is the stored filter.
        FilterString()
        InicijalizirajTablice()
        ' Popuni loads the rows, resets _Popunjavam to False in its Finally block and computes the
        ' first statistics.
        Popuni()
    End Sub
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Raises PropertyChanged with the given property name. The statistic setters pass their own
    ''' names, and MrezaBrisiAvans passes "Tablica".
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal info As [String])

        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub
End Class
