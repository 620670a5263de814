' Loads items of one kind (articles, services or norm records) from the local SQLite database into
' an in-memory table with editable new-price columns, and fills small lookup tables for picking a
' group, supplier, warehouse or active state. Setting a filter property rebuilds a DataTable
' filter expression in GridFilter and raises FilterPromijenjen so a listener can apply it.
' SpremiPromjene writes the changed rows that also pass GridFilter: one header row in PromCijena,
' then a price update plus a history row for each item, after which kGlavna is asked to refresh
' the saved IDs. The constructor fixes the call order: schema first, then data, then lookup
' tables, then the first filter. Option Compare Text makes VB string comparisons here
' case-insensitive, such as the "2" check in SpremiPromjene.
Option Compare Text
Imports System.ComponentModel
Imports Tipovi

Public Class PromijenaCijena
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Item kind chosen at construction; it picks the SQL, the table columns and which lookup
    ''' tables exist. Assigning it later through the property rebuilds none of that.
    ''' </summary>
    Private _VrstaArtikal As Class1.VrstaArtikla
    ''' <summary>
    ''' One row per item, with columns fixed by Initialize: Cijena and MaloprodajnaCijena hold the
    ''' stored prices, NovaCijena and NovaMaloprodajnaCijena the edited ones. SpremiPromjene saves
    ''' rows whose IsChanged column is 1 and sets it to 2 afterwards.
    ''' </summary>
    Private _TablicaArtikli As DataTable
    Public Property VrstaArtikal As Class1.VrstaArtikla
        Get
            Return _VrstaArtikal
        End Get
        Set(value As Class1.VrstaArtikla)
            _VrstaArtikal = value
        End Set
    End Property
    Public Property TablicaArtikli As DataTable
        Get
            Return _TablicaArtikli
        End Get
        Set(value As DataTable)
            _TablicaArtikli = value
        End Set
    End Property
    ''' <summary>
    ''' Groups lookup, starting with a -1 "all groups" row; it is built only for articles and
    ''' services, so it stays Nothing for norm records.
    ''' </summary>
    Private _TablicaGrupe As DataTable
    Public Property TablicaGrupe As DataTable
        Get
            Return _TablicaGrupe
        End Get
        Set(value As DataTable)
            _TablicaGrupe = value
        End Set
    End Property
    ''' <summary>
    ''' Suppliers lookup, built only for articles, starting with a -1 "all suppliers" row.
    ''' </summary>
    Private _TablicaDobavljaci As DataTable
    Public Property TablicaDobavljaci As DataTable
        Get
            Return _TablicaDobavljaci
        End Get
        Set(value As DataTable)
            _TablicaDobavljaci = value
        End Set
    End Property
    ''' <summary>
    ''' Active-state lookup for articles and services, whose IDs 1, 0 and -1 are the values IsActive
    ''' takes.
    ''' </summary>
    Private _TablicaAktivnost As DataTable
    Public Property TablicaAktivnost As DataTable
        Get
            Return _TablicaAktivnost
        End Get
        Set(value As DataTable)
            _TablicaAktivnost = value
        End Set
    End Property
    ''' <summary>
    ''' Warehouses lookup, built only for articles, starting with a -1 "all warehouses" row.
    ''' </summary>
    Private _TablicaSkladiste As DataTable
    Public Property TablicaSkladiste As DataTable
        Get
            Return _TablicaSkladiste
        End Get
        Set(value As DataTable)
            _TablicaSkladiste = value
        End Set
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Class-level flag, separate from the per-row IsChanged column; PopuniArtikle resets it to
    ''' False on each reload.
    ''' </summary>
    Private _IsChanged As Boolean

    Public Property IsChanged As Boolean
        Get
            Return _IsChanged
        End Get
        Set(value As Boolean)
            _IsChanged = value
            NotifyPropertyChanged("IsChanged")
        End Set
    End Property

    ''' <summary>
    ''' -1 means no warehouse filter, matching the -1 row in TablicaSkladiste.
    ''' </summary>
    Private _IDSkladiste As Integer = -1
    Public Property IDSkladiste As Integer
        Get
            Return _IDSkladiste
        End Get
        Set(value As Integer)
            _IDSkladiste = value
            ' GridFilter is rebuilt and FilterPromijenjen raised before PropertyChanged, so a
            ' PropertyChanged handler already sees the new expression.
            FilterArtikli()
            NotifyPropertyChanged("IDSkladiste")
        End Set
    End Property


    ''' <summary>
    ''' -1 means all groups, matching the first row of TablicaGrupe.
    ''' </summary>
    Private _IDGrupa As Integer = -1
    Public Property IDGrupa As Integer
        Get
            Return _IDGrupa
        End Get
        Set(value As Integer)
            _IDGrupa = value
            FilterArtikli()
            NotifyPropertyChanged("IDGrupa")
        End Set
    End Property

    ''' <summary>
    ''' -1 means all suppliers; a supplier clause only fits the article table, the only one with an
    ''' IDDobavljac column.
    ''' </summary>
    Private _IDDobavljac As Integer = -1
    Public Property IDDobavljac As Integer
        Get
            Return _IDDobavljac
        End Get
        Set(value As Integer)
            _IDDobavljac = value
            FilterArtikli()
            NotifyPropertyChanged("IDDobavljac")
        End Set
    End Property

    ''' <summary>
    ''' Stored only; nothing shown here reads it, and its setter raises no notification.
    ''' </summary>
    Private _Postotak As Decimal = 0D
    Public Property Postotak As Decimal
        Get
            Return _Postotak
        End Get
        Set(value As Decimal)
            _Postotak = value
        End Set
    End Property

    Private _FilterString As String = String.Empty
    Public Property FilterString As String
        Get
            Return _FilterString
        End Get
        Set(value As String)
            ' Unlike the ID setters, this does not call FilterArtikli, so the search text enters
            ' GridFilter on the next rebuild triggered by another filter property.
            _FilterString = value
            NotifyPropertyChanged("FilterString")
        End Set
    End Property

    Private _GridFilter As String = String.Empty
    ''' <summary>
    ''' Last expression built by FilterArtikli; SpremiPromjene ANDs it onto its own filter so only
    ''' rows passing the current filter are saved.
    ''' </summary>
    Public Property GridFilter As String
        Get
            Return _GridFilter
        End Get
        Set(value As String)
            _GridFilter = value
        End Set
    End Property

    ''' <summary>
    ''' 1 active, 0 inactive, -1 no filter; the default 1 makes articles and services start with
    ''' only active rows.
    ''' </summary>
    Private _IsActive As Integer = 1
    Public Property IsActive As Integer
        Get
            Return _IsActive
        End Get
        Set(value As Integer)
            _IsActive = value
            FilterArtikli()
            NotifyPropertyChanged("IsActive")
        End Set
    End Property

    Sub New(m_VrstaArtikal As Class1.VrstaArtikla)
        _VrstaArtikal = m_VrstaArtikal
        ' Initialize must create the schema before PopuniArtikle fills it by column name.
        Initialize()
        PopuniArtikle()
        ' For norm records the field, not the property, is set to -1, so no filter runs yet and no
        ' Aktivan clause is ever built for a table that has no Aktivan column. PopuniSatelite is
        ' skipped because that kind has no lookup tables to fill.
        If _VrstaArtikal = Class1.VrstaArtikla.Normativ Then
            _IsActive = -1
        Else
            PopuniSatelite()
        End If
        ' Sets the starting GridFilter, for example "Aktivan = 1" for articles with no other
        ' filters.
        FilterArtikli()
    End Sub

    ''' <summary>
    ''' Reloads all rows of the current kind, discarding unsaved edits and IsChanged marks. New
    ''' prices start equal to the stored ones and Postotak at 0; IsChanged is not selected and takes
    ''' its default 0. On error a message box shows it and the table keeps whatever rows were added
    ''' before the failure.
    ''' </summary>
    Public Sub PopuniArtikle()
        Using cn As New Data.SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                Me.IsChanged = False
                TablicaArtikli.Rows.Clear()
                cn.Open()
                Dim sSql As String = String.Empty
                Select Case _VrstaArtikal
                    Case Class1.VrstaArtikla.Artikal
                        ' LEFT JOINs keep articles without a supplier, group or warehouse; their
                        ' missing IDs and names arrive as DBNull, which these columns accept.
                        sSql = "SELECT   A.ID,
                                           A.Sifra,
                                           A.Naziv,
                                           A.Cijena,
                                           A.MaloprodajnaCijena,
                                           A.Cijena AS NovaCijena,
                                           A.MaloprodajnaCijena AS NovaMaloprodajnaCijena,
                                           0 AS Postotak,
                                           G.ID AS IDGrupa,
                                           A.Dodatno,
                                           A.Kataloski,
                                           P.ID AS IDDobavljac,
                                           S.ID AS IDSkladiste,
                                           A.Kolicina,
                                           A.Aktivan,
                                           G.Naziv AS GrupaName,
                                           P.Naziv AS DobavljacName
                                      FROM Artikli A
                                           LEFT JOIN
                                           Partneri P ON A.IDDobavljac = P.ID
                                           LEFT JOIN
                                           Grupe G ON A.Grupa = G.ID
                                           LEFT JOIN
                                           Skladista S ON A.IDSkladiste = S.ID"

                    Case Class1.VrstaArtikla.Usluga
                        sSql = "SELECT   U.ID,
                                           U.Sifra,
                                           U.Naziv,
                                           U.Cijena,
                                           U.MaloprodajnaCijena,
                                           U.Cijena AS NovaCijena,
                                           U.MaloprodajnaCijena AS NovaMaloprodajnaCijena,
                                           0 AS Postotak,                              
                                           G.ID AS IDGrupa,
                                           U.Dodatno,
                                           U.Kataloski,
                                           U.Aktivan,                                           
                                           G.Naziv AS GrupaName
                                      FROM Usluge U
                                           LEFT JOIN
                                           Grupe G ON U.Grupa = G.ID"

                    Case Class1.VrstaArtikla.Normativ
                        sSql = "SELECT ID,
                                       Sifra,
                                       Naziv,
                                       Cijena,
                                       MaloprodajnaCijena,
                                       Cijena AS NovaCijena,
                                       MaloprodajnaCijena AS NovaMaloprodajnaCijena,
                                       0 AS Postotak
                                  FROM NormativPravi"

                End Select

                Dim cm As New Data.SQLite.SQLiteCommand(sSql, cn)
                Dim dr As Data.SQLite.SQLiteDataReader = cm.ExecuteReader
                With dr
                    Do While .Read
                        Dim dataRow As DataRow = _TablicaArtikli.NewRow
                        For i = 0 To dr.FieldCount - 1
                            ' Copies by column name, so every alias in the SELECT must exist in
                            ' the schema built by Initialize for the same kind.
                            dataRow(dr.GetName(i)) = dr(i)
                        Next
                        _TablicaArtikli.Rows.Add(dataRow)
                    Loop
                End With
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                cn.Close()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Returns True only when every selected row was written; False when nothing matched or any
    ''' statement failed.
    ''' </summary>
    Public Function SpremiPromjene() As Boolean
        Dim fRet As Boolean
        Dim sFilter As String = "IsChanged = 1"
        ' Example: GridFilter "IDGrupa = 3 AND Aktivan = 1" gives "IsChanged = 1 AND IDGrupa = 3
        ' AND Aktivan = 1", so edited rows hidden by the current filter are not saved.
        If _GridFilter.Length > 0 Then sFilter = sFilter & " AND " & _GridFilter
        Dim dRow() As DataRow = _TablicaArtikli.Select(sFilter)
        ' With nothing to save, the user is warned and the method returns before any connection is
        ' opened.
        If dRow.Length = 0 Then
            MsgBox("Nema promjena za spremanje")
            Return False
        End If
        Using cn As New Data.SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                cn.Open()
                ' One header per save call, stamped with the current time and the kind as its
                ' integer value; last_insert_rowid returns its ID, which is then written into
                ' every history row.
                Dim sSz As String = "INSERT INTO PromCijena (Datum, Vrsta) VALUES (DATETIME('now'), " & CInt(_VrstaArtikal).ToString & ");
                                        SELECT last_insert_rowid();"
                Dim cmZaglavlje As New Data.SQLite.SQLiteCommand(sSz, cn)
                Dim lIDPromCijena As Integer = CInt(cmZaglavlje.ExecuteScalar)
                Select Case _VrstaArtikal
                    Case Class1.VrstaArtikla.Artikal
                        sSz = "UPDATE Artikli SET Cijena = @NovaCijena, MaloprodajnaCijena = @NovaMaloprodajnaCijena WHERE ID = @ID"
                    Case Class1.VrstaArtikla.Usluga
                        sSz = "UPDATE Usluge SET Cijena = @NovaCijena, MaloprodajnaCijena = @NovaMaloprodajnaCijena WHERE ID = @ID"
                    Case Class1.VrstaArtikla.Normativ
                        sSz = "UPDATE NormativPravi SET Cijena = @NovaCijena, MaloprodajnaCijena = @NovaMaloprodajnaCijena WHERE ID = @ID"
                End Select
                sSz = sSz & ";INSERT INTO PromCijenaArtikli (IDPromCijena, IDStavka, StaraCijena, NovaCijena, StaraCijenaMaloprodaja, NovaCijenaMaloprodaja) VALUES (" &
                    lIDPromCijena.ToString & ", @ID, @StaraCijena, @NovaCijena, @StaraMaloprodajnaCijena, @NovaMaloprodajnaCijena)"

                ' The header command is reused: parameters are added once and the text is replaced
                ' by the UPDATE;INSERT batch. Each ExecuteNonQuery thus updates one item's prices
                ' and logs old and new values together, @NovaCijena and @NovaMaloprodajnaCijena
                ' feeding both statements.
                With cmZaglavlje
                    .Parameters.Add("@ID", DbType.Int32)
                    .Parameters.Add("@StaraCijena", DbType.Decimal)
                    .Parameters.Add("@StaraMaloprodajnaCijena", DbType.Decimal)
                    .Parameters.Add("@NovaCijena", DbType.Decimal)
                    .Parameters.Add("@NovaMaloprodajnaCijena", DbType.Decimal)
                    .CommandText = sSz
                    For Each dr As DataRow In dRow
                        .Parameters("@ID").Value = dr("ID")
                        .Parameters("@StaraCijena").Value = dr("Cijena")
                        .Parameters("@StaraMaloprodajnaCijena").Value = dr("MaloprodajnaCijena")
                        .Parameters("@NovaCijena").Value = dr("NovaCijena")
                        .Parameters("@NovaMaloprodajnaCijena").Value = dr("NovaMaloprodajnaCijena")
                        .ExecuteNonQuery()
                        ' Marking the row 2 and copying the new prices into the stored ones keeps
                        ' the row out of the next "IsChanged = 1" select and makes a later save
                        ' record the right old price. No explicit transaction wraps the loop, so
                        ' rows executed before a failure stay written and marked 2 while fRet
                        ' becomes False.
                        dr("IsChanged") = 2
                        dr("Cijena") = dr("NovaCijena")
                        dr("MaloprodajnaCijena") = dr("NovaMaloprodajnaCijena")
                    Next
                End With
                fRet = True
            Catch ex As Exception
                ' The full exception goes to the log; the user sees only its message.
                bLogger.Error(ex.ToString)
                MsgBox(ex.Message)
                fRet = False
            Finally
                cn.Close()
            End Try
        End Using
        ' Runs only after a fully successful save. It collects every row marked 2, including rows
        ' saved by earlier calls since the last reload, and passes their IDs through
        ' DajIndexiSqlIn to the kGlavna routine for the kind; Case Else covers norm records.
        If fRet = True Then
            Dim aSpremljeni() As Integer = (From x As DataRow In _TablicaArtikli.Rows
                                             Where x("IsChanged").ToString = "2"
                                             Select CInt(x("ID"))).ToArray
            If aSpremljeni.Length > 0 Then
                Dim sIn As String = DajIndexiSqlIn(aSpremljeni)
                Select Case _VrstaArtikal
                    Case Class1.VrstaArtikla.Artikal
                        kGlavna.MrezaPopuniArtikle(-1, sIn)
                    Case Class1.VrstaArtikla.Usluga
                        kGlavna.MrezaPopuniUsluge(-1, sIn)
                    Case Else
                        kGlavna.MrezaPopuniNormative(-1, sIn)
                End Select
            End If
        End If

        Return fRet
    End Function



    ''' <summary>
    ''' Builds GridFilter by ANDing one clause per active filter, where -1 or empty search text
    ''' leaves a clause out. Example: IDGrupa 3, IDDobavljac -1, IDSkladiste -1, IsActive 1,
    ''' FilterString "ab" gives "IDGrupa = 3 AND Aktivan = 1 AND (Naziv LIKE '%ab%' OR Sifra LIKE
    ''' '%ab%')". With every filter off the result is empty. Table rows are untouched; listeners
    ''' apply the expression.
    ''' </summary>
    Private Function FilterArtikli() As Byte
        Dim sFilter As String = String.Empty

        If _IDGrupa > -1 Then
            sFilter = "IDGrupa = " & _IDGrupa
        End If

        If _IDDobavljac > -1 Then
            ' AND is added only when a clause already exists, so the expression never starts with
            ' it.
            If sFilter.Length > 0 Then sFilter = sFilter & " AND "
            sFilter = sFilter & "IDDobavljac = " & _IDDobavljac
        End If

        If _IDSkladiste > -1 Then
            If sFilter.Length > 0 Then sFilter = sFilter & " AND "
            sFilter = sFilter & "IDSkladiste = " & _IDSkladiste
        End If

        If _IsActive > -1 Then
            If sFilter.Length > 0 Then sFilter = sFilter & " AND "
            sFilter = sFilter & "Aktivan = " & _IsActive
        End If

        If _FilterString.Length > 0 Then
            If sFilter.Length > 0 Then sFilter = sFilter & " AND "
            ' Single quotes are doubled to fit the DataTable expression literal, so "O'Neil"
            ' becomes 'O''Neil'. Brackets and wildcards are wrapped in brackets to match literally.
            sFilter = sFilter & "(Naziv LIKE '%" & PripremiLike(_FilterString) & "%' OR Sifra LIKE '%" & PripremiLike(_FilterString) & "%')"
        End If

        _GridFilter = sFilter

        RaiseEvent FilterPromijenjen()

    End Function

    ''' <summary>
    ''' Raised on every GridFilter rebuild, including once during construction, before any handler
    ''' can be attached.
    ''' </summary>
    Public Event FilterPromijenjen()

    ''' <summary>
    ''' Creates the item table: price columns common to all kinds, group and activity columns for
    ''' articles and services, and supplier, warehouse and stock columns only for articles. These
    ''' names must match the SELECT aliases in PopuniArtikle and the clauses in FilterArtikli.
    ''' </summary>
    Private Function Initialize() As Byte
        _TablicaArtikli = New DataTable("Artikli")
        With _TablicaArtikli.Columns
            .Add("ID", GetType(Integer))
            .Add("Sifra", GetType(String))
            .Add("Naziv", GetType(String))
            .Add("Cijena", GetType(Decimal))
            .Add("MaloprodajnaCijena", GetType(Decimal))
            .Add("NovaCijena", GetType(Decimal))
            .Add("NovaMaloprodajnaCijena", GetType(Decimal))
            .Add("Postotak", GetType(Decimal))

            Select Case _VrstaArtikal
                Case Class1.VrstaArtikla.Artikal
                    .Add("IDGrupa", GetType(Integer))
                    .Add("Dodatno", GetType(String))
                    .Add("Kataloski", GetType(String))
                    .Add("IDDobavljac", GetType(Integer))
                    .Add("IDSkladiste", GetType(Integer))
                    .Add("Kolicina", GetType(Decimal))
                    .Add("Aktivan", GetType(Integer))
                    .Add("GrupaName", GetType(String))
                    .Add("DobavljacName", GetType(String))

                Case Class1.VrstaArtikla.Usluga
                    .Add("IDGrupa", GetType(Integer))
                    .Add("Dodatno", GetType(String))
                    .Add("Kataloski", GetType(String))
                    .Add("Aktivan", GetType(Integer))
                    .Add("GrupaName", GetType(String))

                Case Class1.VrstaArtikla.Normativ

            End Select
            ' A default of 0 with no DBNull allowed gives every loaded row a value that compares
            ' cleanly in the "IsChanged = 1" filter.
            .Add("IsChanged", GetType(Integer))
            .Item("IsChanged").DefaultValue = 0
            .Item("IsChanged").AllowDBNull = False
        End With

        ' Lookup tables are seeded with a -1 "all" row; PopuniSatelite appends database rows after
        ' it. Norm records get none of these tables.
        Select Case _VrstaArtikal
            Case Class1.VrstaArtikla.Artikal
                _TablicaGrupe = New DataTable("Grupe")
                With _TablicaGrupe.Columns
                    .Add("ID", GetType(Integer))
                    .Add("Naziv", GetType(String))
                End With
                _TablicaGrupe.Rows.Add(New Object() {-1, "Sve grupe"})

                _TablicaAktivnost = New DataTable("Aktivnost")
                With _TablicaAktivnost.Columns
                    .Add("ID", GetType(Integer))
                    .Add("Naziv", GetType(String))
                End With
                _TablicaAktivnost.Rows.Add(New Object() {-1, "Svi artikli"})
                _TablicaAktivnost.Rows.Add(New Object() {1, "Aktivni artikli"})
                _TablicaAktivnost.Rows.Add(New Object() {0, "Neaktivni artikli"})

                _TablicaDobavljaci = New DataTable("Dobavljaci")
                With _TablicaDobavljaci.Columns
                    .Add("ID", GetType(Integer))
                    .Add("Naziv", GetType(String))
                End With
                _TablicaDobavljaci.Rows.Add(New Object() {-1, "Svi dobavljači"})

                _TablicaSkladiste = New DataTable("Skladiste")
                With _TablicaSkladiste.Columns
                    .Add("ID", GetType(Integer))
                    .Add("Naziv", GetType(String))
                End With
                _TablicaSkladiste.Rows.Add(New Object() {-1, "Sva skladišta"})


            Case Class1.VrstaArtikla.Usluga
                _TablicaGrupe = New DataTable("Grupe")
                With _TablicaGrupe.Columns
                    .Add("ID", GetType(Integer))
                    .Add("Naziv", GetType(String))
                End With
                _TablicaGrupe.Rows.Add(New Object() {-1, "Sve grupe"})

                _TablicaAktivnost = New DataTable("Aktivnost")
                With _TablicaAktivnost.Columns
                    .Add("ID", GetType(Integer))
                    .Add("Naziv", GetType(String))
                End With
                _TablicaAktivnost.Rows.Add(New Object() {-1, "Sve usluge"})
                _TablicaAktivnost.Rows.Add(New Object() {1, "Aktivne usluge"})
                _TablicaAktivnost.Rows.Add(New Object() {0, "Neaktivne usluge"})

        End Select
    End Function

    ''' <summary>
    ''' Fills lookup tables with only the groups, suppliers and warehouses used by at least one
    ''' item; groups and suppliers are sorted by name, warehouses are not. Groups come from Usluge
    ''' for services and from Artikli otherwise; suppliers and warehouses load only for articles.
    ''' One command is reused by swapping CommandText, each reader closed before the next opens.
    ''' Errors are shown and logged, and lists already filled are kept.
    ''' </summary>
    Private Sub PopuniSatelite()
        Using cn As New Data.SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                cn.Open()
                Dim sSql As String = "SELECT ID, Naziv FROM Grupe WHERE ID IN (SELECT Grupa FROM Artikli GROUP BY Grupa) ORDER BY Naziv"
                If _VrstaArtikal = Class1.VrstaArtikla.Usluga Then sSql = "SELECT ID, Naziv FROM Grupe WHERE ID IN (SELECT Grupa FROM Usluge GROUP BY Grupa) ORDER BY Naziv"
                Dim cm As New Data.SQLite.SQLiteCommand(sSql, cn)

                Dim dr As Data.SQLite.SQLiteDataReader = cm.ExecuteReader
                _TablicaGrupe.Load(dr)
                dr.Close()

                If _VrstaArtikal = Class1.VrstaArtikla.Artikal Then
                    sSql = "SELECT ID, Naziv FROM Partneri WHERE ID IN (SELECT IDDobavljac FROM Artikli GROUP BY IDDobavljac) ORDER BY Naziv"
                    cm.CommandText = sSql
                    dr = cm.ExecuteReader
                    _TablicaDobavljaci.Load(dr)
                    dr.Close()

                    sSql = "SELECT ID, Naziv FROM Skladista WHERE ID IN (SELECT IDSkladiste FROM Artikli GROUP BY IDSkladiste)"
                    cm.CommandText = sSql
                    dr = cm.ExecuteReader
                    _TablicaSkladiste.Load(dr)
                    dr.Close()
                End If


            Catch ex As Exception
                MsgBox(ex.Message)
                bLogger.Error(ex.ToString)
            Finally
                cn.Close()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' The name passed must match the property's name exactly, or bound controls will not refresh
    ''' that property.
    ''' </summary>
    Private Sub NotifyPropertyChanged(info As String)
        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(info))
    End Sub

End Class
