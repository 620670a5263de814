' Keeps cash-register bookkeeping in memory on top of a local SQLite database: a table of
' registers read from Blagajna and a table of the selected register's transactions read from
' BlagajnaPrometi. The constructor builds the tables and loads the registers. Assigning
' IDOdabranaBlagajna reloads the transactions, and every row change recomputes the Uplate and
' Isplate aggregates, which are exposed as properties that raise PropertyChanged. The _Popunavam
' flag is shared across these paths and turns off both the recompute and the reload while a bulk
' load runs. The balance, report and Excel export methods read the register table and the
' DatumOd..DatumDo period, and the export drives the selection to load each register in turn.
' Option Compare Text makes VB string comparisons in this file case-insensitive.
Option Compare Text
Imports System.ComponentModel
Imports NPOI.HSSF.UserModel
Imports NPOI.HPSF
Imports NPOI.POIFS
Imports NPOI.SS.UserModel


''' <summary>
''' Disposing releases the transaction and combo tables; PropertyChanged is raised by the eight
''' aggregate setters, by DatumDo and by the TablaBlagajne and TablicaUplate setters.
''' </summary>
Public Class BlagajnickoPoslovanje
    Implements IDisposable
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' True while PopuniBlagajne or Popuni is loading a table; Tabla_RowChanged then skips its
    ''' recompute and IDOdabranaBlagajna skips the reload, so setting the id during a load only
    ''' stores it.
    ''' </summary>
    Private _Popunavam As Boolean
    Property Popunjavam As Boolean
        Get
            Return _Popunavam
        End Get
        Set(value As Boolean)
            _Popunavam = value
        End Set
    End Property

    ''' <summary>
    ''' Period bounds for the report and the export; the setters force DatumOd to 00:00:00 and
    ''' DatumDo to 23:59:59, and the constructor sets 1 January of the current year through the end
    ''' of today.
    ''' </summary>
    Private _DatumOd As Date
    Private _DatumDo As Date

    ''' <summary>
    ''' -1 means no register is selected, in which case Popuni leaves the transaction table empty.
    ''' </summary>
    Private _IDOdabrani As Integer = -1
    Private _SelektiranaVrstaFilter As Integer
#Region "Properties"

    ''' <summary>
    ''' The Uplate figures are Compute results over the Zaduzenje column and the Isplate figures
    ''' over Razduzenje; each setter raises PropertyChanged with its own name so bound views
    ''' refresh.
    ''' </summary>
    Private _UplateSUM As Decimal
    Public Property UplateSUM() As Decimal
        Get
            Return _UplateSUM
        End Get
        Set(ByVal Value As Decimal)
            _UplateSUM = Value
            NotifyPropertyChanged("UplateSUM")
        End Set
    End Property


    Private _UplateAVG As Decimal
    Public Property UplateAVG() As Decimal
        Get
            Return _UplateAVG
        End Get
        Set(ByVal Value As Decimal)
            _UplateAVG = Value
            NotifyPropertyChanged("UplateAVG")
        End Set
    End Property


    Private _UplateMIN As Decimal
    Public Property UplateMIN() As Decimal
        Get
            Return _UplateMIN
        End Get
        Set(ByVal Value As Decimal)
            _UplateMIN = Value
            NotifyPropertyChanged("UplateMIN")
        End Set
    End Property


    Private _UplateMAX As Decimal
    Public Property UplateMAX() As Decimal
        Get
            Return _UplateMAX
        End Get
        Set(ByVal Value As Decimal)
            _UplateMAX = Value
            NotifyPropertyChanged("UplateMAX")
        End Set
    End Property


    Private _IsplateSUM As Decimal
    Public Property IsplateSUM() As Decimal
        Get
            Return _IsplateSUM
        End Get
        Set(ByVal Value As Decimal)
            _IsplateSUM = Value
            NotifyPropertyChanged("IsplateSUM")
        End Set
    End Property


    Private _IsplateAVG As Decimal
    Public Property IsplateAVG() As Decimal
        Get
            Return _IsplateAVG
        End Get
        Set(ByVal Value As Decimal)
            _IsplateAVG = Value
            NotifyPropertyChanged("IsplateAVG")
        End Set
    End Property


    Private _IsplateMIN As Decimal
    Public Property IsplateMIN() As Decimal
        Get
            Return _IsplateMIN
        End Get
        Set(ByVal Value As Decimal)
            _IsplateMIN = Value
            NotifyPropertyChanged("IsplateMIN")
        End Set
    End Property


    Private _IsplateMAX As Decimal
    Public Property IsplateMAX() As Decimal
        Get
            Return _IsplateMAX
        End Get
        Set(ByVal Value As Decimal)
            _IsplateMAX = Value
            NotifyPropertyChanged("IsplateMAX")
        End Set
    End Property





#End Region

    Private _TablicaUplate As DataTable
    Private _TablicaZaKombo As DataTable

    ''' <summary>
    ''' Distinct Subjekt, Blagajnik and Konto values across all transactions, replaced by new lists
    ''' on each PopuniBlagajne call.
    ''' </summary>
    Public arrBlagajnik As ArrayList
    Public arrSubjekt As ArrayList
    Public arrKonto As ArrayList

    ''' <summary>
    ''' One row per register with ID, Naziv, IDValuta, DatumOtvoren, PocetnoStanje and Stanje; the
    ''' balance, report and export lookups take the first row whose ID matches.
    ''' </summary>
    Private _TablaBlagajne As DataTable

    Public Property TablaBlagajne() As DataTable
        Get
            Return _TablaBlagajne
        End Get
        Set(ByVal Value As DataTable)
            NotifyPropertyChanged("TablaBlagajne")
        End Set
    End Property

    Dim _FilterTablica As String = String.Empty
    ''' <summary>
    ''' The value is stored and the aggregates are recomputed at once through Tabla_RowChanged with
    ''' Nothing arguments, which that handler never reads. An empty string aggregates every row, and
    ''' during a load the recompute waits for the load's Finally.
    ''' </summary>
    Public WriteOnly Property FilterTablica() As String
        Set(ByVal Value As String)
            _FilterTablica = Value
            Tabla_RowChanged(Nothing, Nothing)
        End Set
    End Property

    ''' <summary>
    ''' Two fixed rows that label the Vrsta values: 0 is Uplata and 1 is Isplata.
    ''' </summary>
    Property TablicaZaKombo() As DataTable
        Get

            Return _TablicaZaKombo
        End Get
        Set(ByVal Value As DataTable)

            _TablicaZaKombo = Value
        End Set
    End Property

    Property TablicaUplate() As DataTable
        Get
            Return _TablicaUplate
        End Get
        Set(ByVal Value As DataTable)
            NotifyPropertyChanged("TablaBlagajne")
        End Set
    End Property

    ''' <summary>
    ''' Assigning the id reloads the transaction table through Popuni, which also recomputes the
    ''' aggregates. Assigning the same id again still reloads, and ExportExcel uses this to load
    ''' each register in turn.
    ''' </summary>
    Property IDOdabranaBlagajna() As Integer
        Get
            Return _IDOdabrani
        End Get
        Set(ByVal Value As Integer)
            _IDOdabrani = Value

            If Not _Popunavam Then
                Call Popuni()
            End If

        End Set
    End Property

#Region "datum od do"

    Property DatumOd() As Date
        Get
            Return _DatumOd
        End Get
        Set(ByVal value As Date)
            ' Drops the time of day so the period starts at midnight, e.g. 15.03. 14:30 becomes
            ' 15.03. 00:00:00. Unlike DatumDo, no PropertyChanged is raised.
            _DatumOd = New Date(value.Year, value.Month, value.Day, 0, 0, 0)
        End Set
    End Property

    Property DatumDo() As Date
        Get
            Return _DatumDo
        End Get
        Set(ByVal value As Date)
            ' The last whole second of the day, so the queries' Datum <= DatumDo include every
            ' transaction stamped on that day up to 23:59:59.
            _DatumDo = New Date(value.Year, value.Month, value.Day, 23, 59, 59)
            NotifyPropertyChanged("DatumDo")
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Recomputes all eight aggregates from the transaction table under _FilterTablica. It is
    ''' attached to RowChanged and RowDeleted and is also called directly after loads and filter
    ''' changes. Each Compute has its own Try: when no row matches, the result is DBNull, which
    ''' cannot convert to Decimal, so that figure becomes 0. An invalid filter expression likewise
    ''' gives 0 for all eight.
    ''' </summary>
    Private Sub Tabla_RowChanged(sender As Object, e As System.Data.DataRowChangeEventArgs)
        ' Skipped during bulk loading; each load calls this once in its Finally, so the figures
        ' are computed once rather than once per added row.
        If Not Me.Popunjavam Then

            Try
                ' Example: Vrsta 0 rows with Iznos 100 and 50 give UplateSUM 150, UplateMAX 100
                ' and UplateMIN 50. Vrsta 1 rows hold DBNull in Zaduzenje.
                Me.UplateSUM = _TablicaUplate.Compute("SUM(Zaduzenje)", Me._FilterTablica)
            Catch ex As Exception
                Me.UplateSUM = 0
            End Try
            Try
                Me.UplateAVG = _TablicaUplate.Compute("AVG(Zaduzenje)", Me._FilterTablica)
            Catch ex As Exception
                Me.UplateAVG = 0
            End Try
            Try
                Me.UplateMAX = _TablicaUplate.Compute("MAX(Zaduzenje)", Me._FilterTablica)
            Catch ex As Exception
                Me.UplateMAX = 0
            End Try
            Try
                Me.UplateMIN = _TablicaUplate.Compute("MIN(Zaduzenje)", Me._FilterTablica)
            Catch ex As Exception
                Me.UplateMIN = 0
            End Try
            '----- blagajna ------
            Try
                Me.IsplateSUM = _TablicaUplate.Compute("SUM(Razduzenje)", Me._FilterTablica)
            Catch ex As Exception
                Me.IsplateSUM = 0
            End Try
            Try
                Me.IsplateAVG = _TablicaUplate.Compute("AVG(Razduzenje)", Me._FilterTablica)
            Catch ex As Exception
                Me.IsplateAVG = 0
            End Try
            Try
                Me.IsplateMAX = _TablicaUplate.Compute("MAX(Razduzenje)", Me._FilterTablica)
            Catch ex As Exception
                Me.IsplateMAX = 0
            End Try
            Try
                Me.IsplateMIN = _TablicaUplate.Compute("MIN(Razduzenje)", Me._FilterTablica)
            Catch ex As Exception
                Me.IsplateMIN = 0
            End Try


        End If


    End Sub


    ''' <summary>
    ''' Builds the three in-memory tables and must run before any load. The first nine UplateIsplate
    ''' columns follow the order of Popuni's SELECT, because Popuni copies fields by position.
    ''' Zaduzenje and Razduzenje come last and are filled from Iznos according to Vrsta.
    ''' </summary>
    Private Function InicijalizirajTablice() As Byte

        _TablicaZaKombo = New DataTable("TablicaZaKombo")
        With _TablicaZaKombo.Columns
            .Add("ID", GetType(Integer))
            .Add("Naziv", GetType(String))
        End With
        _TablicaZaKombo.Rows.Add({0, "Uplata"})
        _TablicaZaKombo.Rows.Add({1, "Isplata"})


        _TablicaUplate = New DataTable("UplateIsplate")

        With _TablicaUplate.Columns
            .Add("ID", GetType(Integer))
            .Add("Datum", GetType(Date))
            .Add("Iznos", GetType(Decimal))
            .Add("Opis", GetType(String))
            .Add("Broj", GetType(Integer))
            .Add("Subjekt", GetType(String))
            .Add("Blagajnik", GetType(String))
            .Add("Vrsta", GetType(Integer))
            .Add("Konto", GetType(String))
            .Add("Zaduzenje", GetType(Decimal))
            .Add("Razduzenje", GetType(Decimal))

        End With

        ' Any added, changed or deleted transaction row refreshes the aggregates, except while
        ' _Popunavam is set.
        AddHandler _TablicaUplate.RowChanged, AddressOf Tabla_RowChanged
        AddHandler _TablicaUplate.RowDeleted, AddressOf Tabla_RowChanged


        ' The column order matches the SELECT in PopuniBlagajne, which also copies fields by
        ' position.
        _TablaBlagajne = New DataTable("Blagajne")
        With _TablaBlagajne.Columns
            .Add("ID", GetType(Integer))
            .Add("Naziv", GetType(String))
            .Add("IDValuta", GetType(Integer))
            .Add("DatumOtvoren", GetType(Date))
            .Add("PocetnoStanje", GetType(Decimal))
            .Add("Stanje", GetType(Decimal))
        End With

    End Function

    ''' <summary>
    ''' Recomputes a register's current balance as PocetnoStanje plus all Vrsta 0 amounts minus all
    ''' Vrsta 1 amounts dated on or after DatumOtvoren, and writes it to Blagajna.Stanje. Example:
    ''' PocetnoStanje 1000, Vrsta 0 sum 300 and Vrsta 1 sum 200 give 1100. An id missing from the
    ''' register table leaves Select with an empty array, so index 0 throws and the method shows a
    ''' message and returns False.
    ''' </summary>
    Public Function RekapitulacijaBlagajne(ByVal id As Integer) As Boolean
        Using lokalnaBaza As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Dim sRet As Boolean
            Try
                Dim nRow As DataRow = _TablaBlagajne.Select("ID = " & id.ToString)(0)
                Dim datumOd As Date = nRow("DatumOtvoren")
                Dim prethodnoStanje As Decimal = nRow("PocetnoStanje")
                Dim Uplate As Decimal
                Dim Isplate As Decimal
                ' Transactions dated before DatumOtvoren are left out of the balance.
                Dim sqlPrometi As String = "SELECT SUM(Iznos) FROM BlagajnaPrometi WHERE Vrsta = 0 AND IDBlagajna = " & id.ToString & " AND Datum >=@Datum"
                lokalnaBaza.Open()

                '-----------
                Dim dbCom As New SQLite.SQLiteCommand(sqlPrometi, lokalnaBaza)
                dbCom.Parameters.AddWithValue("@Datum", datumOd)

                Dim Value As Object = dbCom.ExecuteScalar()

                ' SUM yields NULL when no rows match, which arrives as DBNull and counts as 0.
                If Not Value Is Nothing AndAlso Not Value.Equals(DBNull.Value) Then
                    Uplate = CDec(Value)
                Else
                    Uplate = 0
                End If

                ' The same command is reused; @Datum keeps its value, so only the Vrsta changes.
                dbCom.CommandText = "SELECT SUM(Iznos) FROM BlagajnaPrometi WHERE Vrsta = 1 AND IDBlagajna = " & id.ToString & " AND Datum >=@Datum"
                Value = dbCom.ExecuteScalar()

                If Not Value Is Nothing AndAlso Not Value.Equals(DBNull.Value) Then
                    Isplate = CDec(Value)
                Else
                    Isplate = 0
                End If
                prethodnoStanje += Uplate - Isplate

                dbCom.CommandText = "UPDATE Blagajna SET Stanje=@Iznos WHERE ID = " & id.ToString
                dbCom.Parameters.AddWithValue("@Iznos", prethodnoStanje)
                ' The in-memory row changes only when exactly one database row was updated; when
                ' no Blagajna row matches, the method still returns True.
                If dbCom.ExecuteNonQuery = 1 Then
                    nRow("Stanje") = prethodnoStanje
                End If
                sRet = True
            Catch ex As Exception
                sRet = False
                MsgBox("Došlo je do greške kod rekapitulacije stanja" & vbNewLine & "Opis greške :" & vbNewLine & ex.Message)
            Finally
                ' Runs even when Open or a query failed; the Using block then disposes the
                ' connection.
                lokalnaBaza.Close()
            End Try

            Return sRet

        End Using

    End Function

    ''' <summary>
    ''' Fills the four ByRef outputs for the period DatumOd..DatumDo. dec_prethodno_stanje is
    ''' PocetnoStanje plus Vrsta 0 minus Vrsta 1 amounts from DatumOtvoren up to, but not including,
    ''' DatumOd. dec_uplate and decIsplate are the in-period sums with both bounds included, and
    ''' dec_Stanje is the balance at the end of the period. Example: PocetnoStanje 500 with 200 in
    ''' and 100 out before the period gives 600, and 300 in and 50 out within it gives 850. On error
    ''' it shows a message and returns False, and the outputs may hold partial values.
    ''' </summary>
    Public Function BlagajnaDajParametreZaIspisIszvjestaja(ByVal id_blagajna As Integer,
                                                           ByRef dec_prethodno_stanje As Decimal,
                                                           ByRef dec_uplate As Decimal,
                                                           ByRef decIsplate As Decimal,
                                                           ByRef dec_Stanje As Decimal) As Boolean

        Using lokaldbaza As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Dim ret As Boolean
            Try

                ' Needs the register row loaded by PopuniBlagajne; an unknown id throws here and
                ' ends in the Catch.
                Dim nRow As DataRow = _TablaBlagajne.Select("ID = " & id_blagajna.ToString)(0)
                Dim datumOd As Date = nRow("DatumOtvoren")
                Dim prethodnoStanje As Decimal = nRow("PocetnoStanje")

                Dim sqlPrometi As String = "SELECT SUM(Iznos) FROM BlagajnaPrometi WHERE Vrsta = 0 AND IDBlagajna = " & id_blagajna.ToString & " AND Datum >=@Datum AND Datum <@DatumDo"
                lokaldbaza.Open()

                'blagajna
                '------------ uplate prije od-do ---------------------------
                Dim dbCom As New SQLite.SQLiteCommand(sqlPrometi, lokaldbaza)
                dbCom.Parameters.AddWithValue("@Datum", datumOd)
                ' The upper bound of this first window is the start of the period (midnight of
                ' DatumOd), left out, so these sums cover everything from the opening date up to
                ' the period and a transaction at that midnight counts in the period only.
                dbCom.Parameters.AddWithValue("@DatumDo", _DatumOd)

                Dim Value As Object = dbCom.ExecuteScalar()

                ' A NULL sum means no matching rows and counts as 0.
                If Not Value Is Nothing AndAlso Not Value.Equals(DBNull.Value) Then
                    dec_uplate = CDec(Value)
                Else
                    dec_uplate = 0
                End If

                dbCom.CommandText = "SELECT SUM(Iznos) FROM BlagajnaPrometi WHERE Vrsta = 1 AND IDBlagajna = " & id_blagajna.ToString & " AND Datum >=@Datum AND Datum <@DatumDo"
                Value = dbCom.ExecuteScalar()

                If Not Value Is Nothing AndAlso Not Value.Equals(DBNull.Value) Then
                    decIsplate = CDec(Value)
                Else
                    decIsplate = 0
                End If
                '-------------- prethodno stanje -------------------------
                dec_prethodno_stanje = prethodnoStanje + dec_uplate - decIsplate

                '----------------- uplate u razdoblju -------------------------

                dbCom.Parameters("@Datum").Value = _DatumOd
                ' Both parameters move to the report period before the next two queries. The first
                ' window's sums are already folded into dec_prethodno_stanje, so dec_uplate and
                ' decIsplate can be overwritten.
                dbCom.Parameters("@DatumDo").Value = _DatumDo

                ' Here both bounds are included. If DatumOd is earlier than DatumOtvoren, the
                ' first window selects nothing and these period sums start at DatumOd itself.
                dbCom.CommandText = "SELECT SUM(Iznos) FROM BlagajnaPrometi WHERE Vrsta = 1 AND IDBlagajna = " & id_blagajna.ToString & " AND Datum >=@Datum AND Datum <=@DatumDo"
                Value = dbCom.ExecuteScalar()

                If Not Value Is Nothing AndAlso Not Value.Equals(DBNull.Value) Then
                    decIsplate = CDec(Value)
                Else
                    decIsplate = 0
                End If

                dbCom.CommandText = "SELECT SUM(Iznos) FROM BlagajnaPrometi WHERE Vrsta = 0 AND IDBlagajna = " & id_blagajna.ToString & " AND Datum >=@Datum AND Datum <=@DatumDo"
                Value = dbCom.ExecuteScalar()

                If Not Value Is Nothing AndAlso Not Value.Equals(DBNull.Value) Then
                    dec_uplate = CDec(Value)
                Else
                    dec_uplate = 0
                End If

                ' Closing balance equals the balance before the period plus in-period Vrsta 0
                ' minus in-period Vrsta 1.
                dec_Stanje = dec_prethodno_stanje + dec_uplate - decIsplate

                ret = True

            Catch ex As Exception
                ret = False
                MsgBox("Došlo je do greške kod ispisa blagajničkog izvještaja!!!" & vbNewLine &
                       "Opis greške :" & vbNewLine & ex.Message)
            Finally
                lokaldbaza.Close()
            End Try

            Return ret

        End Using

    End Function

    ''' <summary>
    ''' Writes an .xls workbook through NPOI HSSF with one sheet per register that matches
    ''' strFilter, in Naziv order. Each sheet has a title in row 0, the period in row 1, the four
    ''' figures in rows 2 to 5, the header in row 7 and one transaction per row from row 8.
    ''' Selecting each register reloads the shared transaction table and fires the aggregate
    ''' notifications. If a register's figures cannot be read, the loop stops and the sheets made so
    ''' far are still saved.
    ''' </summary>
    Public Function ExportExcel(ByVal file_name As String, ByVal strFilter As String, strPrometiSort As String) As Boolean

        Dim blagWork As New NPOI.HSSF.UserModel.HSSFWorkbook

        ' The company document property comes from bOpcijeTvrtka.NazivTvrtke.
        Dim dsi As DocumentSummaryInformation = PropertySetFactory.CreateDocumentSummaryInformation()
        dsi.Company = bOpcijeTvrtka.NazivTvrtke
        blagWork.DocumentSummaryInformation = dsi

        Dim si As SummaryInformation = PropertySetFactory.CreateSummaryInformation()
        si.Author = "Infarkturiranje"
        si.Title = "Blagajne - popis prometa"
        Dim blagajneRow() As DataRow = Me._TablaBlagajne.Select(strFilter, "Naziv")
        blagWork.SummaryInformation = si

        Dim prometi() As DataRow

        Dim df As IDataFormat = blagWork.CreateDataFormat()
        Dim rowSheet As ISheet
        Dim rowDataBlagajni As IRow
        Dim nStil As ICellStyle = blagWork.CreateCellStyle
        Dim headerStil As ICellStyle = blagWork.CreateCellStyle
        Dim mystil As ICellStyle = blagWork.CreateCellStyle
        Dim myStilDate As ICellStyle = blagWork.CreateCellStyle
        Dim prozDoc As IFont = blagWork.CreateFont
        Dim prozDoc1 As IFont = blagWork.CreateFont
        Dim prozDoc2 As ICellStyle = blagWork.CreateCellStyle
        Dim prozItalic As IFont = blagWork.CreateFont
        headerStil.SetFont(prozDoc1)
        nStil.SetFont(prozDoc)
        ' Amounts are right aligned with digit grouping and two decimals; the date style shows
        ' day.month.year, centred.
        nStil.DataFormat = df.GetFormat("###,###,##0.00")
        nStil.Alignment = HorizontalAlignment.RIGHT
        myStilDate.DataFormat = df.GetFormat("dd.mm.yyyy")
        myStilDate.Alignment = HorizontalAlignment.CENTER
        myStilDate.SetFont(prozDoc)

        Dim descriptionStil As ICellStyle = blagWork.CreateCellStyle
        descriptionStil.SetFont(prozDoc)

        descriptionStil.WrapText = True


        mystil.SetFont(prozDoc1)
        mystil.BorderBottom = BorderStyle.Thin
        Dim cell As ICell
        Dim headerArr() As String = {"Broj",
                                     "Datum",
                                     "Blagajnik",
                                     "Uplatitelj/Isplatitelj",
                                     "Uplata",
                                     "Isplata",
                                     "Konto",
                                     "Opis"}


        Dim sumBlagajna As Decimal
        Dim sumUlaz As Decimal
        Dim sumIzlaz As Decimal
        Dim sumPS As Decimal
        Dim sheet_name As String
        ' Saved because the loop changes IDOdabranaBlagajna for every sheet.
        Dim idOdabrana As Integer = _IDOdabrani

        For i As Integer = 0 To blagajneRow.Length - 1

            ' The four sums receive this register's period figures; on failure the message has
            ' already been shown and no further sheets are created.
            If Not BlagajnaDajParametreZaIspisIszvjestaja(blagajneRow(i)("ID"), sumPS, sumUlaz, sumIzlaz, sumBlagajna) Then
                Exit For
            End If
            ' Removes ' . \ ] [ * ? and double quotes from the sheet name and turns / into _; e.g.
            ' a register named "Blagajna 1." gives the sheet "Blagajna 1".
            sheet_name = blagajneRow(i)("Naziv").ToString.Trim.Replace("'", String.Empty).Replace(".", String.Empty).Replace("/", "_").Replace("\", String.Empty).Replace("]", String.Empty).Replace("[", String.Empty).Replace("*", String.Empty).Replace("?", String.Empty).Replace(Chr(34), String.Empty)
            ' Cut to 30 characters, within Excel's 31-character limit for sheet names.
            If sheet_name.Length > 30 Then
                sheet_name = sheet_name.Substring(0, 30)
            End If
            rowSheet = blagWork.CreateSheet(sheet_name)
            ' Row 0 holds the title, which is merged across columns 0 to 4 after the transactions
            ' are written.
            rowDataBlagajni = rowSheet.CreateRow(0)
            cell = rowDataBlagajni.CreateCell(0)
            cell.SetCellType(CellType.STRING)
            cell.SetCellValue("Blagajnički dnevnik za " & blagajneRow(i)("Naziv").ToString)
            cell.CellStyle = mystil

            'header
            rowDataBlagajni = rowSheet.CreateRow(7)
            ' This loop only sets column widths, in 1/256ths of a character: 3000 for Broj, 7000
            ' for Blagajnik and 5000 for the rest. The header text is written in a later loop.
            For x As Integer = 0 To headerArr.Length - 1
                cell = rowDataBlagajni.CreateCell(x)
                Select Case x
                    Case 0
                        rowSheet.SetColumnWidth(x, 3000)
                    Case 2
                        rowSheet.SetColumnWidth(x, 7000)
                    Case Else
                        rowSheet.SetColumnWidth(x, 5000)
                End Select
            Next

            rowDataBlagajni = rowSheet.CreateRow(1)
            cell = rowDataBlagajni.CreateCell(0)
            cell.SetCellType(CellType.STRING)
            ' The period line uses the stored bounds, shown as day.month.year.
            cell.SetCellValue("Prometi od " & Format(_DatumOd, "dd.MM.yyyy") & " do " & Format(_DatumDo, "dd.MM.yyyy"))

            rowDataBlagajni = rowSheet.CreateRow(2)
            cell = rowDataBlagajni.CreateCell(0)
            cell.SetCellType(CellType.STRING)
            cell.SetCellValue("Prethodno stanje :")
            ' Each figure goes in column 3 with the amount style, next to its label in column 0.
            cell = rowDataBlagajni.CreateCell(3)
            cell.SetCellType(CellType.NUMERIC)
            cell.SetCellValue(sumPS)
            cell.CellStyle = nStil

            rowDataBlagajni = rowSheet.CreateRow(3)
            cell = rowDataBlagajni.CreateCell(0)
            cell.SetCellType(CellType.STRING)
            cell.SetCellValue("Ukupno primitak :")
            cell = rowDataBlagajni.CreateCell(3)
            cell.SetCellType(CellType.NUMERIC)
            cell.SetCellValue(sumUlaz)
            cell.CellStyle = nStil

            rowDataBlagajni = rowSheet.CreateRow(4)
            cell = rowDataBlagajni.CreateCell(0)
            cell.SetCellType(CellType.STRING)
            cell.SetCellValue("Ukupno izdatak :")
            cell = rowDataBlagajni.CreateCell(3)
            cell.SetCellType(CellType.NUMERIC)
            cell.SetCellValue(sumIzlaz)
            cell.CellStyle = nStil

            rowDataBlagajni = rowSheet.CreateRow(5)
            cell = rowDataBlagajni.CreateCell(0)
            cell.SetCellType(CellType.STRING)
            cell.SetCellValue("Stanje " & Format(DatumDo, "dd.MM.yyyy") & " :")
            cell = rowDataBlagajni.CreateCell(3)
            cell.SetCellType(CellType.NUMERIC)
            cell.SetCellValue(sumBlagajna)
            cell.CellStyle = nStil


            ' Rows come from the UplateIsplate table, loaded with this sheet's register, limited
            ' to DatumOd..DatumDo and sorted by strPrometiSort.
            Me.IDOdabranaBlagajna = CInt(blagajneRow(i)("ID"))
            ' Uses the same period as the report figures, with both ends included, ordered by the
            ' caller's sort string.
            prometi = Me.TablicaUplate.Select("Datum >= " & Vratidatum(_DatumOd, False, True) & " AND Datum <= " & Vratidatum(DatumDo, True, True), strPrometiSort)


            ' Row 7 was created above, and the header text goes into it now.
            rowDataBlagajni = rowSheet.GetRow(7)
            Dim tb As Integer

            For h As Integer = 0 To headerArr.Length - 1
                cell = rowDataBlagajni.CreateCell(h)
                cell.SetCellType(CellType.STRING)
                cell.SetCellValue(headerArr(h))
                cell.CellStyle = headerStil
            Next

            For t As Integer = 0 To prometi.Length - 1
                ' Transactions start at row 8, one per sheet row.
                rowDataBlagajni = rowSheet.CreateRow(8 + t)
                tb = 0
                cell = rowDataBlagajni.CreateCell(tb)
                cell.SetCellType(CellType.STRING)
                cell.SetCellValue(prometi(t)("Broj").ToString)
                tb += 1
                cell = rowDataBlagajni.CreateCell(tb)

                ' Written as a date value, so Excel shows it with the date style and can sort it
                ' as a date.
                cell.SetCellValue(CDate(prometi(t)("Datum")))
                cell.CellStyle = myStilDate

                tb += 1
                cell = rowDataBlagajni.CreateCell(tb)
                cell.SetCellType(CellType.STRING)
                cell.SetCellValue(prometi(t)("Blagajnik").ToString)
                tb += 1


                cell = rowDataBlagajni.CreateCell(tb)
                cell.SetCellType(CellType.STRING)
                cell.SetCellValue(prometi(t)("Subjekt").ToString)
                tb += 1

                cell = rowDataBlagajni.CreateCell(tb)

                ' Each row has an amount in only one of Zaduzenje and Razduzenje. DBNull gives an
                ' empty string and becomes an empty text cell; otherwise the Decimal is converted
                ' to Double, the type NPOI numeric cells take.
                If prometi(t)("Zaduzenje").ToString.Length = 0 Then
                    cell.SetCellType(CellType.STRING)
                    cell.SetCellValue(prometi(t)("Zaduzenje").ToString)
                Else
                    cell.SetCellType(CellType.NUMERIC)
                    cell.SetCellValue(CDbl(CDec(prometi(t)("Zaduzenje"))))
                    cell.CellStyle = nStil
                End If

                tb += 1

                cell = rowDataBlagajni.CreateCell(tb)
                If prometi(t)("Razduzenje").ToString.Length = 0 Then
                    cell.SetCellType(CellType.STRING)
                    cell.SetCellValue(prometi(t)("Razduzenje").ToString)
                Else
                    cell.SetCellType(CellType.NUMERIC)
                    cell.SetCellValue(CDbl(CDec(prometi(t)("Razduzenje"))))
                    cell.CellStyle = nStil
                End If
                tb += 1

                cell = rowDataBlagajni.CreateCell(tb)
                cell.SetCellType(CellType.STRING)
                cell.SetCellValue(prometi(t)("Konto").ToString)
                tb += 1

                cell = rowDataBlagajni.CreateCell(tb)
                cell.SetCellType(CellType.STRING)
                cell.CellStyle = descriptionStil
                cell.SetCellValue(prometi(t)("Opis").ToString)

            Next
            ' Merges the title cell across columns A to E of row 0.
            rowSheet.AddMergedRegion(New NPOI.SS.Util.CellRangeAddress(0, 0, 0, 4))

        Next
        ' The selected register's transactions are loaded back.
        Me.IDOdabranaBlagajna = idOdabrana
        Try
            ' FileMode.Create overwrites any existing file; errors while opening or writing are
            ' only shown in a message box.
            Dim blagajnafile As New IO.FileStream(file_name, IO.FileMode.Create)
            blagWork.Write(blagajnafile)
            blagajnafile.Close()


        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Reloads the register table and the three distinct-value lists from one four-statement SQLite
    ''' batch, moving through the result sets with NextResult, so the reading order must match the
    ''' order of the SELECTs. _Popunavam stays set for the whole load. The Finally clears it and
    ''' recomputes the aggregates once, also after an error.
    ''' </summary>
    Public Function PopuniBlagajne() As Byte

        Using lokalnaBaza As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                _Popunavam = True
                arrBlagajnik = New ArrayList
                arrSubjekt = New ArrayList
                arrKonto = New ArrayList
                ' BeginLoadData turns off notifications, index maintenance and constraints until
                ' EndLoadData in the Finally.
                _TablaBlagajne.BeginLoadData()
                _TablaBlagajne.Rows.Clear()
                _TablaBlagajne.AcceptChanges()

                lokalnaBaza.Open()
                Dim dbRed As DataRow = Nothing
                Dim dbReader As SQLite.SQLiteDataReader = New SQLite.SQLiteCommand("SELECT ID, Naziv, IDValuta, DatumOtvoren, PocetnoStanje, Stanje FROM Blagajna;" &
                                                                                   "SELECT Subjekt FROM BlagajnaPrometi WHERE Subjekt IS NOT NULL GROUP BY Subjekt;" &
                                                                                   "SELECT Blagajnik FROM BlagajnaPrometi WHERE Blagajnik IS NOT NULL GROUP BY Blagajnik;" &
                                                                                   "SELECT Konto FROM BlagajnaPrometi WHERE Konto IS NOT NULL GROUP BY Konto ",
                                                                                    lokalnaBaza).ExecuteReader()

                While dbReader.Read

                    dbRed = _TablaBlagajne.NewRow

                    ' Fields are copied by position, so the SELECT's column order must match the
                    ' table built in InicijalizirajTablice.
                    For i As Integer = 0 To dbReader.FieldCount - 1
                        dbRed(i) = dbReader(i)
                    Next
                    _TablaBlagajne.Rows.Add(dbRed)

                End While

                dbReader.NextResult()

                While dbReader.Read
                    ' GROUP BY already gives one row per non-NULL value; Contains also keeps the
                    ' list free of repeated strings.
                    If Not arrSubjekt.Contains(dbReader(0).ToString) Then arrSubjekt.Add(dbReader(0).ToString)
                End While

                dbReader.NextResult()

                While dbReader.Read
                    If Not arrBlagajnik.Contains(dbReader(0).ToString) Then arrBlagajnik.Add(dbReader(0).ToString)
                End While

                dbReader.NextResult()

                While dbReader.Read
                    If Not arrKonto.Contains(dbReader(0).ToString) Then arrKonto.Add(dbReader(0).ToString)
                End While


                dbReader.Close()
                dbReader = Nothing

            Catch ex As Exception
                MsgBox("Došlo je do greške kod popunjavanja blagajni!!!" & vbNewLine &
                       "Opis greške : " & ex.Message, MsgBoxStyle.Critical, "Greška")
            Finally
                ' Reset in the Finally so a failed load does not leave recomputes and reloads
                ' switched off.
                Me._Popunavam = False
                _TablaBlagajne.EndLoadData()
                ' Recomputes the aggregates of the transaction table, which this method does not
                ' change.
                Call Tabla_RowChanged(Nothing, Nothing)
            End Try


        End Using

    End Function

    ''' <summary>
    ''' Reloads the transaction table with the rows of the register in _IDOdabrani, ordered by
    ''' Datum; with -1 the table stays empty. Each Iznos is copied into Zaduzenje when Vrsta is 0
    ''' and into Razduzenje otherwise, and the aggregates and the export read those two columns.
    ''' Example: Vrsta 1 with Iznos 75 gives Razduzenje 75 and leaves Zaduzenje DBNull.
    ''' </summary>
    Public Function Popuni() As Byte

        Using lokalnaBaza As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                _Popunavam = True
                _TablicaUplate.BeginLoadData()
                _TablicaUplate.Rows.Clear()
                _TablicaUplate.AcceptChanges()

                If _IDOdabrani > -1 Then
                    lokalnaBaza.Open()
                    Dim dbRed As DataRow = Nothing
                    Dim dbCom As New SQLite.SQLiteCommand("SELECT ID, Datum, Iznos, Opis, Broj, Subjekt, Blagajnik, Vrsta, Konto FROM BlagajnaPrometi WHERE IDBlagajna = @IDBlagajna ORDER BY Datum", lokalnaBaza)
                    dbCom.Parameters.AddWithValue("@IDBlagajna", _IDOdabrani)

                    ' CloseConnection closes the connection when the reader is closed.
                    Dim dbReader As SQLite.SQLiteDataReader = dbCom.ExecuteReader(CommandBehavior.CloseConnection)

                    While dbReader.Read

                        dbRed = _TablicaUplate.NewRow

                        ' Copies the nine selected fields into the first nine columns by position;
                        ' Zaduzenje and Razduzenje stay DBNull until one is set below.
                        For i As Integer = 0 To dbReader.FieldCount - 1
                            dbRed(i) = dbReader(i)
                        Next

                        ' Compared as text: only a Vrsta of 0 goes to Zaduzenje, and any other
                        ' value, DBNull included, goes to Razduzenje.
                        If dbRed("Vrsta").ToString() = "0" Then
                            dbRed("Zaduzenje") = dbRed("Iznos")
                        Else
                            dbRed("Razduzenje") = dbRed("Iznos")
                        End If
                        _TablicaUplate.Rows.Add(dbRed)
                    End While

                    dbReader.Close()
                    dbReader = Nothing
                End If

            Catch ex As Exception
                MsgBox("Došlo je do greške kod popunjavanja uplata i isplata na blagajni!!!" & vbNewLine &
                       "Opis greške : " & ex.Message, MsgBoxStyle.Critical, "Greška")
            Finally
                Me._Popunavam = False
                _TablicaUplate.EndLoadData()
                Call Tabla_RowChanged(Nothing, Nothing)
            End Try

        End Using

    End Function

#Region "Konstruktor destruktor"

    ''' <summary>
    ''' The default period is set through the fields, which bypasses the setters and their
    ''' notification. No register is selected, so the transaction table starts empty.
    ''' </summary>
    Public Sub New()
        _DatumOd = New Date(Now.Year, 1, 1, 0, 0, 0)
        _DatumDo = New Date(Now.Year, Now.Month, Now.Day, 23, 59, 59)

        InicijalizirajTablice()
        PopuniBlagajne()

    End Sub

    'IDisposable

    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)

        ' Later calls skip the release and only set the flag again.
        If Not Me.disposedValue Then
            If disposing Then
                _TablicaUplate.Dispose()
                _TablicaZaKombo.Dispose()

                kGlavna.kZiroUplateIsplate = Nothing
            End If

        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

#End Region

#Region "Property chnaged"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Property names are passed as string literals, so renaming a property also means changing the
    ''' literal in its setter.
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

#End Region
End Class
