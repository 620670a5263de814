' Gathers per-partner sales and purchase totals from the local SQLite database for a chosen date
' range and keeps them in DataTables that a chart or grid binds to. OdnosDobavljaci or
' ProdajaDobavljaciNeto fills _TablaProdaja and copies it into _TablaProdajaTemp.
' Dobavljaci_Changed and Sortiraj then rebuild that working copy from the full table, applying the
' supplier checkbox filter and a sort order, and number the rows in rbr so the paging filter
' functions can cut it into pages. Tabla_RowChanged computes sum, max, min and average figures
' over the working copy and publishes them through properties that raise PropertyChanged. Option
' Compare Text makes = and <> string tests case-insensitive, such as the rbr column-name check and
' the Select Case on color names.
Option Compare Text

Imports System.ComponentModel
Imports Tipovi
Imports System.Data.SQLite

Partial Public Class Graf
    Implements INotifyPropertyChanged, IDisposable


#Region "INotify"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
#End Region

#Region "Property"

    ''' <summary>
    ''' Extra DataTable filter expression that is ANDed into every statistic in Tabla_RowChanged;
    ''' setting it recomputes the statistics at once.
    ''' </summary>
    Public Property FilterStringInterno As String
        Get
            Return _FilterStringInterno
        End Get
        Set(value As String)
            ' For strings, = Nothing is also true for an empty string, so Nothing becomes
            ' String.Empty here and Tabla_RowChanged can read Length without a null check.
            If value = Nothing Then
                value = String.Empty
            End If

            _FilterStringInterno = value
            ' Passing Nothing for sender and args works because Tabla_RowChanged reads neither.
            Tabla_RowChanged(Nothing, Nothing)
        End Set
    End Property

    Public Property Sortiranje As Boolean
        Get
            Return _Sortiranje
        End Get
        Set(value As Boolean)
            _Sortiranje = value
        End Set
    End Property


    Public Property StranicaUkupno As Integer
        Get
            Return _StranicaUkupno
        End Get
        Set(value As Integer)
            _StranicaUkupno = value
        End Set
    End Property

    ''' <summary>
    ''' Current page, 1-based: page 1 covers rbr 0 to RedovaPoStranici - 1. Setting it only stores
    ''' the number; the paging filter functions read it on their next call.
    ''' </summary>
    Public Property TrenutniLink As Integer
        Get
            Return _Stranica
        End Get
        Set(value As Integer)
            _Stranica = value
        End Set
    End Property

    Public Property IndexSortiranja As Integer
        Get
            Return _IndexSortiranja
        End Get
        Set(value As Integer)
            _IndexSortiranja = value
        End Set
    End Property

    Public Property Paging As Boolean
        Get
            Return _Paging
        End Get
        Set(value As Boolean)
            _Paging = value
        End Set
    End Property

    ''' <summary>
    ''' Sort choices (ID and caption) for the current report, filled by OdnosDobavljaci or
    ''' ProdajaDobavljaciNeto.
    ''' </summary>
    Public Property TablaSortiranje As System.Data.DataTable
        Get
            Return _TablaSortiranje
        End Get
        Set(value As System.Data.DataTable)
        End Set
    End Property

    ''' <summary>
    ''' Page size used by the paging filter functions; it defaults to 10.
    ''' </summary>
    Public Property RedovaPoStranici As Integer
        Get
            Return _RedovaPoStranici
        End Get
        Set(value As Integer)
            _RedovaPoStranici = value
        End Set
    End Property

    ' Defaultni redoslijed sortiranja
    Public Property SortAsc As Boolean
        Get
            Return _Asc
        End Get
        Set(value As Boolean)
            _Asc = value
        End Set
    End Property

    ''' <summary>
    ''' Each of the eight statistic properties raises PropertyChanged on every set, even when the
    ''' value is unchanged, so one Tabla_RowChanged run produces eight notifications.
    ''' </summary>
    Public Property NabavaSUM As Decimal
        Get
            Return m_NabavaSUM
        End Get
        Set(value As Decimal)
            m_NabavaSUM = value
            NotifyPropertyChanged("NabavaSUM")
        End Set
    End Property

    Public Property NabavaMAX As Decimal
        Get
            Return m_NabavaMAX
        End Get
        Set(value As Decimal)
            m_NabavaMAX = value
            NotifyPropertyChanged("NabavaMAX")
        End Set
    End Property

    Public Property NabavaMIN As Decimal
        Get
            Return m_NabavaMIN
        End Get
        Set(value As Decimal)
            m_NabavaMIN = value
            NotifyPropertyChanged("NabavaMIN")
        End Set
    End Property

    Public Property NabavaAVG As Decimal
        Get
            Return m_NabavaAVG
        End Get
        Set(value As Decimal)
            m_NabavaAVG = value
            NotifyPropertyChanged("NabavaAVG")
        End Set
    End Property

    Public Property ProdajaSUM As Decimal
        Get
            Return m_ProdajaSUM
        End Get
        Set(value As Decimal)
            m_ProdajaSUM = value
            NotifyPropertyChanged("ProdajaSUM")
        End Set
    End Property

    Public Property ProdajaMAX As Decimal
        Get
            Return m_ProdajaMAX
        End Get
        Set(value As Decimal)
            m_ProdajaMAX = value
            NotifyPropertyChanged("ProdajaMAX")
        End Set
    End Property

    Public Property ProdajaMIN As Decimal
        Get
            Return m_ProdajaMIN
        End Get
        Set(value As Decimal)
            m_ProdajaMIN = value
            NotifyPropertyChanged("ProdajaMIN")
        End Set
    End Property

    Public Property ProdajaAVG As Decimal
        Get
            Return m_ProdajaAVG
        End Get
        Set(value As Decimal)
            m_ProdajaAVG = value
            NotifyPropertyChanged("ProdajaAVG")
        End Set
    End Property

    ''' <summary>
    ''' Chart palette built by popuniBoje in the constructor, with six fixed colors first.
    ''' </summary>
    Public Property Boja As Color()
        Get
            Return m_boje
        End Get
        Set(value As Color())

        End Set
    End Property

    ''' <summary>
    ''' Builds a DataTable filter on rbr for the current page, or an empty string when paging is
    ''' off. Example with 10 rows per page: page 1 gives " rbr&gt;-1 AND rbr&lt;10" (rows 0-9), and
    ''' page 3 gives PredhodneStranice 20 and " rbr&gt;19 AND rbr&lt;30" (rows 20-29).
    ''' </summary>
    Public Function BindOdnosDaniFilter() As String

        Dim strRezultat As String = String.Empty

        If _Paging = True Then

            Dim PredhodneStranice As Integer
            ' The page 1 branch yields the same 0 as the general formula. A page of 0 would give
            ' an offset of -10 and " rbr>-11 AND rbr<0", which matches no row because rbr starts
            ' at 0.
            If _Stranica = 1 Then
                PredhodneStranice = 0
            Else
                PredhodneStranice = (_Stranica - 1) * _RedovaPoStranici
            End If

            Dim NaredneStranice As Integer = PredhodneStranice + _RedovaPoStranici
            ' The lower bound is PredhodneStranice - 1 because the test is strict. The string
            ' starts with a space and has no AND prefix, so a caller that combines it with another
            ' filter must add the join itself.
            strRezultat += " rbr>" + (PredhodneStranice - 1).ToString + " AND rbr<" + NaredneStranice.ToString
        End If


        Return strRezultat
    End Function

    Public Function BindOdnosArtikliFilter() As String
        Dim imaFilter As Boolean

        Dim strRezultat As String = String.Empty

        If _Paging = True Then

            If imaFilter Then
                strRezultat = _FilterStringInterno & " AND "
            End If

            ' Same page arithmetic as BindOdnosDaniFilter, so equal page and size values give
            ' equal rbr bounds.
            Dim PredhodneStranice As Integer
            If _Stranica = 1 Then
                PredhodneStranice = 0
            Else
                PredhodneStranice = (_Stranica - 1) * _RedovaPoStranici
            End If

            Dim NaredneStranice As Integer = PredhodneStranice + _RedovaPoStranici
            strRezultat += " rbr>" + (PredhodneStranice - 1).ToString + " AND rbr<" + NaredneStranice.ToString
        End If


        Return strRezultat
    End Function

    ''' <summary>
    ''' Paging range for the supplier report; its output matches BindOdnosDaniFilter for the same
    ''' page and size.
    ''' </summary>
    Public Function BindOdnosDobavljaciFilter() As String

        Dim strRezultat As String = String.Empty

        If _Paging = True Then

            Dim PredhodneStranice As Integer
            If _Stranica = 1 Then
                PredhodneStranice = 0
            Else
                PredhodneStranice = (_Stranica - 1) * _RedovaPoStranici
            End If

            Dim NaredneStranice As Integer = PredhodneStranice + _RedovaPoStranici
            strRezultat += " rbr>" + (PredhodneStranice - 1).ToString + " AND rbr<" + NaredneStranice.ToString
        End If


        Return strRezultat
    End Function

    Public Function BindOdnosArtikliSort() As String

        Dim strRezultat As String = String.Empty
        Return strRezultat
    End Function

#End Region

#Region "SortColor"
    ''' <summary>
    ''' Palette array; popuniBoje grows it by one slot per accepted color, so it stays Nothing until
    ''' that method runs.
    ''' </summary>
    Dim m_boje As Color()

    ''' <summary>
    ''' Collects the KnownColor names that pass the name filter, then places Red, Yellow, Green,
    ''' RoyalBlue, DarkOrange and Gold at positions 0 to 5 so the first chart series get those
    ''' colors.
    ''' </summary>
    Public Sub popuniBoje()
        Dim bojaName As String = String.Empty
        Dim i As Integer = 1
        Dim tmp As Color

        Dim colorValues As String() = [Enum].GetNames(GetType(KnownColor))

        For Each colorValue As String In colorValues
            bojaName = colorValue

            ' String.Contains is ordinal and case-sensitive whatever Option Compare says. It also
            ' drops named colors that merely contain these words, such as WhiteSmoke or
            ' GhostWhite.
            If Not (bojaName.Contains("Window") Or
                bojaName.Contains("Control") Or
                bojaName.Contains("Menu") Or
                bojaName.Contains("Button") Or
                bojaName.Contains("Gradient") Or
                bojaName.Contains("Desktop") Or
                bojaName.Contains("Info") Or
                bojaName.Contains("Text") Or
                bojaName.Contains("Active") Or
                bojaName.Contains("ScrollBar") Or
                bojaName.Contains("Inactive") Or
                bojaName.Contains("AppWorkspace") Or
                bojaName.Contains("Highlight") Or
                bojaName.Contains("HotTrack") Or
                bojaName.Contains("White") Or
                bojaName.Contains("Transparent")) Then

                ' The six fixed colors are skipped here so they don't appear twice after they are
                ' inserted at the front. Every other name is appended, with i holding the next
                ' array length.
                Select Case bojaName
                    Case "Red"
                    Case "Green"
                    Case "Yellow"
                    Case "RoyalBlue"
                    Case "DarkOrange"
                    Case "Gold"
                    Case Else
                        Array.Resize(m_boje, i)
                        m_boje.SetValue(Color.FromName(bojaName), i - 1)
                        i += 1
                End Select

            End If
        Next

        ' Six slots are added at the end and the first six collected colors move into them.
        ' Example: with 100 collected colors the array becomes 106 long, old entries 0 to 5 go to
        ' 100 to 105, and indices 0 to 5 get the fixed colors. At least six colors must pass the
        ' filter, or reading m_boje(5) fails.
        i = m_boje.Length + 6
        Array.Resize(m_boje, i)

        tmp = m_boje(0)
        m_boje.SetValue(Color.Red, 0)
        m_boje.SetValue(tmp, i - 6)

        tmp = m_boje(1)
        m_boje.SetValue(Color.Yellow, 1)
        m_boje.SetValue(tmp, i - 5)

        tmp = m_boje(2)
        m_boje.SetValue(Color.Green, 2)
        m_boje.SetValue(tmp, i - 4)

        tmp = m_boje(3)
        m_boje.SetValue(Color.RoyalBlue, 3)
        m_boje.SetValue(tmp, i - 3)

        tmp = m_boje(4)
        m_boje.SetValue(Color.DarkOrange, 4)
        m_boje.SetValue(tmp, i - 2)

        tmp = m_boje(5)
        m_boje.SetValue(Color.Gold, 5)
        m_boje.SetValue(tmp, i - 1)
    End Sub
#End Region

#Region "Declarations"

    Private _DatumOd As Date
    Public Property DatumOd() As Date
        Get
            Return _DatumOd
        End Get
        Set(ByVal value As Date)
            _DatumOd = value
        End Set
    End Property

    Private _DatumDo As Date
    Public Property DatumDo() As Date
        Get
            Return _DatumDo
        End Get
        Set(ByVal value As Date)
            _DatumDo = value
        End Set
    End Property

    Private _TablicaDobavljaci As DataTable
    Public Property TablaDobavljaci() As DataTable
        Get
            Return _TablicaDobavljaci
        End Get
        Set(ByVal value As DataTable)
            _TablicaDobavljaci = value
        End Set
    End Property

    ''' <summary>
    ''' Backs TrenutniLink; both loaders reset it to 1.
    ''' </summary>
    Private _Stranica As Integer
    Private _StranicaUkupno As Integer

    ''' <summary>
    ''' _TablaProdaja holds every row a loader read. _TablaProdajaTemp is the working copy used for
    ''' filtering, sorting, paging and statistics, and only a loader's Copy creates it.
    ''' </summary>
    Private _TablaProdaja As DataTable
    Private _TablaProdajaTemp As DataTable
    Private _TablaSortiranje As DataTable
    Private _Sortiranje As Boolean

    Private m_ProdajaSUM As Decimal
    Private m_ProdajaMAX As Decimal
    Private m_ProdajaMIN As Decimal
    Private m_ProdajaAVG As Decimal

    Private m_NabavaSUM As Decimal
    Private m_NabavaMAX As Decimal
    Private m_NabavaMIN As Decimal
    Private m_NabavaAVG As Decimal

    Private _Asc As Boolean = True
    Private _RedovaPoStranici As Integer = 10
    Private _UkupnoRedova As Integer
    Private _Paging As Boolean
    Private _IndexSortiranja As Integer = -1
    Private _FilterStringInterno As String = String.Empty

    ''' <summary>
    ''' Records which report was loaded (2 or 13 in this class) and selects the sign handling in
    ''' Tabla_RowChanged.
    ''' </summary>
    Private _Uvijet As Integer


#End Region

#Region "Init"

    ''' <summary>
    ''' Returns the working copy, i.e. the filtered and sorted rows, not the full table.
    ''' </summary>
    Public Property TablaProdaja() As DataTable
        Get
            Return _TablaProdajaTemp
        End Get
        Set(ByVal value As DataTable)

        End Set
    End Property

    ''' <summary>
    ''' Returns the full loaded table, which the supplier filter and the sort never touch.
    ''' </summary>
    Public Property TablaOsnovna() As DataTable
        Get
            Return _TablaProdaja
        End Get
        Set(ByVal value As DataTable)
        End Set
    End Property

    ''' <summary>
    ''' Sets the range from the first day of the current month to now. It creates the tables before
    ''' PopuniDobavljace runs, because that method needs _TablicaDobavljaci to exist.
    ''' </summary>
    Public Sub New()
        _DatumOd = New DateTime(Now.Year, Now.Month, 1)
        _DatumDo = Now

        InitTablice()

        popuniBoje()

        PopuniDobavljace()
    End Sub

    ''' <summary>
    ''' Fills the supplier checklist with an 'all suppliers' row (ID -1, checked 1) followed by
    ''' every partner, whose checked column takes the default 0.
    ''' </summary>
    Private Sub PopuniDobavljace()
        ' Adding rows raises RowChanged, and this flag makes Dobavljaci_Changed return early.
        ' Nothing here sets it back, so checkbox edits are ignored until MjenjamDobavljac is set
        ' to False.
        _mjenjamDobavljac = True
        With _TablicaDobavljaci
            .Rows.Clear()
            Dim Row As DataRow = .NewRow
            ' Index positions follow the column order ID, Naziv, checked set in InitTablice.
            Row(0) = -1
            Row(1) = "Svi dobavljači"
            Row(2) = 1

            .Rows.Add(Row)
            For i As Integer = 0 To kGlavna.TablaPartneri.Rows.Count - 1 Step 1
                Row = .NewRow
                Row("ID") = kGlavna.TablaPartneri.Rows(i).Item("ID")
                Row("Naziv") = kGlavna.TablaPartneri.Rows(i).Item("Naziv")
                .Rows.Add(Row)
            Next
        End With
    End Sub

    ''' <summary>
    ''' Creates the three tables. _TablaProdaja starts with no columns because each loader defines
    ''' its own layout.
    ''' </summary>
    Private Function InitTablice() As Byte
        _TablaProdaja = New DataTable("Prodaja")

        _TablicaDobavljaci = New DataTable("Dobavljaci")
        With _TablicaDobavljaci.Columns
            .Add("ID", GetType(Integer))
            .Add("Naziv", GetType(String))
            .Add("checked", GetType(Integer))
            ' Because checked cannot be null and defaults to 0, every supplier row counts as
            ' either checked or unchecked in Dobavljaci_Changed.
            .Item("checked").AllowDBNull = False
            .Item("checked").DefaultValue = 0
        End With
        ' Every change to a supplier row, including a checkbox toggle, is routed to
        ' Dobavljaci_Changed.
        AddHandler _TablicaDobavljaci.RowChanged, AddressOf Dobavljaci_Changed

        _TablaSortiranje = New DataTable("Sortiranje")
        With _TablaSortiranje.Columns
            .Add("ID", GetType(Integer))
            .Add("Naziv", GetType(String))
        End With
    End Function

    ''' <summary>
    ''' Recomputes the eight statistics over _TablaProdajaTemp with DataTable.Compute, narrowed by
    ''' FilterStringInterno. The working copy already holds only the selected suppliers, so the
    ''' figures follow the supplier filter too.
    ''' </summary>
    Private Sub Tabla_RowChanged(sender As Object, e As DataRowChangeEventArgs)
        Dim FilterHlp As String = String.Empty

        ' Example: a filter of naziv LIKE 'A%' turns each condition into a form such as "prodaja
        ' IS NOT NULL AND naziv LIKE 'A%'".
        If _FilterStringInterno.Length > 0 Then
            FilterHlp = " AND " + _FilterStringInterno
        End If

        ' These reports store purchase amounts negated, so sums and averages are negated back and
        ' MAX and MIN swap. Example: nabava values -600, -200 and 0 give NabavaSUM 800, NabavaMAX
        ' 600 (from MIN -600), NabavaMIN 200 (from MAX -200, with the zero excluded) and NabavaAVG
        ' 266.67, since the average keeps the zero row.
        If _Uvijet < 9 OrElse _Uvijet = 13 Then

            ' When no row matches, Compute returns DBNull and the conversion to Decimal throws, so
            ' each catch turns an empty or failing result into 0. The same happens when
            ' _TablaProdajaTemp is still Nothing or lacks the column, as with nabava in the
            ' ProdajaDobavljaciNeto layout.
            Try
                NabavaSUM = _TablaProdajaTemp.Compute("0 - SUM(nabava)", "nabava IS NOT NULL" & FilterHlp)
            Catch ex As Exception
                NabavaSUM = 0
            End Try

            Try
                NabavaMAX = _TablaProdajaTemp.Compute("0 - MIN(nabava)", "nabava IS NOT NULL AND nabava <> 0" & FilterHlp)
            Catch ex As Exception
                NabavaMAX = 0
            End Try

            Try
                NabavaMIN = _TablaProdajaTemp.Compute("0 - MAX(nabava)", "nabava IS NOT NULL AND nabava <> 0" & FilterHlp)
            Catch ex As Exception
                NabavaMIN = 0
            End Try

            Try
                NabavaAVG = _TablaProdajaTemp.Compute("0 - AVG(nabava)", "nabava IS NOT NULL" & FilterHlp)
            Catch ex As Exception
                NabavaAVG = 0
            End Try

            Try
                ProdajaSUM = _TablaProdajaTemp.Compute("SUM(prodaja)", "prodaja IS NOT NULL" & FilterHlp)
            Catch ex As Exception
                ProdajaSUM = 0
            End Try

            Try
                ' Zero amounts are left out of MAX and MIN but not out of SUM or AVG, so partners
                ' with no amount do not become the minimum.
                ProdajaMAX = _TablaProdajaTemp.Compute("MAX(prodaja)", "prodaja IS NOT NULL AND prodaja <> 0" & FilterHlp)
            Catch ex As Exception
                ProdajaMAX = 0
            End Try

            Try
                ProdajaMIN = _TablaProdajaTemp.Compute("MIN(prodaja)", "prodaja IS NOT NULL AND prodaja <> 0" & FilterHlp)
            Catch ex As Exception
                ProdajaMIN = 0
            End Try

            Try
                ProdajaAVG = _TablaProdajaTemp.Compute("AVG(prodaja)", "prodaja IS NOT NULL" & FilterHlp)
            Catch ex As Exception
                ProdajaAVG = 0
            End Try
        Else

            ' For any other _Uvijet, purchase figures are used without a sign change and the four
            ' sales statistics are set to 0.
            Try
                NabavaSUM = _TablaProdajaTemp.Compute("SUM(nabava)", "nabava IS NOT NULL" & FilterHlp)
            Catch ex As Exception
                NabavaSUM = 0
            End Try

            Try
                NabavaMAX = _TablaProdajaTemp.Compute("MAX(nabava)", "nabava IS NOT NULL AND nabava <> 0" & FilterHlp)
            Catch ex As Exception
                NabavaMAX = 0
            End Try

            Try
                NabavaMIN = _TablaProdajaTemp.Compute("MIN(nabava)", "nabava IS NOT NULL AND nabava <> 0" & FilterHlp)
            Catch ex As Exception
                NabavaMIN = 0
            End Try

            Try
                NabavaAVG = _TablaProdajaTemp.Compute("AVG(nabava)", "nabava IS NOT NULL" & FilterHlp)
            Catch ex As Exception
                NabavaAVG = 0
            End Try

            ProdajaSUM = 0
            ProdajaMAX = 0
            ProdajaMIN = 0
            ProdajaAVG = 0
        End If

    End Sub

    Private _mjenjamDobavljac As Boolean
    Private _FilterDobavljaci As String = String.Empty

    ''' <summary>
    ''' While this is True, supplier checkbox changes leave the filter and the working copy
    ''' untouched.
    ''' </summary>
    Public Property MjenjamDobavljac As Boolean
        Get
            Return _mjenjamDobavljac
        End Get
        Set(ByVal value As Boolean)
            _mjenjamDobavljac = value
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds the working copy from the full table in the order given by strSOrt, a DataTable
    ''' sort expression such as "prodaja DESC". It keeps the current supplier filter and renumbers
    ''' rbr so paging follows the new order.
    ''' </summary>
    Public Function Sortiraj(ByVal strSOrt As String) As Byte

        Dim aData() As DataRow = _TablaProdaja.Select(_FilterDobavljaci, strSOrt)

        ' The working copy is cleared rather than recreated, so it keeps the column layout copied
        ' from _TablaProdaja; that is why index p addresses the same column in both tables.
        _TablaProdajaTemp.Rows.Clear()
        Dim Row As DataRow = Nothing
        For i As Integer = 0 To aData.Length - 1 Step 1
            Row = _TablaProdajaTemp.NewRow
            ' Neither rbr nor a computed column is copied. rbr receives the row's position in the
            ' new order, starting at 0.
            For p As Integer = 0 To _TablaProdaja.Columns.Count - 1 Step 1
                ' Computed columns such as razlika are read-only and recalculate themselves in the
                ' new row.
                If _TablaProdaja.Columns(p).ColumnName <> "rbr" AndAlso _TablaProdaja.Columns(p).Expression.Length = 0 Then Row(p) = aData(i).Item(p)
            Next
            ''OLD/NOVO mapping... posebno polje
            Row("rbr") = i
            _TablaProdajaTemp.Rows.Add(Row)
        Next

    End Function

    ''' <summary>
    ''' Turns the supplier checkboxes into a filter on IDDobavljaca and rebuilds the working copy
    ''' with it.
    ''' </summary>
    Private Overloads Sub Dobavljaci_Changed(sender As Object, e As DataRowChangeEventArgs)
        If _mjenjamDobavljac = True Then Exit Sub
        Dim prvi As Boolean

        Dim Condition As String = String.Empty
        _FilterDobavljaci = String.Empty

        ' A real supplier was toggled. MaxPoz is the number of real suppliers, because one row is
        ' the 'all' row, and checked plus unchecked equals MaxPoz.
        If CInt(e.Row.Item("ID")) > -1 Then
            Dim BrojChecked As Integer = _TablicaDobavljaci.Select("checked = 1 AND ID > -1").Length
            Dim BrojUnchecked As Integer = _TablicaDobavljaci.Select("checked = 0  AND ID > -1").Length
            Dim MaxPoz As Integer = _TablicaDobavljaci.Rows.Count - 1

            Dim RedakAND As String = String.Empty
            Dim Jednako As String = String.Empty
            Dim SviOznaceni As Boolean


            ' The filter lists whichever side is smaller. Example with five suppliers: four
            ' checked and ID 8 unchecked gives "IDDobavljaca <> 8", while only IDs 3 and 7 checked
            ' gives "IDDobavljaca = 3 OR IDDobavljaca = 7".
            If BrojChecked > BrojUnchecked Then
                ' BrojChecked reaches MaxPoz only when every supplier is checked, and then no
                ' filter is needed.
                If BrojChecked >= MaxPoz Then
                    SviOznaceni = True
                Else
                    Condition = "checked = 0  AND ID > -1"
                    Jednako = "<>"
                    RedakAND = " AND "
                End If
            Else
                If BrojUnchecked < MaxPoz Then
                    Condition = "checked = 1  AND ID > -1"
                    Jednako = "="
                    RedakAND = " OR "
                Else
                    ' Nothing is checked, so the condition selects no supplier rows. The loop
                    ' below then adds nothing, and the filter stays one that matches no sales row.
                    If BrojUnchecked = MaxPoz Then
                        Condition = "ID < -1" ''ako je jedini koji je označen, a time i filtriran, makni ga s odabira
                        _FilterDobavljaci = "IDDobavljaca < -1"
                    End If
                End If
            End If

            If Not SviOznaceni Then
                Dim aData() As DataRow = _TablicaDobavljaci.Select(Condition, String.Empty)

                For i As Integer = 0 To aData.Length - 1 Step 1
                    ' prvi keeps the joiner from being placed before the first term.
                    If prvi = False Then
                        prvi = True
                    Else
                        _FilterDobavljaci += RedakAND
                    End If
                    _FilterDobavljaci += "IDDobavljaca " & Jednako & " " & aData(i).Item("ID").ToString
                Next
            End If

        Else
            ' The 'all' row was toggled; the checked values of the other rows are not changed
            ' here.
            If CInt(e.Row.Item("checked")) = 1 Then
                _FilterDobavljaci = String.Empty ''ukloni filter
            Else
                _FilterDobavljaci = "IDDobavljaca < -1" 'dogodi se kad se filtrira 'Svi dobavljači' pri čemu se u tabeli sve mapira na neispravan red (sve se resetira)
            End If
        End If

        ' The rebuild uses an empty sort, so rows come back in _TablaProdaja order and any earlier
        ' Sortiraj order is dropped. rbr is renumbered so page 1 again starts at the first
        ' remaining row.
        _TablaProdajaTemp.Rows.Clear()

        Dim aDataTemp() As DataRow = _TablaProdaja.Select(_FilterDobavljaci, String.Empty)
        Dim RowTemp As DataRow = Nothing
        For i As Integer = 0 To aDataTemp.Length - 1 Step 1
            RowTemp = _TablaProdajaTemp.NewRow
            For p As Integer = 0 To _TablaProdaja.Columns.Count - 1 Step 1
                If _TablaProdaja.Columns(p).ColumnName <> "rbr" AndAlso _TablaProdaja.Columns(p).Expression.Length = 0 Then RowTemp(p) = aDataTemp(i).Item(p)
            Next
            ''OLD/NOVO mapping... posebno polje
            RowTemp("rbr") = i
            _TablaProdajaTemp.Rows.Add(RowTemp)
        Next

    End Sub

    ''' <summary>
    ''' Loads each partner with activity in the date range: its sales from Fakture plus FaktureMalo
    ''' and its purchases from UFakture. It resets paging to page 1 and sets _Uvijet so the
    ''' statistics undo the purchase sign.
    ''' </summary>
    Public Function OdnosDobavljaci() As Byte
        Dim i As Integer
        _Stranica = 1
        _Uvijet = 2

        With _TablaProdaja
            .Rows.Clear()

            ' Columns are rebuilt on each call because the other loader uses a different layout.
            ' The reader fills them by index, so their order must match the SELECT: name, sales,
            ' purchases, ID.
            .Columns.Clear()

            .Columns.Add("naziv", GetType(String))
            .Columns.Add("prodaja", GetType(Decimal))
            .Columns.Add("nabava", GetType(Decimal))
            .Columns.Add("IDDobavljaca", GetType(Integer))
            .Columns.Item("prodaja").AllowDBNull = False
            .Columns.Item("prodaja").DefaultValue = 0
            .Columns.Item("nabava").AllowDBNull = False
            .Columns.Item("nabava").DefaultValue = 0

            .Columns.Add("rbr", GetType(Integer))
            .Columns.Item("rbr").AllowDBNull = False
            ' razlika = prodaja + nabava; with nabava stored negative this is sales minus
            ' purchases, e.g. 1000 and -600 give 400.
            .Columns.Add("razlika", GetType(Decimal), "prodaja - (0 - nabava)")
        End With

        Dim row As DataRow = Nothing

        ' TableName marks which report the sort list belongs to, so the list is rebuilt only when
        ' the report type changes.
        If _TablaSortiranje.TableName <> "SortiranjeOdnosDobavljaci" Then
            _TablaSortiranje.Rows.Clear()
            _TablaSortiranje.TableName = "SortiranjeOdnosDobavljaci"
            With _TablaSortiranje.Rows
                .Add(0, "Po nazivu dobavljača")
                .Add(1, "Po iznosu prodaje")
                .Add(2, "Po iznosu nabave")
            End With
        End If

        Using cnGrafKupci As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                cnGrafKupci.Open()

                ' Each sum counts only invoices with storno = 0, and the purchase sum is negated
                ' in SQL. The WHERE leaves out partners with no invoice of any kind in the range,
                ' and a partner that has only some kinds gets NULL for the others.
                Dim cmdGrafKupci As New SQLiteCommand("SELECT Naziv, (SELECT SUM(Sveukupno) FROM Fakture WHERE storno = 0 AND partner = Partneri.ID AND Datum BETWEEN @DatumOd AND @DatumDo), " &
                                                 " (SELECT SUM(Sveukupno) FROM FaktureMalo WHERE storno = 0 AND partner = Partneri.ID  AND Datum BETWEEN @DatumOd AND @DatumDo), " &
                                                 "0 - (SELECT SUM(Sveukupno) FROM UFakture WHERE storno = 0 AND Partner = Partneri.ID AND Datum BETWEEN @DatumOd AND @DatumDo), ID " &
                                                 "FROM partneri WHERE (SELECT SUM(Sveukupno) FROM Fakture WHERE storno = 0 AND partner = Partneri.ID AND Datum BETWEEN @DatumOd AND @DatumDo) IS NOT NULL " &
                                                 "OR (SELECT SUM(Sveukupno) FROM FaktureMalo WHERE storno = 0 AND partner = Partneri.ID  AND Datum BETWEEN @DatumOd AND @DatumDo) IS NOT NULL  " &
                                                 "OR (SELECT SUM(Sveukupno) FROM UFakture WHERE storno = 0 AND Partner = Partneri.ID AND Datum BETWEEN @DatumOd AND @DatumDo) IS NOT NULL",
                                                 cnGrafKupci)

                With cmdGrafKupci.Parameters
                    .Clear()
                    ' Start at midnight and end at 23:59:59 so BETWEEN includes the whole last
                    ' day; e.g. a DatumDo of the 15th at 14:30 becomes the 15th at 23:59:59.
                    .AddWithValue("@DatumOd", New DateTime(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0))
                    .AddWithValue("@DatumDo", New DateTime(_DatumDo.Year, _DatumDo.Month, _DatumDo.Day, 23, 59, 59))
                End With

                ' CloseConnection ties the connection to the reader, so closing the reader also
                ' closes the connection.
                Dim reader As SQLiteDataReader = cmdGrafKupci.ExecuteReader(CommandBehavior.CloseConnection)
                _TablaProdaja.Rows.Clear()

                With reader
                    While .Read
                        row = _TablaProdaja.NewRow
                        row(0) = .Item(0)
                        ' NULL sums become 0 before the two sales sums are added.
                        Dim prodaja As Decimal = If(Not .IsDBNull(1), .GetDecimal(1), CDec(0))
                        Dim Storno As Decimal = If(Not .IsDBNull(2), .GetDecimal(2), CDec(0))
                        row(1) = prodaja + Storno

                        If Not .IsDBNull(3) Then
                            row(2) = .GetDecimal(3)
                        Else
                            row(2) = 0
                        End If
                        row(3) = .Item(4)
                        ' rbr numbers rows from 0 in read order; i starts at 0 as a fresh local.
                        row("rbr") = i
                        i += 1
                        _TablaProdaja.Rows.Add(row)
                    End While
                    .Close()
                End With

                ' Copy makes an independent table, so filtering and sorting the working copy never
                ' alter _TablaProdaja, which stays the source for every rebuild.
                _TablaProdajaTemp = _TablaProdaja.Copy()

            Catch ex As Exception
                ' On failure the error is shown, and _TablaProdajaTemp keeps whatever it held
                ' before.
                MsgBox(ex.Message, MsgBoxStyle.Critical, "Greška - PrikazGrafa")
            Finally
                cnGrafKupci.Close()
                cnGrafKupci.Dispose()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Loads per-partner sales from the Ukupno column of Fakture and FaktureMalo, with no purchase
    ''' column; otherwise it follows OdnosDobavljaci step for step.
    ''' </summary>
    Public Function ProdajaDobavljaciNeto() As Byte
        Dim i As Integer
        _Stranica = 1
        ' _Uvijet 13 sends Tabla_RowChanged down the first branch, where the nabava statistics
        ' fall back to 0 because this layout has no nabava column.
        _Uvijet = 13

        With _TablaProdaja
            .Rows.Clear()

            .Columns.Clear()

            .Columns.Add("naziv", GetType(String))
            .Columns.Add("prodaja", GetType(Decimal))
            .Columns.Add("IDDobavljaca", GetType(Integer))

            .Columns.Add("rbr", GetType(Integer))
            .Columns.Item("rbr").AllowDBNull = False
        End With

        Dim row As DataRow = Nothing

        ' Only two sort choices are offered, since there is no purchase column.
        If _TablaSortiranje.TableName <> "SortiranjeProdajaDobavljaci" Then
            _TablaSortiranje.Rows.Clear()
            _TablaSortiranje.TableName = "SortiranjeProdajaDobavljaci"
            With _TablaSortiranje.Rows
                .Add(0, "Po nazivu dobavljača")
                .Add(1, "Po iznosu prodaje")
            End With
        End If

        Using cnGrafKupci As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                cnGrafKupci.Open()

                ' Same shape as the OdnosDobavljaci query without the UFakture part, so a partner
                ' appears only if it has sales in the range.
                Dim cmdGrafKupci As New SQLiteCommand("SELECT Naziv, (SELECT SUM(Ukupno) FROM Fakture WHERE storno = 0 AND partner = Partneri.ID AND Datum BETWEEN @DatumOd AND @DatumDo), " &
                                                 " (SELECT SUM(Ukupno) FROM FaktureMalo WHERE storno = 0 AND partner = Partneri.ID  AND Datum BETWEEN @DatumOd AND @DatumDo), ID " &
                                                 "FROM partneri WHERE (SELECT SUM(Ukupno) FROM Fakture WHERE storno = 0 AND partner = Partneri.ID AND Datum BETWEEN @DatumOd AND @DatumDo) IS NOT NULL " &
                                                 "OR (SELECT SUM(Ukupno) FROM FaktureMalo WHERE storno = 0 AND partner = Partneri.ID  AND Datum BETWEEN @DatumOd AND @DatumDo) IS NOT NULL",
                                                 cnGrafKupci)

                With cmdGrafKupci.Parameters
                    .Clear()
                    .AddWithValue("@DatumOd", New DateTime(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0))
                    .AddWithValue("@DatumDo", New DateTime(_DatumDo.Year, _DatumDo.Month, _DatumDo.Day, 23, 59, 59))
                End With

                Dim reader As SQLiteDataReader = cmdGrafKupci.ExecuteReader(CommandBehavior.CloseConnection)
                _TablaProdaja.Rows.Clear()

                With reader
                    While .Read
                        row = _TablaProdaja.NewRow
                        row(0) = .Item(0)
                        Dim prodaja As Decimal = If(Not .IsDBNull(1), .GetDecimal(1), CDec(0))
                        Dim Storno As Decimal = If(Not .IsDBNull(2), .GetDecimal(2), CDec(0))
                        row(1) = prodaja + Storno


                        ' The ID from reader column 3 goes into IDDobavljaca, which is column 2 in
                        ' this layout.
                        row(2) = .Item(3)
                        row("rbr") = i
                        i += 1
                        _TablaProdaja.Rows.Add(row)
                    End While
                    .Close()
                End With

                ' As in OdnosDobavljaci, the working copy is an independent Copy of the loaded
                ' rows.
                _TablaProdajaTemp = _TablaProdaja.Copy()

            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical, "Greška - PrikazGrafa")
            Finally
                cnGrafKupci.Close()
                cnGrafKupci.Dispose()
            End Try
        End Using
    End Function

#End Region

#Region "IDisposable Support"
    Private disposedValue As Boolean
#End Region

End Class
