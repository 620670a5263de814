' Holds in-memory copies of articles, services and norms with their prices in KN and EUR, lets a
' form filter and edit them, and writes changed prices back to a SQLite database. The constructor
' creates the DataTables and fills them from one multi-statement query, deriving each EUR column
' by dividing the KN price by 7.5345 and rounding to two decimals. Dozens of filter properties
' only store a value and raise SkladisteFilter, UslugeFilter or NormativiFilter. The Filtriraj
' functions turn the current values into row-filter expressions. The Edit properties keep the four
' price fields of the selected row in step through the Racunaj methods, while rows flagged
' Editiran = 1 are counted for CanSaveChanges and saved by the Spremi methods. Option Compare Text
' makes the string equality tests in this file use text comparison instead of binary comparison.
Option Compare Text
Imports System.ComponentModel
Imports System.Data.SQLite
Imports Tipovi.Class1

''' <summary>
''' PropertyChanged is raised only by the setters that call NotifyPropertyChanged: CanSaveChanges,
''' the five tables Skladiste, Usluge, Normativi, NormativiArtikli and Dobavljaci, RobaMaloprodaja,
''' and the twelve Edit price properties. The filter properties report through their own events
''' instead, so a binding on one of them is not refreshed by PropertyChanged.
''' </summary>
Public Class EuroConversion
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Groups only the Skladiste, Usluge and Normativi tables, which are added at the end of
    ''' InitializeTables. Snapshots written and read through it therefore never include the lookup
    ''' tables or TablaNormativiArtikli.
    ''' </summary>
    Private _mySet As DataSet
#Region "Kontrola promjena"
    ''' <summary>
    ''' Turned on by m_TablaArtikli_RowChanged once at least one row carries Editiran = 1. No method
    ''' in this class sets it back to False, so whoever owns the instance has to reset it.
    ''' </summary>
    Public Property CanSaveChanges As Boolean
        Get
            Return _canSaveChanges
        End Get
        Set(ByVal value As Boolean)
            _canSaveChanges = value
            NotifyPropertyChanged("CanSaveChanges")
        End Set
    End Property
    Private _canSaveChanges As Boolean
    ''' <summary>
    ''' True while PopuniTablice or one of the Spremi methods runs. m_TablaArtikli_RowChanged
    ''' ignores row changes while it is set, so clearing Editiran after a save does not re-evaluate
    ''' CanSaveChanges.
    ''' </summary>
    Private _popunjavamTablice As Boolean
#End Region

#Region "Properties tablice"
    ''' <summary>
    ''' Each of the three lookup tables behind these properties starts with an Id -1 row meaning all
    ''' entries. These setters raise no change notification, so replacing a table here does not
    ''' refresh bound controls.
    ''' </summary>
    Public Property TablaVrstaSkladiste() As DataTable
        Set(ByVal value As DataTable)
            _tablaVrsteSkladiste = value
        End Set
        Get
            Return _tablaVrsteSkladiste
        End Get
    End Property
    Public Property TablaGrupeSkladiste() As DataTable
        Set(ByVal value As DataTable)
            _tablaGrupeSkladiste = value
        End Set
        Get
            Return _tablaGrupeSkladiste
        End Get
    End Property
    Public Property TablaGrupeUsluge() As DataTable
        Set(ByVal value As DataTable)
            _tablaGrupeUsluge = value
        End Set
        Get
            Return _tablaGrupeUsluge
        End Get
    End Property
    ''' <summary>
    ''' Replacing the table raises PropertyChanged so bindings see the new object. The RowChanged
    ''' handler attached in PopuniTablice stays on the table that was there before. UkupnoPromjena
    ''' and the save methods read the backing field, so they do use the new table.
    ''' </summary>
    Public Property TablaSkladiste() As DataTable
        Set(value As DataTable)
            _tablaSkladiste = value
            NotifyPropertyChanged("TablaSkladiste")
        End Set
        Get
            Return _tablaSkladiste
        End Get
    End Property
    Public Property TablaUsluge() As DataTable
        Set(value As DataTable)
            _tablaUsluge = value
            NotifyPropertyChanged("TablaUsluge")
        End Set
        Get
            Return _tablaUsluge
        End Get
    End Property
    Public Property TablaNormativi() As DataTable
        Set(value As DataTable)
            _tablaNormativi = value
            NotifyPropertyChanged("TablaNormativi")
        End Set
        Get
            Return _tablaNormativi
        End Get
    End Property
    Public Property TablaNormativiArtikli() As DataTable
        Set(value As DataTable)
            _tablaNormativiArtikli = value
            NotifyPropertyChanged("TablaNormativiArtikli")
        End Set
        Get
            Return _tablaNormativiArtikli
        End Get
    End Property
    Public Property TablaDobavljaci() As DataTable
        Set(value As DataTable)
            _tablaDobavljaci = value
            NotifyPropertyChanged("TablaDobavljaci")
        End Set
        Get
            Return _tablaDobavljaci
        End Get
    End Property
#End Region
    ''' <summary>
    ''' Backing tables created by InitializeTables. The edit recalculation, the change count, the
    ''' loaders and the save methods all use these fields directly rather than going through the
    ''' properties.
    ''' </summary>
    Private _tablaVrsteSkladiste As DataTable
    Private _tablaGrupeSkladiste As DataTable
    Private _tablaGrupeUsluge As DataTable
    Private _tablaSkladiste As DataTable
    Private _tablaUsluge As DataTable
    Private _tablaNormativi As DataTable
    Private _tablaNormativiArtikli As DataTable
    Private _tablaDobavljaci As DataTable
#Region "Properties ROBA"
#Region "Maloprodaja"
    ''' <summary>
    ''' True when the database holds at least one article whose MaloprodajnaCijena differs from
    ''' Cijena, as counted by one of the last queries in PopuniTablice. Rows where either price is
    ''' NULL are not counted, because SQL's &lt;&gt; yields NULL for them. The value is set only
    ''' while loading.
    ''' </summary>
    Public ReadOnly Property RobaMozeMaloprodaja() As Boolean
        Get
            Return _robaMozeMaloprodaja
        End Get
    End Property
    Private _robaMozeMaloprodaja As Boolean
    ''' <summary>
    ''' Switches the retail price clauses on in FiltrirajSkladiste; while it is False, the Mal
    ''' comparison switches below are stored but left out of the expression. The setter raises
    ''' PropertyChanged and RobaMaloprodajaChanged, but not SkladisteFilter.
    ''' </summary>
    Public Property RobaMaloprodaja() As Boolean
        Get
            Return _robaMaloprodaja
        End Get
        Set(ByVal value As Boolean)
            _robaMaloprodaja = value
            NotifyPropertyChanged("RobaMaloprodaja")
            RaiseEvent RobaMaloprodajaChanged()
        End Set
    End Property
    Private _robaMaloprodaja As Boolean
#End Region

    ''' <summary>
    ''' Every setter in this region stores its value and raises SkladisteFilter, even when the value
    ''' is unchanged. The class never applies a filter itself: a listener has to call
    ''' FiltrirajSkladiste and use the returned expression.
    ''' </summary>
    Public Property RobaAktivni() As Boolean
        Get
            Return _robaAktivni
        End Get
        Set(ByVal value As Boolean)
            _robaAktivni = value
            RaiseEvent SkladisteFilter()
        End Set
    End Property
    Private _robaAktivni As Boolean
    ''' <summary>
    ''' -1 means no restriction. FiltrirajSkladiste adds an IDSkladiste clause only for values above
    ''' -1, which matches the Id -1 row seeded into the warehouse lookup table, so choosing that row
    ''' clears the filter.
    ''' </summary>
    Public Property IDSkladiste() As Integer
        Get
            Return _IDSkladiste
        End Get
        Set(ByVal value As Integer)
            _IDSkladiste = value
            RaiseEvent SkladisteFilter()
        End Set
    End Property
    Private _IDSkladiste As Integer = -1
    ''' <summary>
    ''' Filters on the IDGrupa column of the article table. As with the other Id filters, -1 leaves
    ''' it out of the expression.
    ''' </summary>
    Public Property IDGrupaSkladiste() As Integer
        Get
            Return _IDGrupaSkladiste
        End Get
        Set(ByVal value As Integer)
            _IDGrupaSkladiste = value
            RaiseEvent SkladisteFilter()
        End Set
    End Property
    Private _IDGrupaSkladiste As Integer = -1
    ''' <summary>
    ''' Filters on the IDDobavljac column. A value of -1 matches the Id -1 row of _tablaDobavljaci
    ''' and adds no clause.
    ''' </summary>
    Public Property IDDobavljac() As Integer
        Get
            Return _IDDobavljac
        End Get
        Set(ByVal value As Integer)
            _IDDobavljac = value
            RaiseEvent SkladisteFilter()
        End Set
    End Property
    Private _IDDobavljac As Integer = -1
    Public Property IDDobavljacStari() As Integer
        Get
            Return _IDDobavljacStari
        End Get
        Set(ByVal value As Integer)
            _IDDobavljacStari = value
        End Set
    End Property
    Private _IDDobavljacStari As Integer = -1
    ''' <summary>
    ''' Free text matched with LIKE against Naziv, Sifra, Kataloski and Dodatno; an empty string
    ''' adds nothing. It must not be Nothing, because FiltrirajSkladiste reads its Length.
    ''' </summary>
    Public Property FilterStringSkladiste() As String
        Get
            Return _filterStringSkladiste
        End Get
        Set(ByVal value As String)
            _filterStringSkladiste = value
            RaiseEvent SkladisteFilter()
        End Set
    End Property
    Private _filterStringSkladiste As String = String.Empty
    ''' <summary>
    ''' Each comparison is a Boolean switch paired with a Decimal threshold. The switch decides
    ''' whether a clause is written and the Decimal supplies its value, so changing a threshold
    ''' while its switch is off does not change the expression. Greater, smaller and equal switches
    ''' can be on together and are joined with AND, so &gt; 10 together with &lt; 5 selects no rows.
    ''' </summary>
    Public Property RobaCijenaVeca() As Boolean
        Get
            Return _robaCijenaVeca
        End Get
        Set(ByVal value As Boolean)
            _robaCijenaVeca = value
            RaiseEvent SkladisteFilter()
        End Set
    End Property
    Private _robaCijenaVeca As Boolean
    Public Property RobaCijenaVecaDecimal() As Decimal
        Get
            Return _robaCijenaVecaDecimal
        End Get
        Set(ByVal value As Decimal)
            _robaCijenaVecaDecimal = value
            RaiseEvent SkladisteFilter()
        End Set
    End Property
    Private _robaCijenaVecaDecimal As Decimal
    Public Property RobaCijenaManja() As Boolean
        Get
            Return _robaCijenaManja
        End Get
        Set(ByVal value As Boolean)
            _robaCijenaManja = value
            RaiseEvent SkladisteFilter()
        End Set
    End Property
    Private _robaCijenaManja As Boolean
    Public Property RobaCijenaManjaDecimal() As Decimal
        Get
            Return _robaCijenaManjaDecimal
        End Get
        Set(ByVal value As Decimal)
            _robaCijenaManjaDecimal = value
            RaiseEvent SkladisteFilter()
        End Set
    End Property
    Private _robaCijenaManjaDecimal As Decimal
    Public Property RobaCijenaJednaka() As Boolean
        Get
            Return _robaCijenaJednaka
        End Get
        Set(ByVal value As Boolean)
            _robaCijenaJednaka = value
            RaiseEvent SkladisteFilter()
        End Set
    End Property
    Private _robaCijenaJednaka As Boolean
    Public Property RobaCijenaJednakaDecimal() As Decimal
        Get
            Return _robaCijenaJednakaDecimal
        End Get
        Set(ByVal value As Decimal)
            _robaCijenaJednakaDecimal = value
            RaiseEvent SkladisteFilter()
        End Set
    End Property
    Private _robaCijenaJednakaDecimal As Decimal
    ''' <summary>
    ''' The Eur switches compare against CijenaEUR, the column computed on load from CijenaKN. Their
    ''' thresholds are therefore euro amounts, and the stored values are rounded to cents.
    ''' </summary>
    Public Property RobaEurCijenaVeca() As Boolean
        Get
            Return _robaCijenaEurVeca
        End Get
        Set(ByVal value As Boolean)
            _robaCijenaEurVeca = value
            RaiseEvent SkladisteFilter()
        End Set
    End Property
    Private _robaCijenaEurVeca As Boolean
    Public Property RobaEurCijenaVecaDecimal() As Decimal
        Get
            Return _robaCijenaEurVecaDecimal
        End Get
        Set(ByVal value As Decimal)
            _robaCijenaEurVecaDecimal = value
            RaiseEvent SkladisteFilter()
        End Set
    End Property
    Private _robaCijenaEurVecaDecimal As Decimal
    Public Property RobaEurCijenaManja() As Boolean
        Get
            Return _robaCijenaEurManja
        End Get
        Set(ByVal value As Boolean)
            _robaCijenaEurManja = value
            RaiseEvent SkladisteFilter()
        End Set
    End Property
    Private _robaCijenaEurManja As Boolean
    Public Property RobaEurCijenaManjaDecimal() As Decimal
        Get
            Return _robaCijenaEurManjaDecimal
        End Get
        Set(ByVal value As Decimal)
            _robaCijenaEurManjaDecimal = value
            RaiseEvent SkladisteFilter()
        End Set
    End Property
    Private _robaCijenaEurManjaDecimal As Decimal
    Public Property RobaEurCijenaJednaka() As Boolean
        Get
            Return _robaCijenaEurJednaka
        End Get
        Set(ByVal value As Boolean)
            _robaCijenaEurJednaka = value
            RaiseEvent SkladisteFilter()
        End Set
    End Property
    Private _robaCijenaEurJednaka As Boolean
    Public Property RobaEurCijenaJednakaDecimal() As Decimal
        Get
            Return _robaCijenaEurJednakaDecimal
        End Get
        Set(ByVal value As Decimal)
            _robaCijenaEurJednakaDecimal = value
            RaiseEvent SkladisteFilter()
        End Set
    End Property
    Private _robaCijenaEurJednakaDecimal As Decimal
    ''' <summary>
    ''' The Mal switches target MaloprodajnaCijenaKN and are written into the filter only while
    ''' RobaMaloprodaja is True.
    ''' </summary>
    Public Property RobaMalCijenaVeca() As Boolean
        Get
            Return _robaCijenaMalVeca
        End Get
        Set(ByVal value As Boolean)
            _robaCijenaMalVeca = value
            RaiseEvent SkladisteFilter()
        End Set
    End Property
    Private _robaCijenaMalVeca As Boolean
    Public Property RobaMalCijenaVecaDecimal() As Decimal
        Get
            Return _robaCijenaMalVecaDecimal
        End Get
        Set(ByVal value As Decimal)
            _robaCijenaMalVecaDecimal = value
            RaiseEvent SkladisteFilter()
        End Set
    End Property
    Private _robaCijenaMalVecaDecimal As Decimal
    Public Property RobaMalCijenaManja() As Boolean
        Get
            Return _robaCijenaMalManja
        End Get
        Set(ByVal value As Boolean)
            _robaCijenaMalManja = value
            RaiseEvent SkladisteFilter()
        End Set
    End Property
    Private _robaCijenaMalManja As Boolean
    Public Property RobaMalCijenaManjaDecimal() As Decimal
        Get
            Return _robaCijenaMalManjaDecimal
        End Get
        Set(ByVal value As Decimal)
            _robaCijenaMalManjaDecimal = value
            RaiseEvent SkladisteFilter()
        End Set
    End Property
    Private _robaCijenaMalManjaDecimal As Decimal
    Public Property RobaMalCijenaJednaka() As Boolean
        Get
            Return _robaCijenaMalJednaka
        End Get
        Set(ByVal value As Boolean)
            _robaCijenaMalJednaka = value
            RaiseEvent SkladisteFilter()
        End Set
    End Property
    Private _robaCijenaMalJednaka As Boolean
    Public Property RobaMalCijenaJednakaDecimal() As Decimal
        Get
            Return _robaCijenaMalJednakaDecimal
        End Get
        Set(ByVal value As Decimal)
            _robaCijenaMalJednakaDecimal = value
            RaiseEvent SkladisteFilter()
        End Set
    End Property
    Private _robaCijenaMalJednakaDecimal As Decimal
    ''' <summary>
    ''' These compare against MaloprodajnaCijenaEUR. On load, that column falls back to CijenaEUR
    ''' when the retail KN price is empty, so for such rows these clauses test the regular euro
    ''' price.
    ''' </summary>
    Public Property RobaEurMalCijenaVeca() As Boolean
        Get
            Return _robaCijenaEurMalVeca
        End Get
        Set(ByVal value As Boolean)
            _robaCijenaEurMalVeca = value
            RaiseEvent SkladisteFilter()
        End Set
    End Property
    Private _robaCijenaEurMalVeca As Boolean
    Public Property RobaEurMalCijenaVecaDecimal() As Decimal
        Get
            Return _robaCijenaEurMalVecaDecimal
        End Get
        Set(ByVal value As Decimal)
            _robaCijenaEurMalVecaDecimal = value
            RaiseEvent SkladisteFilter()
        End Set
    End Property
    Private _robaCijenaEurMalVecaDecimal As Decimal
    Public Property RobaEurMalCijenaManja() As Boolean
        Get
            Return _robaCijenaEurMalManja
        End Get
        Set(ByVal value As Boolean)
            _robaCijenaEurMalManja = value
            RaiseEvent SkladisteFilter()
        End Set
    End Property
    Private _robaCijenaEurMalManja As Boolean
    Public Property RobaEurMalCijenaManjaDecimal() As Decimal
        Get
            Return _robaCijenaEurMalManjaDecimal
        End Get
        Set(ByVal value As Decimal)
            _robaCijenaEurMalManjaDecimal = value
            RaiseEvent SkladisteFilter()
        End Set
    End Property
    Private _robaCijenaEurMalManjaDecimal As Decimal
    Public Property RobaEurMalCijenaJednaka() As Boolean
        Get
            Return _robaCijenaEurMalJednaka
        End Get
        Set(ByVal value As Boolean)
            _robaCijenaEurMalJednaka = value
            RaiseEvent SkladisteFilter()
        End Set
    End Property
    Private _robaCijenaEurMalJednaka As Boolean
    Public Property RobaEurMalCijenaJednakaDecimal() As Decimal
        Get
            Return _robaCijenaEurMalJednakaDecimal
        End Get
        Set(ByVal value As Decimal)
            _robaCijenaEurMalJednakaDecimal = value
            RaiseEvent SkladisteFilter()
        End Set
    End Property
    Private _robaCijenaEurMalJednakaDecimal As Decimal
    ''' <summary>
    ''' Quantity filters exist only for articles. They are appended after the price clauses and are
    ''' written whatever the value of RobaMaloprodaja.
    ''' </summary>
    Public Property KolicinaVeca() As Boolean
        Get
            Return _kolicinaVeca
        End Get
        Set(ByVal value As Boolean)
            _kolicinaVeca = value
            RaiseEvent SkladisteFilter()
        End Set
    End Property
    Private _kolicinaVeca As Boolean
    Public Property KolicinaVecaDecimal() As Decimal
        Get
            Return _kolicinaVecaDecimal
        End Get
        Set(ByVal value As Decimal)
            _kolicinaVecaDecimal = value
            RaiseEvent SkladisteFilter()
        End Set
    End Property
    Private _kolicinaVecaDecimal As Decimal
    Public Property KolicinaManja() As Boolean
        Get
            Return _kolicinaManja
        End Get
        Set(ByVal value As Boolean)
            _kolicinaManja = value
            RaiseEvent SkladisteFilter()
        End Set
    End Property
    Private _kolicinaManja As Boolean
    Public Property KolicinaManjaDecimal As Decimal
        Get
            Return _kolicinaManjaDecimal
        End Get
        Set(ByVal value As Decimal)
            _kolicinaManjaDecimal = value
            RaiseEvent SkladisteFilter()
        End Set
    End Property
    Private _kolicinaManjaDecimal As Decimal
    Public Property KolicinaJednaka() As Boolean
        Get
            Return _kolicinaJednaka
        End Get
        Set(ByVal value As Boolean)
            _kolicinaJednaka = value
            RaiseEvent SkladisteFilter()
        End Set
    End Property
    Private _kolicinaJednaka As Boolean
    Public Property KolicinaJednakaDecimal() As Decimal
        Get
            Return _kolicinaJednakaDecimal
        End Get
        Set(ByVal value As Decimal)
            _kolicinaJednakaDecimal = value
            RaiseEvent SkladisteFilter()
        End Set
    End Property
    Private _kolicinaJednakaDecimal As Decimal
#End Region
#Region "Properties USLUGE"
#Region "Maloprodaja"
    Public ReadOnly Property UslugeMozeMaloprodaja() As Boolean
        Get
            Return _uslugeMaloprodaja
        End Get
    End Property
    ''' <summary>
    ''' Gates the retail clauses in FiltrirajUsluge. Its setter raises UslugeMaloprodajaChanged
    ''' only, with neither PropertyChanged nor UslugeFilter.
    ''' </summary>
    Public Property UslugeMaloprodaja() As Boolean
        Get
            Return _uslugeMaloprodaja
        End Get
        Set(value As Boolean)
            _uslugeMaloprodaja = value
            RaiseEvent UslugeMaloprodajaChanged()
        End Set
    End Property
    Private _uslugeMaloprodaja As Boolean
    Private _uslugeMozeMaloprodaja As Boolean
#End Region
    Public Property UslugeAktivni() As Boolean
        Get
            Return _uslugeAktivni
        End Get
        Set(value As Boolean)
            _uslugeAktivni = value
            RaiseEvent SkladisteFilter()
        End Set
    End Property
    Private _uslugeAktivni As Boolean
    ''' <summary>
    ''' Matched against Sifra, Naziv, Dodatno and Kataloski of the services table. It must not be
    ''' Nothing, for the same reason as FilterStringSkladiste.
    ''' </summary>
    Public Property FilterStringUsluge() As String
        Get
            Return _filterStringUsluge
        End Get
        Set(value As String)
            _filterStringUsluge = value
            RaiseEvent UslugeFilter()
        End Set
    End Property
    Private _filterStringUsluge As String = String.Empty
    ''' <summary>
    ''' -1 means all groups. FiltrirajUsluge starts with this clause, so with -1 the expression
    ''' begins with whichever price clause is switched on next.
    ''' </summary>
    Public Property IDGrupaUsluge() As Integer
        Get
            Return _IDGrupaUsluge
        End Get
        Set(value As Integer)
            _IDGrupaUsluge = value
            RaiseEvent UslugeFilter()
        End Set
    End Property
    Private _IDGrupaUsluge As Integer = -1
    ''' <summary>
    ''' Every service filter setter raises UslugeFilter unconditionally. The thresholds work like
    ''' the article ones, and the Mal and EurMal switches are honoured only while UslugeMaloprodaja
    ''' is True.
    ''' </summary>
    Public Property UslugeCijenaVeca() As Boolean
        Get
            Return _cijenaUslVeca
        End Get
        Set(value As Boolean)
            _cijenaUslVeca = value
            RaiseEvent UslugeFilter()
        End Set
    End Property
    Private _cijenaUslVeca As Boolean
    Public Property UslugeCijenaVecaDecimal() As Decimal
        Get
            Return _cijenaUslVecaDecimal
        End Get
        Set(value As Decimal)
            _cijenaUslVecaDecimal = value
            RaiseEvent UslugeFilter()
        End Set
    End Property
    Private _cijenaUslVecaDecimal As Decimal
    Public Property UslugeCijenaManja() As Boolean
        Get
            Return _cijenaUslManja
        End Get
        Set(value As Boolean)
            _cijenaUslManja = value
            RaiseEvent UslugeFilter()
        End Set
    End Property
    Private _cijenaUslManja As Boolean
    Public Property UslugeCijenaManjaDecimal() As Decimal
        Get
            Return _cijenaUslManjaDecimal
        End Get
        Set(value As Decimal)
            _cijenaUslManjaDecimal = value
            RaiseEvent UslugeFilter()
        End Set
    End Property
    Private _cijenaUslManjaDecimal As Decimal
    Public Property UslugeCijenaJednaka() As Boolean
        Get
            Return _cijenaUslJednaka
        End Get
        Set(value As Boolean)
            _cijenaUslJednaka = value
            RaiseEvent UslugeFilter()
        End Set
    End Property
    Private _cijenaUslJednaka As Boolean
    Public Property UslugeCijenaJednakaDecimal() As Decimal
        Get
            Return _cijenaUslJednakaDecimal
        End Get
        Set(value As Decimal)
            _cijenaUslJednakaDecimal = value
            RaiseEvent UslugeFilter()
        End Set
    End Property
    Private _cijenaUslJednakaDecimal As Decimal
    Public Property UslugeMalCijenaVeca() As Boolean
        Get
            Return _cijenaUslMalVeca
        End Get
        Set(value As Boolean)
            _cijenaUslMalVeca = value
            RaiseEvent UslugeFilter()
        End Set
    End Property
    Private _cijenaUslMalVeca As Boolean
    Public Property UslugeMalCijenaVecaDecimal() As Decimal
        Get
            Return _cijenaUslMalVecaDecimal
        End Get
        Set(value As Decimal)
            _cijenaUslMalVecaDecimal = value
            RaiseEvent UslugeFilter()
        End Set
    End Property
    Private _cijenaUslMalVecaDecimal As Decimal
    Public Property UslugeMalCijenaManja() As Boolean
        Get
            Return _cijenaUslMalManja
        End Get
        Set(value As Boolean)
            _cijenaUslMalManja = value
            RaiseEvent UslugeFilter()
        End Set
    End Property
    Private _cijenaUslMalManja As Boolean
    Public Property UslugeMalCijenaManjaDecimal() As Decimal
        Get
            Return _cijenaUslMalManjaDecimal
        End Get
        Set(value As Decimal)
            _cijenaUslMalManjaDecimal = value
            RaiseEvent UslugeFilter()
        End Set
    End Property
    Private _cijenaUslMalManjaDecimal As Decimal
    Public Property UslugeMalCijenaJednaka() As Boolean
        Get
            Return _cijenaUslMalJednaka
        End Get
        Set(value As Boolean)
            _cijenaUslMalJednaka = value
            RaiseEvent UslugeFilter()
        End Set
    End Property
    Private _cijenaUslMalJednaka As Boolean
    Public Property UslugeMalCijenaJednakaDecimal() As Decimal
        Get
            Return _cijenaUslMalJednakaDecimal
        End Get
        Set(value As Decimal)
            _cijenaUslMalJednakaDecimal = value
            RaiseEvent UslugeFilter()
        End Set
    End Property
    Private _cijenaUslMalJednakaDecimal As Decimal
    Public Property UslugeEurCijenaVeca() As Boolean
        Get
            Return _cijenaUslEurVeca
        End Get
        Set(value As Boolean)
            _cijenaUslEurVeca = value
            RaiseEvent UslugeFilter()
        End Set
    End Property
    Private _cijenaUslEurVeca As Boolean
    Public Property UslugeEurCijenaVecaDecimal() As Decimal
        Get
            Return _cijenaUslEurVecaDecimal
        End Get
        Set(value As Decimal)
            _cijenaUslEurVecaDecimal = value
            RaiseEvent UslugeFilter()
        End Set
    End Property
    Private _cijenaUslEurVecaDecimal As Decimal
    Public Property UslugeEurCijenaManja() As Boolean
        Get
            Return _cijenaUslEurManja
        End Get
        Set(value As Boolean)
            _cijenaUslEurManja = value
            RaiseEvent UslugeFilter()
        End Set
    End Property
    Private _cijenaUslEurManja As Boolean
    Public Property UslugeEurCijenaManjaDecimal() As Decimal
        Get
            Return _cijenaUslEurManjaDecimal
        End Get
        Set(value As Decimal)
            _cijenaUslEurManjaDecimal = value
            RaiseEvent UslugeFilter()
        End Set
    End Property
    Private _cijenaUslEurManjaDecimal As Decimal
    Public Property UslugeEurCijenaJednaka() As Boolean
        Get
            Return _cijenaUslEurJednaka
        End Get
        Set(value As Boolean)
            _cijenaUslEurJednaka = value
            RaiseEvent UslugeFilter()
        End Set
    End Property
    Private _cijenaUslEurJednaka As Boolean
    Public Property UslugeEurCijenaJednakaDecimal() As Decimal
        Get
            Return _cijenaUslEurJednakaDecimal
        End Get
        Set(value As Decimal)
            _cijenaUslEurJednakaDecimal = value
            RaiseEvent UslugeFilter()
        End Set
    End Property
    Private _cijenaUslEurJednakaDecimal As Decimal
    Public Property UslugeEurMalCijenaVeca() As Boolean
        Get
            Return _cijenaUslEurMalVeca
        End Get
        Set(value As Boolean)
            _cijenaUslEurMalVeca = value
            RaiseEvent UslugeFilter()
        End Set
    End Property
    Private _cijenaUslEurMalVeca As Boolean
    Public Property UslugeEurMalCijenaVecaDecimal() As Decimal
        Get
            Return _cijenaUslEurMalVecaDecimal
        End Get
        Set(value As Decimal)
            _cijenaUslEurMalVecaDecimal = value
            RaiseEvent UslugeFilter()
        End Set
    End Property
    Private _cijenaUslEurMalVecaDecimal As Decimal
    Public Property UslugeEurMalCijenaManja() As Boolean
        Get
            Return _cijenaUslEurMalManja
        End Get
        Set(value As Boolean)
            _cijenaUslEurMalManja = value
            RaiseEvent UslugeFilter()
        End Set
    End Property
    Private _cijenaUslEurMalManja As Boolean
    Public Property UslugeEurMalCijenaManjaDecimal() As Decimal
        Get
            Return _cijenaUslEurMalManjaDecimal
        End Get
        Set(value As Decimal)
            _cijenaUslEurMalManjaDecimal = value
            RaiseEvent UslugeFilter()
        End Set
    End Property
    Private _cijenaUslEurMalManjaDecimal As Decimal
    Public Property UslugeEurMalCijenaJednaka() As Boolean
        Get
            Return _cijenaUslEurMalJednaka
        End Get
        Set(value As Boolean)
            _cijenaUslEurMalJednaka = value
            RaiseEvent UslugeFilter()
        End Set
    End Property
    Private _cijenaUslEurMalJednaka As Boolean
    Public Property UslugeEurMalCijenaJednakaDecimal() As Decimal
        Get
            Return _cijenaUslEurMalJednakaDecimal
        End Get
        Set(value As Decimal)
            _cijenaUslEurMalJednakaDecimal = value
            RaiseEvent UslugeFilter()
        End Set
    End Property
    Private _cijenaUslEurMalJednakaDecimal As Decimal
#End Region
#Region "Properties NORMATIVI"
#Region "Maloprodaja"
    Public ReadOnly Property NormativiMozeMaloprodaja() As Boolean
        Get
            Return _normativMaloprodaja
        End Get
    End Property
    ''' <summary>
    ''' Gates the retail clauses in FiltrirajNormativi and raises NormativiMaloprodajaChanged when
    ''' set.
    ''' </summary>
    Public Property NormativiMaloprodaja() As Boolean
        Get
            Return _normativMaloprodaja
        End Get
        Set(value As Boolean)
            _normativMaloprodaja = value
            RaiseEvent NormativiMaloprodajaChanged()
        End Set
    End Property
    Private _normativMaloprodaja As Boolean
    Private _normativMozeMaloprodaja As Boolean
#End Region
    ''' <summary>
    ''' Matched only against Sifra and Naziv, the two text columns the Normativi table has. It must
    ''' not be Nothing, because its Length is read while the filter is built.
    ''' </summary>
    Public Property FilterStringNormativi() As String
        Get
            Return _filterStringNormativi
        End Get
        Set(value As String)
            _filterStringNormativi = value
            RaiseEvent NormativiFilter()
        End Set
    End Property
    Private _filterStringNormativi As String = String.Empty
    ''' <summary>
    ''' Norm filter setters raise NormativiFilter. The expression built from them targets the
    ''' CijenaKN, CijenaEUR and retail columns of the Normativi table.
    ''' </summary>
    Public Property NormativiCijenaVeca() As Boolean
        Get
            Return _cijenaNormativiVeca
        End Get
        Set(value As Boolean)
            _cijenaNormativiVeca = value
            RaiseEvent NormativiFilter()
        End Set
    End Property
    Private _cijenaNormativiVeca As Boolean
    Public Property NormativiCijenaVecaDecimal() As Decimal
        Get
            Return _cijenaNormativiVecaDecimal
        End Get
        Set(value As Decimal)
            _cijenaNormativiVecaDecimal = value
            RaiseEvent NormativiFilter()
        End Set
    End Property
    Private _cijenaNormativiVecaDecimal As Decimal
    Public Property NormativiCijenaManja() As Boolean
        Get
            Return _cijenaNormativiManja
        End Get
        Set(value As Boolean)
            _cijenaNormativiManja = value
            RaiseEvent NormativiFilter()
        End Set
    End Property
    Private _cijenaNormativiManja As Boolean
    Public Property NormativiCijenaManjaDecimal() As Decimal
        Get
            Return _cijenaNormativiManjaDecimal
        End Get
        Set(value As Decimal)
            _cijenaNormativiManjaDecimal = value
            RaiseEvent NormativiFilter()
        End Set
    End Property
    Private _cijenaNormativiManjaDecimal As Decimal
    Public Property NormativiCijenaJednaka() As Boolean
        Get
            Return _cijenaNormativiJednaka
        End Get
        Set(value As Boolean)
            _cijenaNormativiJednaka = value
            RaiseEvent NormativiFilter()
        End Set
    End Property
    Private _cijenaNormativiJednaka As Boolean
    Public Property NormativiCijenaJednakaDecimal() As Decimal
        Get
            Return _cijenaNormativiJednakaDecimal
        End Get
        Set(value As Decimal)
            _cijenaNormativiJednakaDecimal = value
            RaiseEvent NormativiFilter()
        End Set
    End Property
    Private _cijenaNormativiJednakaDecimal As Decimal
    Public Property NormativiMalCijenaVeca() As Boolean
        Get
            Return _cijenaNormativiMalVeca
        End Get
        Set(value As Boolean)
            _cijenaNormativiMalVeca = value
            RaiseEvent NormativiFilter()
        End Set
    End Property
    Private _cijenaNormativiMalVeca As Boolean
    Public Property NormativiMalCijenaVecaDecimal() As Decimal
        Get
            Return _cijenaNormativiMalVecaDecimal
        End Get
        Set(value As Decimal)
            _cijenaNormativiMalVecaDecimal = value
            RaiseEvent NormativiFilter()
        End Set
    End Property
    Private _cijenaNormativiMalVecaDecimal As Decimal
    Public Property NormativiMalCijenaManja() As Boolean
        Get
            Return _cijenaNormativiMalManja
        End Get
        Set(value As Boolean)
            _cijenaNormativiMalManja = value
            RaiseEvent NormativiFilter()
        End Set
    End Property
    Private _cijenaNormativiMalManja As Boolean
    Public Property NormativiMalCijenaManjaDecimal() As Decimal
        Get
            Return _cijenaNormativiMalManjaDecimal
        End Get
        Set(value As Decimal)
            _cijenaNormativiMalManjaDecimal = value
            RaiseEvent NormativiFilter()
        End Set
    End Property
    Private _cijenaNormativiMalManjaDecimal As Decimal
    Public Property NormativiMalCijenaJednaka() As Boolean
        Get
            Return _cijenaNormativiMalJednaka
        End Get
        Set(value As Boolean)
            _cijenaNormativiMalJednaka = value
            RaiseEvent NormativiFilter()
        End Set
    End Property
    Private _cijenaNormativiMalJednaka As Boolean
    Public Property NormativiMalCijenaJednakaDecimal() As Decimal
        Get
            Return _cijenaNormativiMalJednakaDecimal
        End Get
        Set(value As Decimal)
            _cijenaNormativiMalJednakaDecimal = value
            RaiseEvent NormativiFilter()
        End Set
    End Property
    Private _cijenaNormativiMalJednakaDecimal As Decimal
    Public Property NormativiEurCijenaVeca() As Boolean
        Get
            Return _cijenaNormativiEurVeca
        End Get
        Set(value As Boolean)
            _cijenaNormativiEurVeca = value
            RaiseEvent NormativiFilter()
        End Set
    End Property
    Private _cijenaNormativiEurVeca As Boolean
    Public Property NormativiEurCijenaVecaDecimal() As Decimal
        Get
            Return _cijenaNormativiEurVecaDecimal
        End Get
        Set(value As Decimal)
            _cijenaNormativiEurVecaDecimal = value
            RaiseEvent NormativiFilter()
        End Set
    End Property
    Private _cijenaNormativiEurVecaDecimal As Decimal
    Public Property NormativiEurCijenaManja() As Boolean
        Get
            Return _cijenaNormativiEurManja
        End Get
        Set(value As Boolean)
            _cijenaNormativiEurManja = value
            RaiseEvent NormativiFilter()
        End Set
    End Property
    Private _cijenaNormativiEurManja As Boolean
    Public Property NormativiEurCijenaManjaDecimal() As Decimal
        Get
            Return _cijenaNormativiEurManjaDecimal
        End Get
        Set(value As Decimal)
            _cijenaNormativiEurManjaDecimal = value
            RaiseEvent NormativiFilter()
        End Set
    End Property
    Private _cijenaNormativiEurManjaDecimal As Decimal
    Public Property NormativiEurCijenaJednaka() As Boolean
        Get
            Return _cijenaNormativiEurJednaka
        End Get
        Set(value As Boolean)
            _cijenaNormativiEurJednaka = value
            RaiseEvent NormativiFilter()
        End Set
    End Property
    Private _cijenaNormativiEurJednaka As Boolean
    Public Property NormativiEurCijenaJednakaDecimal() As Decimal
        Get
            Return _cijenaNormativiEurJednakaDecimal
        End Get
        Set(value As Decimal)
            _cijenaNormativiEurJednakaDecimal = value
            RaiseEvent NormativiFilter()
        End Set
    End Property
    Private _cijenaNormativiEurJednakaDecimal As Decimal
    Public Property NormativiEurMalCijenaVeca() As Boolean
        Get
            Return _cijenaNormativiEurMalVeca
        End Get
        Set(value As Boolean)
            _cijenaNormativiEurMalVeca = value
            RaiseEvent NormativiFilter()
        End Set
    End Property
    Private _cijenaNormativiEurMalVeca As Boolean
    Public Property NormativiEurMalCijenaVecaDecimal() As Decimal
        Get
            Return _cijenaNormativiEurMalVecaDecimal
        End Get
        Set(value As Decimal)
            _cijenaNormativiEurMalVecaDecimal = value
            RaiseEvent NormativiFilter()
        End Set
    End Property
    Private _cijenaNormativiEurMalVecaDecimal As Decimal
    Public Property NormativiEurMalCijenaManja() As Boolean
        Get
            Return _cijenaNormativiEurMalManja
        End Get
        Set(value As Boolean)
            _cijenaNormativiEurMalManja = value
            RaiseEvent NormativiFilter()
        End Set
    End Property
    Private _cijenaNormativiEurMalManja As Boolean
    Public Property NormativiEurMalCijenaManjaDecimal() As Decimal
        Get
            Return _cijenaNormativiEurMalManjaDecimal
        End Get
        Set(value As Decimal)
            _cijenaNormativiEurMalManjaDecimal = value
            RaiseEvent NormativiFilter()
        End Set
    End Property
    Private _cijenaNormativiEurMalManjaDecimal As Decimal
    Public Property NormativiEurMalCijenaJednaka() As Boolean
        Get
            Return _cijenaNormativiEurMalJednaka
        End Get
        Set(value As Boolean)
            _cijenaNormativiEurMalJednaka = value
            RaiseEvent NormativiFilter()
        End Set
    End Property
    Private _cijenaNormativiEurMalJednaka As Boolean
    Public Property NormativiEurMalCijenaJednakaDecimal() As Decimal
        Get
            Return _cijenaNormativiEurMalJednakaDecimal
        End Get
        Set(value As Decimal)
            _cijenaNormativiEurMalJednakaDecimal = value
            RaiseEvent NormativiFilter()
        End Set
    End Property
    Private _cijenaNormativiEurMalJednakaDecimal As Decimal
#End Region


#Region "Edit ROBA"
    ''' <summary>
    ''' Selects which of the four price fields EditRobaRacunaj treats as the source: KN, EUR, MalKN
    ''' or MalEUR. Setting any price field then recomputes the others from that field. With NULA
    ''' nothing is recalculated, so the fields can be filled without conversions running.
    ''' </summary>
    Public Property EditRobaFocus() As EUREditFocus
        Get
            Return _EditFocusRoba
        End Get
        Set(ByVal value As EUREditFocus)
            _EditFocusRoba = value
        End Set
    End Property
    Private _EditFocusRoba As EUREditFocus = 0
    ''' <summary>
    ''' Identifies the Skladiste row the edit fields belong to; EditRobaRacunaj looks it up by Id to
    ''' decide whether the retail prices mirror the regular ones. Setting it also clears
    ''' _EditiramRobu, which would otherwise stay True after a recalculation that ended in an
    ''' exception and would block every later one.
    ''' </summary>
    Public Property EditRobaId() As Integer
        Get
            Return _EditRobaId
        End Get
        Set(ByVal value As Integer)
            _EditRobaId = value
            _EditiramRobu = False
        End Set
    End Property
    Private _EditRobaId As Integer = -1
    ''' <summary>
    ''' Each Edit price setter stores the value, notifies and recalculates, unless a recalculation
    ''' is already running. When EditRobaRacunaj assigns EditRobaEurCijena, that setter sees
    ''' _EditiramRobu True and only notifies, instead of converting back to KN and looping.
    ''' </summary>
    Public Property EditRobaCijena() As Decimal?
        Get
            Return _EditRobaCijena
        End Get
        Set(value As Decimal?)
            _EditRobaCijena = value
            NotifyPropertyChanged("EditRobaCijena")
            If Not _EditiramRobu Then
                EditRobaRacunaj()
            End If
        End Set
    End Property
    Private _EditRobaCijena As Decimal?
    Public Property EditRobaEurCijena() As Decimal?
        Get
            Return _EditRobaEurCijena
        End Get
        Set(ByVal value As Decimal?)
            _EditRobaEurCijena = value
            NotifyPropertyChanged("EditRobaEurCijena")
            If Not _EditiramRobu Then
                EditRobaRacunaj()
            End If
        End Set
    End Property
    Private _EditRobaEurCijena As Decimal?
    Public Property EditRobaMalCijena() As Decimal?
        Get
            Return _EditRobaMalCijena
        End Get
        Set(value As Decimal?)
            _EditRobaMalCijena = value
            NotifyPropertyChanged("EditRobaMalCijena")
            If Not _EditiramRobu Then
                EditRobaRacunaj()
            End If
        End Set
    End Property
    Private _EditRobaMalCijena As Decimal?
    Public Property EditRobaMalEurCijena() As Decimal?
        Get
            Return _EditRobaMalEurCijena
        End Get
        Set(value As Decimal?)
            _EditRobaMalEurCijena = value
            NotifyPropertyChanged("EditRobaMalEurCijena")
            If Not _EditiramRobu Then
                EditRobaRacunaj()
            End If
        End Set
    End Property
    Private _EditRobaMalEurCijena As Decimal?
    ''' <summary>
    ''' Re-entrancy flag for EditRobaRacunaj. It is True only while that method assigns the derived
    ''' fields.
    ''' </summary>
    Private _EditiramRobu As Boolean
#End Region

#Region "Edit USLUGE"
    ''' <summary>
    ''' Same pattern as the ROBA edit block, but EditUslugeRacunaj looks up its row in the Usluge
    ''' table.
    ''' </summary>
    Public Property EditUslugeFocus() As EUREditFocus
        Get
            Return _EditFocusUsluge
        End Get
        Set(ByVal value As EUREditFocus)
            _EditFocusUsluge = value
        End Set
    End Property
    Private _EditFocusUsluge As EUREditFocus = 0
    ''' <summary>
    ''' Setting the Id resets _EditiramUsluge, just as EditRobaId does for articles.
    ''' </summary>
    Public Property EditUslugeId() As Integer
        Get
            Return _EditUslugeId
        End Get
        Set(ByVal value As Integer)
            _EditUslugeId = value
            _EditiramUsluge = False
        End Set
    End Property
    Private _EditUslugeId As Integer = -1
    ''' <summary>
    ''' Setting any of the four service price fields recalculates the others through
    ''' EditUslugeRacunaj, unless that method is the one assigning them.
    ''' </summary>
    Public Property EditUslugeCijena() As Decimal?
        Get
            Return _EditUslugeCijena
        End Get
        Set(value As Decimal?)
            _EditUslugeCijena = value
            NotifyPropertyChanged("EditUslugeCijena")
            If Not _EditiramUsluge Then
                EditUslugeRacunaj()
            End If
        End Set
    End Property
    Private _EditUslugeCijena As Decimal?
    Public Property EditUslugeEurCijena() As Decimal?
        Get
            Return _EditUslugeEurCijena
        End Get
        Set(ByVal value As Decimal?)
            _EditUslugeEurCijena = value
            NotifyPropertyChanged("EditUslugeEurCijena")
            If Not _EditiramUsluge Then
                EditUslugeRacunaj()
            End If
        End Set
    End Property
    Private _EditUslugeEurCijena As Decimal?
    Public Property EditUslugeMalCijena() As Decimal?
        Get
            Return _EditUslugeMalCijena
        End Get
        Set(value As Decimal?)
            _EditUslugeMalCijena = value
            NotifyPropertyChanged("EditUslugeMalCijena")
            If Not _EditiramUsluge Then
                EditUslugeRacunaj()
            End If
        End Set
    End Property
    Private _EditUslugeMalCijena As Decimal?
    Public Property EditUslugeMalEurCijena() As Decimal?
        Get
            Return _EditUslugeMalEurCijena
        End Get
        Set(value As Decimal?)
            _EditUslugeMalEurCijena = value
            NotifyPropertyChanged("EditUslugeMalEurCijena")
            If Not _EditiramUsluge Then
                EditUslugeRacunaj()
            End If
        End Set
    End Property
    Private _EditUslugeMalEurCijena As Decimal?
    Private _EditiramUsluge As Boolean
#End Region

#Region "Edit NORMATIVI"
    ''' <summary>
    ''' Same pattern for norms: the focus selects the source field and EditNormativiRacunaj works on
    ''' the Normativi table row.
    ''' </summary>
    Public Property EditNormativiFocus() As EUREditFocus
        Get
            Return _EditFocusNormativi
        End Get
        Set(ByVal value As EUREditFocus)
            _EditFocusNormativi = value
        End Set
    End Property
    Private _EditFocusNormativi As EUREditFocus = 0
    ''' <summary>
    ''' Setting the Id resets _EditiramNormativi, so a stuck recalculation flag cannot carry over to
    ''' another row.
    ''' </summary>
    Public Property EditNormativiId() As Integer
        Get
            Return _EditNormativiId
        End Get
        Set(ByVal value As Integer)
            _EditNormativiId = value
            _EditiramNormativi = False
        End Set
    End Property
    Private _EditNormativiId As Integer = -1
    Public Property EditNormativiCijena() As Decimal?
        Get
            Return _EditNormativiCijena
        End Get
        Set(value As Decimal?)
            _EditNormativiCijena = value
            NotifyPropertyChanged("EditNormativiCijena")
            If Not _EditiramNormativi Then
                EditNormativiRacunaj()
            End If
        End Set
    End Property
    Private _EditNormativiCijena As Decimal?
    Public Property EditNormativiEurCijena() As Decimal?
        Get
            Return _EditNormativiEurCijena
        End Get
        Set(ByVal value As Decimal?)
            _EditNormativiEurCijena = value
            NotifyPropertyChanged("EditNormativiEurCijena")
            If Not _EditiramNormativi Then
                EditNormativiRacunaj()
            End If
        End Set
    End Property
    Private _EditNormativiEurCijena As Decimal?
    Public Property EditNormativiMalCijena() As Decimal?
        Get
            Return _EditNormativiMalCijena
        End Get
        Set(value As Decimal?)
            _EditNormativiMalCijena = value
            NotifyPropertyChanged("EditNormativiMalCijena")
            If Not _EditiramNormativi Then
                EditNormativiRacunaj()
            End If
        End Set
    End Property
    Private _EditNormativiMalCijena As Decimal?
    Public Property EditNormativiMalEurCijena() As Decimal?
        Get
            Return _EditNormativiMalEurCijena
        End Get
        Set(value As Decimal?)
            _EditNormativiMalEurCijena = value
            NotifyPropertyChanged("EditNormativiMalEurCijena")
            If Not _EditiramNormativi Then
                EditNormativiRacunaj()
            End If
        End Set
    End Property
    Private _EditNormativiMalEurCijena As Decimal?
    Private _EditiramNormativi As Boolean
#End Region

    ''' <summary>
    ''' Converts the focused price into its counterpart and, when the stored row has equal regular
    ''' and retail KN prices, copies the result into the other pair as well. Dividing by 7.5345
    ''' gives EUR and multiplying gives KN, rounded to two decimals away from zero. A round trip
    ''' need not return the start value: KN 100.00 gives EUR 13.27, and 13.27 × 7.5345 = 99.98.
    ''' </summary>
    Private Sub EditRobaRacunaj()
        If Not _EditiramRobu AndAlso EditRobaFocus <> EUREditFocus.NULA Then
            _EditiramRobu = True
            ' A row is found only if _EditRobaId matches exactly one Id. For -1 or an unknown Id,
            ' MalColumnTheSame stays False and the retail pair is never touched by a regular-price
            ' edit.
            Dim drow() As DataRow = _tablaSkladiste.Select("Id = " & _EditRobaId.ToString)
            Dim MalColumnTheSame As Boolean
            If drow.Length = 1 Then
                ' Compares the values stored in the row as text, not the values being edited, so
                ' mirroring depends on whether the prices were equal in the table. Two DBNull
                ' values turn into the same text and count as equal.
                MalColumnTheSame = drow(0)("MaloprodajnaCijenaKN").ToString = drow(0)("CijenaKN").ToString
            End If
            Select Case EditRobaFocus
                Case EUREditFocus.KN 'cijena KN
                    ' Worked case with a row whose KN and retail KN are both 100.00. Typing 150
                    ' into EditRobaCijena gives 150 / 7.5345 = 19.9084, stored as EUR 19.91.
                    ' Retail KN 150 and retail EUR 19.91 are then copied across.
                    If EditRobaCijena.HasValue Then
                        EditRobaEurCijena = Math.Round(Convert.ToDouble(EditRobaCijena.Value) / 7.5345, 2, MidpointRounding.AwayFromZero)
                        If MalColumnTheSame Then
                            EditRobaMalCijena = EditRobaCijena
                            EditRobaMalEurCijena = EditRobaEurCijena
                        End If
                    Else
                        ' A cleared source clears its counterpart, because the Nothing value is
                        ' copied as it is. The retail pair is left unchanged in this case.
                        EditRobaEurCijena = EditRobaCijena
                    End If
                Case EUREditFocus.EUR 'cijena EUR
                    If EditRobaEurCijena.HasValue Then
                        ' EUR to KN example: 2.00 × 7.5345 = 15.069, rounded to 15.07. The Double
                        ' result becomes a Decimal? on assignment.
                        EditRobaCijena = Math.Round(Convert.ToDouble(EditRobaEurCijena.Value) * 7.5345, 2, MidpointRounding.AwayFromZero)
                        If MalColumnTheSame Then
                            EditRobaMalCijena = EditRobaCijena
                            EditRobaMalEurCijena = EditRobaEurCijena
                        End If
                    Else
                        EditRobaCijena = EditRobaEurCijena
                    End If
                ' The retail cases mirror the regular ones. Retail KN and retail EUR convert into
                ' each other, and when the stored prices match, the regular pair receives the same
                ' values.
                Case EUREditFocus.MalKN 'mal cijena KN
                    If EditRobaMalCijena.HasValue Then
                        EditRobaMalEurCijena = Math.Round(Convert.ToDouble(EditRobaMalCijena.Value) / 7.5345, 2, MidpointRounding.AwayFromZero)
                        If MalColumnTheSame Then
                            EditRobaEurCijena = EditRobaMalEurCijena
                            EditRobaCijena = EditRobaMalCijena
                        End If
                    Else
                        EditRobaMalEurCijena = EditRobaMalCijena
                    End If
                Case EUREditFocus.MalEUR 'mal cijena EUR
                    If EditRobaMalEurCijena.HasValue Then
                        ' Retail EUR 2.00 gives retail KN 15.07 here; with matching stored prices,
                        ' the regular KN and EUR fields then become 15.07 and 2.00.
                        EditRobaMalCijena = Math.Round(Convert.ToDouble(EditRobaMalEurCijena.Value) * 7.5345, 2, MidpointRounding.AwayFromZero)
                        If MalColumnTheSame Then
                            EditRobaCijena = EditRobaMalCijena
                            EditRobaEurCijena = EditRobaMalEurCijena
                        End If
                    Else
                        EditRobaMalCijena = EditRobaMalEurCijena
                    End If
            End Select
            _EditiramRobu = False
        End If
    End Sub
    ''' <summary>
    ''' Same conversion and mirroring rules as EditRobaRacunaj, applied to the Edit Usluge fields
    ''' and the row with that Id in the Usluge table.
    ''' </summary>
    Private Sub EditUslugeRacunaj()
        If Not _EditiramUsluge AndAlso EditUslugeFocus <> EUREditFocus.NULA Then
            _EditiramUsluge = True
            Dim drow() As DataRow = _tablaUsluge.Select("Id = " & _EditUslugeId.ToString)
            Dim MalColumnTheSame As Boolean
            If drow.Length = 1 Then
                MalColumnTheSame = drow(0)("MaloprodajnaCijenaKN").ToString = drow(0)("CijenaKN").ToString
            End If
            Select Case EditUslugeFocus
                Case EUREditFocus.KN 'cijena KN
                    If EditUslugeCijena.HasValue Then
                        EditUslugeEurCijena = Math.Round(Convert.ToDouble(EditUslugeCijena.Value) / 7.5345, 2, MidpointRounding.AwayFromZero)
                        If MalColumnTheSame Then
                            EditUslugeMalCijena = EditUslugeCijena
                            EditUslugeMalEurCijena = EditUslugeEurCijena
                        End If
                    Else
                        EditUslugeEurCijena = EditUslugeCijena
                    End If
                Case EUREditFocus.EUR 'cijena EUR
                    If EditUslugeEurCijena.HasValue Then
                        EditUslugeCijena = Math.Round(Convert.ToDouble(EditUslugeEurCijena.Value) * 7.5345, 2, MidpointRounding.AwayFromZero)
                        If MalColumnTheSame Then
                            EditUslugeMalCijena = EditUslugeCijena
                            EditUslugeMalEurCijena = EditUslugeEurCijena
                        End If
                    Else
                        EditUslugeCijena = EditUslugeEurCijena
                    End If
                Case EUREditFocus.MalKN 'mal cijena KN
                    If EditUslugeMalCijena.HasValue Then
                        EditUslugeMalEurCijena = Math.Round(Convert.ToDouble(EditUslugeMalCijena.Value) / 7.5345, 2, MidpointRounding.AwayFromZero)
                        If MalColumnTheSame Then
                            EditUslugeEurCijena = EditUslugeMalEurCijena
                            EditUslugeCijena = EditUslugeMalCijena
                        End If
                    Else
                        EditUslugeMalEurCijena = EditUslugeMalCijena
                    End If
                Case EUREditFocus.MalEUR 'mal cijena EUR
                    If EditUslugeMalEurCijena.HasValue Then
                        EditUslugeMalCijena = Math.Round(Convert.ToDouble(EditUslugeMalEurCijena.Value) * 7.5345, 2, MidpointRounding.AwayFromZero)
                        If MalColumnTheSame Then
                            EditUslugeCijena = EditUslugeMalCijena
                            EditUslugeEurCijena = EditUslugeMalEurCijena
                        End If
                    Else
                        EditUslugeMalCijena = EditUslugeMalEurCijena
                    End If
            End Select
            _EditiramUsluge = False
        End If
    End Sub
    ''' <summary>
    ''' Same conversion and mirroring rules again, applied to the Edit Normativi fields and the
    ''' matching row of the Normativi table.
    ''' </summary>
    Private Sub EditNormativiRacunaj()
        If Not _EditiramNormativi AndAlso EditNormativiFocus <> EUREditFocus.NULA Then
            _EditiramNormativi = True
            Dim drow() As DataRow = _tablaNormativi.Select("Id = " & _EditNormativiId.ToString)
            Dim MalColumnTheSame As Boolean
            If drow.Length = 1 Then
                MalColumnTheSame = drow(0)("MaloprodajnaCijenaKN").ToString = drow(0)("CijenaKN").ToString
            End If
            Select Case EditNormativiFocus
                Case EUREditFocus.KN 'cijena KN
                    If EditNormativiCijena.HasValue Then
                        EditNormativiEurCijena = Math.Round(Convert.ToDouble(EditNormativiCijena.Value) / 7.5345, 2, MidpointRounding.AwayFromZero)
                        If MalColumnTheSame Then
                            EditNormativiMalCijena = EditNormativiCijena
                            EditNormativiMalEurCijena = EditNormativiEurCijena
                        End If
                    Else
                        EditNormativiEurCijena = EditNormativiCijena
                    End If
                Case EUREditFocus.EUR 'cijena EUR
                    If EditNormativiEurCijena.HasValue Then
                        EditNormativiCijena = Math.Round(Convert.ToDouble(EditNormativiEurCijena.Value) * 7.5345, 2, MidpointRounding.AwayFromZero)
                        If MalColumnTheSame Then
                            EditNormativiMalCijena = EditNormativiCijena
                            EditNormativiMalEurCijena = EditNormativiEurCijena
                        End If
                    Else
                        EditNormativiCijena = EditNormativiEurCijena
                    End If
                Case EUREditFocus.MalKN 'mal cijena KN
                    If EditNormativiMalCijena.HasValue Then
                        EditNormativiMalEurCijena = Math.Round(Convert.ToDouble(EditNormativiMalCijena.Value) / 7.5345, 2, MidpointRounding.AwayFromZero)
                        If MalColumnTheSame Then
                            EditNormativiEurCijena = EditNormativiMalEurCijena
                            EditNormativiCijena = EditNormativiMalCijena
                        End If
                    Else
                        EditNormativiMalEurCijena = EditNormativiMalCijena
                    End If
                Case EUREditFocus.MalEUR 'mal cijena EUR
                    If EditNormativiMalEurCijena.HasValue Then
                        EditNormativiMalCijena = Math.Round(Convert.ToDouble(EditNormativiMalEurCijena.Value) * 7.5345, 2, MidpointRounding.AwayFromZero)
                        If MalColumnTheSame Then
                            EditNormativiCijena = EditNormativiMalCijena
                            EditNormativiEurCijena = EditNormativiMalEurCijena
                        End If
                    Else
                        EditNormativiMalCijena = EditNormativiMalEurCijena
                    End If
            End Select
            _EditiramNormativi = False
        End If
    End Sub

    ''' <summary>
    ''' Builds a filter in the expression syntax that DataTable.Select and DataView.RowFilter
    ''' accept. A clause is appended only when its switch is on, and " AND " goes before it only
    ''' when the string already holds something. The result therefore never starts with AND and is
    ''' empty when no filter is active. Example: RobaAktivni True, IDSkladiste 3 and RobaCijenaVeca
    ''' with 10 give "Aktivan &gt; 0 AND IDSkladiste = 3 AND CijenaKN &gt; 10.00".
    ''' </summary>
    Public Function FiltrirajSkladiste() As String
        Dim s As String = String.Empty
        s &= IIf(RobaAktivni, "Aktivan > 0", String.Empty)
        ' And evaluates both operands, which does no harm here because both are plain Booleans.
        ' IIf also evaluates both branches, so the text of a clause is built even when it is
        ' discarded.
        s &= IIf(s.Length > 0 And IDSkladiste > -1, " AND ", String.Empty)
        s &= IIf(IDSkladiste > -1, "IDSkladiste = " & IDSkladiste.ToString, String.Empty)
        s &= IIf(s.Length > 0 And IDDobavljac > -1, " AND ", String.Empty)
        s &= IIf(IDDobavljac > -1, "IDDobavljac = " & IDDobavljac.ToString, String.Empty)
        s &= IIf(s.Length > 0 And IDGrupaSkladiste > -1, " AND ", String.Empty)
        s &= IIf(IDGrupaSkladiste > -1, "IDGrupa = " & _IDGrupaSkladiste.ToString, String.Empty)
        'cijena
        s &= IIf(s.Length > 0 And RobaCijenaJednaka, " AND ", String.Empty)
        ' Format with "#0.00" always gives two decimals. Replacing the comma with a dot keeps the
        ' number valid in the expression under cultures whose decimal separator is a comma: 12.5
        ' formats there as "12,50" and ends up as "12.50".
        s &= IIf(RobaCijenaJednaka, "CijenaKN = " & Format(RobaCijenaJednakaDecimal, "#0.00").Replace(",", "."), String.Empty)
        s &= IIf(s.Length > 0 And RobaCijenaManja, " AND ", String.Empty)
        s &= IIf(RobaCijenaManja, "CijenaKN < " & Format(RobaCijenaManjaDecimal, "#0.00").Replace(",", "."), String.Empty)
        s &= IIf(s.Length > 0 And RobaCijenaVeca, " AND ", String.Empty)
        s &= IIf(RobaCijenaVeca, "CijenaKN > " & Format(RobaCijenaVecaDecimal, "#0.00").Replace(",", "."), String.Empty)
        'cijena EUR
        s &= IIf(s.Length > 0 And RobaEurCijenaJednaka, " AND ", String.Empty)
        s &= IIf(RobaEurCijenaJednaka, "CijenaEUR = " & Format(RobaEurCijenaJednakaDecimal, "#0.00").Replace(",", "."), String.Empty)
        s &= IIf(s.Length > 0 And RobaEurCijenaManja, " AND ", String.Empty)
        s &= IIf(RobaEurCijenaManja, "CijenaEUR < " & Format(RobaEurCijenaManjaDecimal, "#0.00").Replace(",", "."), String.Empty)
        s &= IIf(s.Length > 0 And RobaEurCijenaVeca, " AND ", String.Empty)
        s &= IIf(RobaEurCijenaVeca, "CijenaEUR > " & Format(RobaEurCijenaVecaDecimal, "#0.00").Replace(",", "."), String.Empty)
        ' Whether the retail clauses are added depends on the field behind RobaMaloprodaja, not on
        ' RobaMozeMaloprodaja.
        If _robaMaloprodaja Then
            'mal_cijena
            s &= IIf(s.Length > 0 And RobaMalCijenaJednaka, " AND ", String.Empty)
            s &= IIf(RobaMalCijenaJednaka, "MaloprodajnaCijenaKN = " & Format(RobaMalCijenaJednakaDecimal, "#0.00").Replace(",", "."), String.Empty)
            s &= IIf(s.Length > 0 And RobaMalCijenaManja, " AND ", String.Empty)
            s &= IIf(RobaMalCijenaManja, "MaloprodajnaCijenaKN < " & Format(RobaMalCijenaManjaDecimal, "#0.00").Replace(",", "."), String.Empty)
            s &= IIf(s.Length > 0 And RobaMalCijenaVeca, " AND ", String.Empty)
            s &= IIf(RobaMalCijenaVeca, "MaloprodajnaCijenaKN > " & Format(RobaMalCijenaVecaDecimal, "#0.00").Replace(",", "."), String.Empty)
            'mal_cijena EUR
            s &= IIf(s.Length > 0 And RobaEurMalCijenaJednaka, " AND ", String.Empty)
            s &= IIf(RobaEurMalCijenaJednaka, "MaloprodajnaCijenaEUR = " & Format(RobaEurMalCijenaJednakaDecimal, "#0.00").Replace(",", "."), String.Empty)
            s &= IIf(s.Length > 0 And RobaEurMalCijenaManja, " AND ", String.Empty)
            s &= IIf(RobaEurMalCijenaManja, "MaloprodajnaCijenaEUR < " & Format(RobaEurMalCijenaManjaDecimal, "#0.00").Replace(",", "."), String.Empty)
            s &= IIf(s.Length > 0 And RobaEurMalCijenaVeca, " AND ", String.Empty)
            s &= IIf(RobaEurMalCijenaVeca, "MaloprodajnaCijenaEUR > " & Format(RobaEurMalCijenaVecaDecimal, "#0.00").Replace(",", "."), String.Empty)
        End If

        ' Quantity thresholds go through the same two-decimal format, so an equality test compares
        ' Kolicina with the threshold rounded to two decimals.
        s &= IIf(s.Length > 0 And KolicinaJednaka, " AND ", String.Empty)
        s &= IIf(KolicinaJednaka, "Kolicina = " & Format(KolicinaJednakaDecimal, "#0.00").Replace(",", "."), String.Empty)
        s &= IIf(s.Length > 0 And KolicinaManja, " AND ", String.Empty)
        s &= IIf(KolicinaManja, "Kolicina < " & Format(KolicinaManjaDecimal, "#0.00").Replace(",", "."), String.Empty)
        s &= IIf(s.Length > 0 And KolicinaVeca, " AND ", String.Empty)
        s &= IIf(KolicinaVeca, "Kolicina > " & Format(KolicinaVecaDecimal, "#0.00").Replace(",", "."), String.Empty)
        s &= IIf(s.Length > 0 And FilterStringSkladiste.Length > 0, " AND ", String.Empty)
        ' Single quotes in the search text are doubled, so the text stays inside the quoted LIKE
        ' literal: input ab'c is written as '%ab''c%'. The four OR tests sit in parentheses, so
        ' the whole group combines with the other clauses through AND.
        s &= IIf(FilterStringSkladiste.Length > 0, "( Naziv LIKE '%" & FilterStringSkladiste.Replace("'", "''") & "%' OR Sifra LIKE '%" & FilterStringSkladiste.Replace("'", "''") & "%' OR Kataloski LIKE '%" & FilterStringSkladiste.Replace("'", "''") & "%' OR Dodatno LIKE '%" & FilterStringSkladiste.Replace("'", "''") & "%')", String.Empty)
        Return s
    End Function
    ''' <summary>
    ''' Same construction as FiltrirajSkladiste, for services: an optional group clause, the price
    ''' switches, the retail switches gated by UslugeMaloprodaja, then the text search. There is no
    ''' active flag and no quantity clause here.
    ''' </summary>
    Public Function FiltrirajUsluge() As String
        Dim s As String = String.Empty
        ' This is the first clause, so it needs no AND check. With IDGrupaUsluge 5 and
        ' UslugeEurCijenaManja set to 20, the result is "IDGrupa = 5 AND CijenaEUR < 20.00".
        s &= IIf(IDGrupaUsluge > -1, "IDGrupa = " & IDGrupaUsluge.ToString, String.Empty)
        s &= IIf(s.Length > 0 And UslugeCijenaJednaka, " AND ", String.Empty)
        s &= IIf(UslugeCijenaJednaka, "CijenaKN = " & Format(UslugeCijenaJednakaDecimal, "#0.00").Replace(",", "."), String.Empty)
        s &= IIf(s.Length > 0 And UslugeCijenaManja, " AND ", String.Empty)
        s &= IIf(UslugeCijenaManja, "CijenaKN < " & Format(UslugeCijenaManjaDecimal, "#0.00").Replace(",", "."), String.Empty)
        s &= IIf(s.Length > 0 And UslugeCijenaVeca, " AND ", String.Empty)
        s &= IIf(UslugeCijenaVeca, "CijenaKN > " & Format(UslugeCijenaVecaDecimal, "#0.00").Replace(",", "."), String.Empty)
        'cijena EUR
        s &= IIf(s.Length > 0 And UslugeEurCijenaJednaka, " AND ", String.Empty)
        s &= IIf(UslugeEurCijenaJednaka, "CijenaEUR = " & Format(UslugeEurCijenaJednakaDecimal, "#0.00").Replace(",", "."), String.Empty)
        s &= IIf(s.Length > 0 And UslugeEurCijenaManja, " AND ", String.Empty)
        s &= IIf(UslugeEurCijenaManja, "CijenaEUR < " & Format(UslugeEurCijenaManjaDecimal, "#0.00").Replace(",", "."), String.Empty)
        s &= IIf(s.Length > 0 And UslugeEurCijenaVeca, " AND ", String.Empty)
        s &= IIf(UslugeEurCijenaVeca, "CijenaEUR > " & Format(UslugeEurCijenaVecaDecimal, "#0.00").Replace(",", "."), String.Empty)
        If _uslugeMaloprodaja Then
            s &= IIf(s.Length > 0 And UslugeMalCijenaJednaka, " AND ", String.Empty)
            s &= IIf(UslugeMalCijenaJednaka, "MaloprodajnaCijenaKN = " & Format(UslugeMalCijenaJednakaDecimal, "#0.00").Replace(",", "."), String.Empty)
            s &= IIf(s.Length > 0 And UslugeMalCijenaManja, " AND ", String.Empty)
            s &= IIf(UslugeMalCijenaManja, "MaloprodajnaCijenaKN < " & Format(UslugeMalCijenaManjaDecimal, "#0.00").Replace(",", "."), String.Empty)
            s &= IIf(s.Length > 0 And UslugeMalCijenaVeca, " AND ", String.Empty)
            s &= IIf(UslugeMalCijenaVeca, "MaloprodajnaCijenaKN > " & Format(UslugeMalCijenaVecaDecimal, "#0.00").Replace(",", "."), String.Empty)
            'cijena EUR
            s &= IIf(s.Length > 0 And UslugeEurMalCijenaJednaka, " AND ", String.Empty)
            s &= IIf(UslugeEurMalCijenaJednaka, "MaloprodajnaCijenaEUR = " & Format(UslugeEurMalCijenaJednakaDecimal, "#0.00").Replace(",", "."), String.Empty)
            s &= IIf(s.Length > 0 And UslugeEurMalCijenaManja, " AND ", String.Empty)
            s &= IIf(UslugeEurMalCijenaManja, "MaloprodajnaCijenaEUR < " & Format(UslugeEurMalCijenaManjaDecimal, "#0.00").Replace(",", "."), String.Empty)
            s &= IIf(s.Length > 0 And UslugeEurMalCijenaVeca, " AND ", String.Empty)
            s &= IIf(UslugeEurMalCijenaVeca, "MaloprodajnaCijenaEUR > " & Format(UslugeEurMalCijenaVecaDecimal, "#0.00").Replace(",", "."), String.Empty)
        End If
        s &= IIf(s.Length > 0 And FilterStringUsluge.Length > 0, " AND ", String.Empty)
        s &= IIf(FilterStringUsluge.Length > 0, "( Sifra LIKE '%" & FilterStringUsluge.Replace("'", "''") & "%' OR Naziv LIKE '%" & FilterStringUsluge.Replace("'", "''") & "%' OR Dodatno LIKE '%" & FilterStringUsluge.Replace("'", "''") & "%' OR Kataloski LIKE '%" & FilterStringUsluge.Replace("'", "''") & "%')", String.Empty)
        Return s
    End Function
    ''' <summary>
    ''' Builds the expression for the Normativi table from the Normativi switches and search text,
    ''' in the same order as the other two builders. The text search covers Sifra and Naziv only.
    ''' </summary>
    Public Function FiltrirajNormativi() As String
        Dim s As String = String.Empty
        s &= IIf(UslugeAktivni, "Aktivan > 0", String.Empty)
        'cijena
        s &= IIf(s.Length > 0 And NormativiCijenaJednaka, " AND ", String.Empty)
        s &= IIf(NormativiCijenaJednaka, "CijenaKN = " & Format(NormativiCijenaJednakaDecimal, "#0.00").Replace(",", "."), String.Empty)
        s &= IIf(s.Length > 0 And NormativiCijenaManja, " AND ", String.Empty)
        s &= IIf(NormativiCijenaManja, "CijenaKN < " & Format(NormativiCijenaManjaDecimal, "#0.00").Replace(",", "."), String.Empty)
        s &= IIf(s.Length > 0 And NormativiCijenaVeca, " AND ", String.Empty)
        s &= IIf(NormativiCijenaVeca, "CijenaKN > " & Format(NormativiCijenaVecaDecimal, "#0.00").Replace(",", "."), String.Empty)
        'cijena EUR
        s &= IIf(s.Length > 0 And NormativiEurCijenaJednaka, " AND ", String.Empty)
        s &= IIf(NormativiEurCijenaJednaka, "CijenaEUR = " & Format(NormativiEurCijenaJednakaDecimal, "#0.00").Replace(",", "."), String.Empty)
        s &= IIf(s.Length > 0 And NormativiEurCijenaManja, " AND ", String.Empty)
        s &= IIf(NormativiEurCijenaManja, "CijenaEUR < " & Format(NormativiEurCijenaManjaDecimal, "#0.00").Replace(",", "."), String.Empty)
        s &= IIf(s.Length > 0 And NormativiEurCijenaVeca, " AND ", String.Empty)
        s &= IIf(NormativiEurCijenaVeca, "CijenaEUR > " & Format(NormativiEurCijenaVecaDecimal, "#0.00").Replace(",", "."), String.Empty)
        If _normativMaloprodaja Then
            s &= IIf(s.Length > 0 And NormativiMalCijenaJednaka, " AND ", String.Empty)
            s &= IIf(NormativiMalCijenaJednaka, "MaloprodajnaCijenaKN = " & Format(NormativiMalCijenaJednakaDecimal, "#0.00").Replace(",", "."), String.Empty)
            s &= IIf(s.Length > 0 And NormativiMalCijenaManja, " AND ", String.Empty)
            s &= IIf(NormativiMalCijenaManja, "MaloprodajnaCijenaKN < " & Format(NormativiMalCijenaManjaDecimal, "#0.00").Replace(",", "."), String.Empty)
            s &= IIf(s.Length > 0 And NormativiMalCijenaVeca, " AND ", String.Empty)
            s &= IIf(NormativiMalCijenaVeca, "MaloprodajnaCijenaKN > " & Format(NormativiMalCijenaVecaDecimal, "#0.00").Replace(",", "."), String.Empty)
            'cijena EUR
            s &= IIf(s.Length > 0 And NormativiEurMalCijenaJednaka, " AND ", String.Empty)
            s &= IIf(NormativiEurMalCijenaJednaka, "MaloprodajnaCijenaEUR = " & Format(NormativiEurMalCijenaJednakaDecimal, "#0.00").Replace(",", "."), String.Empty)
            s &= IIf(s.Length > 0 And NormativiEurMalCijenaManja, " AND ", String.Empty)
            s &= IIf(NormativiEurMalCijenaManja, "MaloprodajnaCijenaEUR < " & Format(NormativiEurMalCijenaManjaDecimal, "#0.00").Replace(",", "."), String.Empty)
            s &= IIf(s.Length > 0 And NormativiEurMalCijenaVeca, " AND ", String.Empty)
            s &= IIf(NormativiEurMalCijenaVeca, "MaloprodajnaCijenaEUR > " & Format(NormativiEurMalCijenaVecaDecimal, "#0.00").Replace(",", "."), String.Empty)
        End If
        s &= IIf(s.Length > 0 And FilterStringNormativi.Length > 0, " AND ", String.Empty)
        s &= IIf(FilterStringNormativi.Length > 0, "( Sifra LIKE '%" & FilterStringNormativi.Replace("'", "''") & "%' OR Naziv LIKE '%" & FilterStringNormativi.Replace("'", "''") & "%')", String.Empty)
        Return s
    End Function
    ''' <summary>
    ''' Creates every DataTable with its columns in the exact order PopuniTablice relies on, because
    ''' the loader copies reader fields by position. It must run before PopuniTablice, which adds
    ''' rows to these objects and attaches handlers to them.
    ''' </summary>
    Private Sub InitializeTables()
        _mySet = New DataSet("MyDataSet")

        _tablaVrsteSkladiste = New DataTable("VrstSkladiste")
        With _tablaVrsteSkladiste.Columns
            .Add("Id", GetType(Integer))
            .Add("Naziv", GetType(String))
        End With
        ' Each lookup table gets its Id -1 row before any data is loaded, so the row sits first
        ' and supplies the value the Id filter properties treat as no restriction.
        _tablaVrsteSkladiste.Rows.Add(-1, "Sva skladišta")
        _tablaGrupeSkladiste = New DataTable("GrupeSkladiste")
        With _tablaGrupeSkladiste.Columns
            .Add("Id", GetType(Integer))
            .Add("Naziv", GetType(String))
        End With
        _tablaGrupeSkladiste.Rows.Add(-1, " Sve grupe")

        _tablaGrupeUsluge = New DataTable("GrupeUsluge")
        With _tablaGrupeUsluge.Columns
            .Add("Id", GetType(Integer))
            .Add("Naziv", GetType(String))
        End With
        _tablaGrupeUsluge.Rows.Add(-1, " Sve grupe")

        _tablaDobavljaci = New DataTable("Dobavljaci")
        With _tablaDobavljaci.Columns
            .Add("Id", GetType(Integer))
            .Add("Naziv", GetType(String))
        End With
        _tablaDobavljaci.Rows.Add(-1, "Svi dobavljači")
        ' The first 16 columns must match the article SELECT in PopuniTablice field for field. A
        ' new column has to go after NabCijena, or the query has to change with it.
        _tablaSkladiste = New DataTable("Skladiste")
        With _tablaSkladiste.Columns
            .Add("Id", GetType(Integer))
            .Add("Sifra", GetType(String))
            .Add("Naziv", GetType(String))
            .Add("Dodatno", GetType(String))
            .Add("Kataloski", GetType(String))
            .Add("Grupa", GetType(String))
            .Add("Skladiste", GetType(String))
            .Add("Dobavljac", GetType(String))
            .Add("Kolicina", GetType(Decimal))
            .Add("CijenaKN", GetType(Decimal))
            .Add("MaloprodajnaCijenaKN", GetType(Decimal))
            .Add("IDGrupa", GetType(Integer))
            .Add("IDSkladiste", GetType(Integer))
            .Add("IDDobavljac", GetType(Integer))
            .Add("Aktivan", GetType(Integer))
            .Add("NabCijena", GetType(Decimal))
            .Add("CijenaEUR", GetType(Decimal))
            .Add("MaloprodajnaCijenaEUR", GetType(Decimal))
            ' Editiran marks rows whose prices changed. It defaults to 0 and rejects nulls, so
            ' "Editiran = 1" in the filters and in UkupnoPromjena always meets a definite value.
            .Add("Editiran", GetType(Integer))
            .Item("Editiran").DefaultValue = 0
            .Item("Editiran").AllowDBNull = False
        End With
        ' The first ten columns line up with the services SELECT. CijenaEUR and
        ' MaloprodajnaCijenaEUR are filled after the copy, and Editiran takes its default.
        _tablaUsluge = New DataTable("Usluge")
        With _tablaUsluge.Columns
            .Add("Id", GetType(Integer))
            .Add("Sifra", GetType(String))
            .Add("Naziv", GetType(String))
            .Add("Dodatno", GetType(String))
            .Add("Kataloski", GetType(String))
            .Add("Grupa", GetType(String))
            .Add("CijenaKN", GetType(Decimal))
            .Add("MaloprodajnaCijenaKN", GetType(Decimal))
            .Add("IDGrupa", GetType(Integer))
            .Add("Aktivan", GetType(Integer))
            .Add("CijenaEUR", GetType(Decimal))
            .Add("MaloprodajnaCijenaEUR", GetType(Decimal))
            .Add("Editiran", GetType(Integer))
            .Item("Editiran").DefaultValue = 0
            .Item("Editiran").AllowDBNull = False
        End With
        ' Only the first five columns come from the query. The EUR columns are computed on load
        ' and Editiran starts at 0.
        _tablaNormativi = New DataTable("Normativi")
        With _tablaNormativi.Columns
            .Add("Id", GetType(Integer))
            .Add("Sifra", GetType(String))
            .Add("Naziv", GetType(String))
            .Add("CijenaKN", GetType(Decimal))
            .Add("MaloprodajnaCijenaKN", GetType(Decimal))
            .Add("CijenaEUR", GetType(Decimal))
            .Add("MaloprodajnaCijenaEUR", GetType(Decimal))
            .Add("Editiran", GetType(Integer))
            .Item("Editiran").DefaultValue = 0
            .Item("Editiran").AllowDBNull = False
        End With
        ' Holds the components of the selected norm, as filled by PopuniNormativArtikliPravi.
        ' Artikal holds a kind code: that method reads 0 as a service and 1 as an article.
        _tablaNormativiArtikli = New DataTable("NormativiArtikli")
        With _tablaNormativiArtikli.Columns
            .Add("IDArtikal", GetType(Integer))
            .Add("Artikal", GetType(Integer))
            .Add("Sifra", GetType(String))
            .Add("Naziv", GetType(String))
            .Add("Kolicina", GetType(Decimal))
            .Add("NabCijena", GetType(Decimal))
            .Add("CijenaKN", GetType(Decimal))
            .Add("CijenaEUR", GetType(Decimal))
            ' Expression columns are recomputed by the DataTable whenever their inputs change.
            ' NabCijenaEUR is not rounded: a NabCijena of 15.069 gives exactly 2, and 10 gives
            ' about 1.3272. A DBNull input yields DBNull.
            .Add("NabCijenaEUR", GetType(Decimal), "NabCijena / 7.53450")
            ' Example: NabCijena 2.50 with Kolicina 4 gives NabIznos 10.00.
            ' PopuniNormativArtikliPravi sets NabCijena only for article rows, so service rows
            ' keep NabIznos and NabIznosEUR as DBNull.
            .Add("NabIznos", GetType(Decimal), "NabCijena * Kolicina")
            .Add("NabIznosEUR", GetType(Decimal), "NabCijenaEUR * Kolicina")
            .Add("ProdIznos", GetType(Decimal), "CijenaKN * Kolicina")
            .Add("ProdIznosEUR", GetType(Decimal), "CijenaEUR * Kolicina")
            ' rbr auto-increments for rows added without a value. PopuniNormativArtikliPravi
            ' resets the seed to 1, but overwrites rbr from the database for every row it loads.
            .Add("rbr", GetType(Integer))
            .Item("rbr").AutoIncrement = True
        End With

        ' Only these three tables join the DataSet, and that is exactly what SaveSnapshot writes
        ' and LoadSnapshot reads.
        _mySet.Tables.AddRange(New DataTable() {_tablaSkladiste, _tablaUsluge, _tablaNormativi})
    End Sub
    ''' <summary>
    ''' Writes the three DataSet tables as XML without a schema and reports success by checking that
    ''' the file exists afterwards. An empty name skips the write, and the function falls through to
    ''' its default return of False. WriteXml exceptions are not caught here. Editiran is written as
    ''' well, so a snapshot keeps the change flags.
    ''' </summary>
    Public Function SaveSnapshot(ByVal fileName As String) As Boolean
        If fileName.Length > 0 Then
            _mySet.WriteXml(fileName, XmlWriteMode.IgnoreSchema)
            If IO.File.Exists(fileName) Then
                Return True
            End If
        End If
    End Function
    ''' <summary>
    ''' Reads XML into the existing tables, ignoring any schema in the file, so only elements
    ''' matching these table and column names are kept. No primary keys are defined, so read rows
    ''' are added next to the ones already loaded rather than replacing them. On an error a message
    ''' box shows the text and the function returns False.
    ''' </summary>
    Public Function LoadSnapshot(ByVal fileName As String) As Boolean
        If fileName.Length > 0 Then
            Try
                _mySet.ReadXml(fileName, XmlReadMode.IgnoreSchema)
                Return True
            Catch ex As Exception
                MsgBox("Greška kod učitavanja datoteke !" & vbNewLine & "Opis greške : " & ex.Message, vbOKOnly, "Greška")
            End Try
        End If
    End Function
    ''' <summary>
    ''' Runs one SQLite command that returns ten result sets and walks them with NextResult: four
    ''' lookup lists, then articles, services and norms, then three counts. The reader blocks depend
    ''' on that order, so a new SELECT has to be added at the matching position. Any exception is
    ''' swallowed and leaves the tables filled up to the failing point. The RowChanged handlers are
    ''' attached afterwards in every case, and the function returns 1.
    ''' </summary>
    Private Function PopuniTablice() As Integer
        _popunjavamTablice = True
        ' bOpcijeLokalno.ConnectionString comes from outside this class. The reader closes the
        ' connection through CommandBehavior.CloseConnection, and the Using block disposes it.
        Using mCn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                Dim mCmd As SQLiteCommand
                mCn.Open()
                ' Each lookup query joins to Artikli or Usluge and groups by Id and name. Each
                ' list therefore holds only the groups, suppliers or warehouses that at least one
                ' article or service uses, and each of them once.
                Dim sqlString As String = "SELECT g.ID, g.Naziv  FROM Grupe g JOIN Artikli a on g.ID = a.Grupa GROUP BY g.ID, g.Naziv;
                                        SELECT g.ID, g.Naziv  FROM Grupe g JOIN Usluge u on g.ID = u.Grupa GROUP BY g.ID, g.Naziv;
                                        SELECT p.ID, p.Naziv  FROM Partneri p JOIN Artikli a on p.ID = a.IDDobavljac GROUP BY p.ID, p.Naziv;
                                        SELECT s.ID, s.Naziv  FROM Skladista s JOIN Artikli a on s.ID = a.IDSkladiste GROUP BY s.ID, s.Naziv;
                                        SELECT a.ID,
                                               a.Sifra,
                                               a.Naziv,
                                               a.Dodatno,
                                               a.Kataloski,
                                               g.Naziv,
                                               s.Naziv,
                                               p.Naziv,
                                               a.Kolicina,
                                               a.Cijena,
                                               a.MaloprodajnaCijena,
                                               a.Grupa,
                                               a.IDSkladiste,
                                               a.IDDobavljac,
                                               a.Aktivan,
                                               a.NabCijena
                                          FROM Artikli a                                               
                                               LEFT JOIN
                                               Grupe g ON a.Grupa = g.ID
                                               LEFT JOIN
                                               Partneri p ON a.IDDobavljac = p.ID
                                               LEFT JOIN
                                               Skladista s ON a.IDSkladiste = s.ID;
                                        SELECT u.ID,
                                               u.Sifra,
                                               u.Naziv,
                                               Dodatno,
                                               Kataloski,
                                               g.Naziv,
                                               Cijena,
                                               MaloprodajnaCijena,
                                               g.ID,
                                               Aktivan
                                          FROM Usluge u
                                               LEFT JOIN
                                               Grupe g ON u.Grupa = g.ID;
                                          SELECT np.Id,
                                                np.Sifra,
                                                np.Naziv,
                                                np.Cijena,
                                                np.MaloprodajnaCijena
                                          FROM NormativPravi np;
                                          SELECT COUNT(*) FROM Artikli WHERE MaloprodajnaCijena <> Cijena;
                                          SELECT COUNT(*) FROM Usluge WHERE MaloprodajnaCijena <> Cijena;
                                          SELECT COUNT(*) FROM NormativPravi WHERE MaloprodajnaCijena <> Cijena;"
                mCmd = New SQLiteCommand(sqlString, mCn)
                ' With CloseConnection, the Close call on the reader at the end also closes mCn.
                Dim sdrGlavna As SQLiteDataReader = mCmd.ExecuteReader(CommandBehavior.CloseConnection)

                Dim mRow As DataRow = Nothing
                With sdrGlavna
                    While .Read
                        mRow = _tablaGrupeSkladiste.NewRow
                        ' Lookup rows take the first two fields, by position, into Id and Naziv,
                        ' and are appended after the -1 row.
                        For ii As Integer = 0 To 1
                            mRow(ii) = sdrGlavna(ii)
                        Next
                        _tablaGrupeSkladiste.Rows.Add(mRow)
                    End While
                    ' The blocks follow the statement order: article groups, service groups,
                    ' suppliers, then warehouses, which go into _tablaVrsteSkladiste.
                    .NextResult()
                    While .Read
                        mRow = _tablaGrupeUsluge.NewRow
                        For ii As Integer = 0 To 1
                            mRow(ii) = sdrGlavna(ii)
                        Next
                        _tablaGrupeUsluge.Rows.Add(mRow)
                    End While
                    .NextResult()
                    While .Read
                        mRow = _tablaDobavljaci.NewRow
                        For ii As Integer = 0 To 1
                            mRow(ii) = sdrGlavna(ii)
                        Next
                        _tablaDobavljaci.Rows.Add(mRow)
                    End While
                    .NextResult()
                    While .Read
                        mRow = _tablaVrsteSkladiste.NewRow
                        For ii As Integer = 0 To 1
                            mRow(ii) = sdrGlavna(ii)
                        Next
                        _tablaVrsteSkladiste.Rows.Add(mRow)
                    End While
                    .NextResult()

                    'skladiste
                    While .Read
                        mRow = _tablaSkladiste.NewRow()
                        ' Reader fields are copied by position, not by name. The SELECT list and
                        ' the column order in InitializeTables must therefore match one to one.
                        ' The article query returns 16 fields, which fill Id through NabCijena.
                        ' CijenaEUR, MaloprodajnaCijenaEUR and Editiran lie beyond FieldCount and
                        ' are left to the next two lines and to the column default.
                        For ii As Integer = 0 To .FieldCount - 1
                            mRow(ii) = sdrGlavna(ii)
                        Next
                        ' EUR is derived once, at load: a CijenaKN of 100.00 becomes 13.27. An
                        ' empty KN value (DBNull turns into an empty string) leaves CijenaEUR as
                        ' DBNull. CObj gives both branches of If the common type Object, so the
                        ' number and DBNull can share one expression.
                        mRow("CijenaEUR") = If(mRow("CijenaKN").ToString.Length > 0, CObj(Math.Round(Convert.ToDouble(CDec(mRow("CijenaKN"))) / 7.5345, 2, MidpointRounding.AwayFromZero)), DBNull.Value)
                        ' Retail EUR uses the retail KN price when one is present; otherwise it
                        ' copies the CijenaEUR computed just above. So CijenaKN 75.35 with an
                        ' empty retail price gives 10.00 in both EUR columns, because 75.35 /
                        ' 7.5345 = 10.0007.
                        mRow("MaloprodajnaCijenaEUR") = If(mRow("MaloprodajnaCijenaKN").ToString.Length > 0, CObj(Math.Round(Convert.ToDouble(CDec(mRow("MaloprodajnaCijenaKN"))) / 7.5345, 2, MidpointRounding.AwayFromZero)), IIf(mRow("CijenaEUR").ToString.Length > 0, mRow("CijenaEUR"), DBNull.Value))
                        _tablaSkladiste.Rows.Add(mRow)
                    End While
                    .NextResult()

                    'usluge
                    While .Read
                        ' Services use the same positional copy. Their query returns ten fields
                        ' ending with Aktivan, and the EUR columns follow the same rules as for
                        ' articles.
                        mRow = _tablaUsluge.NewRow()
                        For ii As Integer = 0 To .FieldCount - 1
                            mRow(ii) = sdrGlavna(ii)
                        Next
                        mRow("CijenaEUR") = If(mRow("CijenaKN").ToString.Length > 0, CObj(Math.Round(Convert.ToDouble(CDec(mRow("CijenaKN"))) / 7.5345, 2, MidpointRounding.AwayFromZero)), DBNull.Value)
                        mRow("MaloprodajnaCijenaEUR") = If(mRow("MaloprodajnaCijenaKN").ToString.Length > 0, CObj(Math.Round(Convert.ToDouble(CDec(mRow("MaloprodajnaCijenaKN"))) / 7.5345, 2, MidpointRounding.AwayFromZero)), IIf(mRow("CijenaEUR").ToString.Length > 0, mRow("CijenaEUR"), DBNull.Value))
                        _tablaUsluge.Rows.Add(mRow)
                    End While
                    .NextResult()

                    'normativi
                    While .Read
                        ' Norm rows take five fields, Id through MaloprodajnaCijenaKN, before the
                        ' EUR columns are derived.
                        mRow = _tablaNormativi.NewRow()
                        For ii As Integer = 0 To .FieldCount - 1
                            mRow(ii) = sdrGlavna(ii)
                        Next
                        mRow("CijenaEUR") = If(mRow("CijenaKN").ToString.Length > 0, CObj(Math.Round(Convert.ToDouble(CDec(mRow("CijenaKN"))) / 7.5345, 2, MidpointRounding.AwayFromZero)), DBNull.Value)
                        mRow("MaloprodajnaCijenaEUR") = If(mRow("MaloprodajnaCijenaKN").ToString.Length > 0, CObj(Math.Round(Convert.ToDouble(CDec(mRow("MaloprodajnaCijenaKN"))) / 7.5345, 2, MidpointRounding.AwayFromZero)), IIf(mRow("CijenaEUR").ToString.Length > 0, mRow("CijenaEUR"), DBNull.Value))
                        _tablaNormativi.Rows.Add(mRow)
                    End While
                    .NextResult()

                    ' Each count result has exactly one row, so a single Read is enough. A count
                    ' above zero means at least one record has a retail price different from its
                    ' regular price.
                    .Read()
                    _robaMozeMaloprodaja = .GetInt32(0) > 0
                    .NextResult()
                    .Read()
                    _uslugeMozeMaloprodaja = .GetInt32(0) > 0
                    .NextResult()
                    .Read()
                    _normativMozeMaloprodaja = .GetInt32(0) > 0
                    .Close()
                End With
            Catch ex As Exception
            End Try
        End Using
        ' The handlers are attached only after the load, so filling the tables never reaches
        ' m_TablaArtikli_RowChanged. All three tables share this one handler.
        _popunjavamTablice = False
        AddHandler _tablaSkladiste.RowChanged, AddressOf m_TablaArtikli_RowChanged
        AddHandler _tablaUsluge.RowChanged, AddressOf m_TablaArtikli_RowChanged
        AddHandler _tablaNormativi.RowChanged, AddressOf m_TablaArtikli_RowChanged
        Return 1
    End Function
#Region "TablaNormativiArtikli"
    ''' <summary>
    ''' Every assignment reloads TablaNormativiArtikli from the database, even when the same Id is
    ''' set again.
    ''' </summary>
    Public Property SelektiraniNormativId() As Integer
        Get
            Return _selektiraniNormativId
        End Get
        Set(ByVal value As Integer)
            _selektiraniNormativId = value
            PopuniNormativArtikliPravi()
        End Set
    End Property
    Private _selektiraniNormativId As Integer
    ''' <summary>
    ''' Replaces the contents of _tablaNormativiArtikli with the components of the selected norm,
    ''' ordered by rbr. Each row is completed with code, name and prices looked up in the Usluge or
    ''' Skladiste table already in memory, so PopuniTablice must have filled those first. The
    ''' function has no Return and so always gives 0. Errors are reported in a message box.
    ''' </summary>
    Public Function PopuniNormativArtikliPravi() As Byte
        Using mCn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                Dim mCmd As SQLiteCommand
                mCn.Open()

                With _tablaNormativiArtikli
                    ' BeginLoadData suspends notifications, index maintenance and constraints
                    ' while rows are cleared and added. EndLoadData in the Finally block turns
                    ' them back on even if the query fails.
                    .BeginLoadData()
                    .Rows.Clear()
                    .Columns("rbr").AutoIncrementSeed = 1
                End With

                ' The norm Id is an Integer, so the concatenated text contains only digits.
                mCmd = New SQLiteCommand("SELECT ID, IDArtikal, Artikal, Kolicina, rbr FROM NormativPraviArtikli WHERE IDNormativ = " & _selektiraniNormativId.ToString & " ORDER BY rbr", mCn)
                Dim sdrNormativiArtikli As SQLiteDataReader = mCmd.ExecuteReader
                Dim row As DataRow = Nothing
                With sdrNormativiArtikli
                    While .Read
                        row = _tablaNormativiArtikli.NewRow
                        row("IDArtikal") = sdrNormativiArtikli("IDArtikal")
                        row("Artikal") = sdrNormativiArtikli("Artikal")
                        Dim ra() As DataRow
                        ' Artikal chooses the source table: 0 reads the service, and 1 reads the
                        ' article, which also supplies NabCijena. For any other value, or an Id
                        ' not found in memory, Sifra, Naziv and the prices stay DBNull, while
                        ' Kolicina and rbr are still set.
                        Select Case CInt(sdrNormativiArtikli("Artikal"))
                            Case 0 'usluga
                                ra = _tablaUsluge.Select("ID = " & row("IDArtikal").ToString)
                                If ra.Length > 0 Then
                                    row("Sifra") = ra(0)("Sifra")
                                    row("Naziv") = ra(0)("Naziv")
                                    row("CijenaKN") = ra(0)("CijenaKN")
                                End If
                            Case 1 'roba
                                ra = _tablaSkladiste.Select("ID = " & row("IDArtikal").ToString)
                                If ra.Length > 0 Then
                                    row("Sifra") = ra(0)("Sifra")
                                    row("Naziv") = ra(0)("Naziv")
                                    row("CijenaKN") = ra(0)("CijenaKN")
                                    row("NabCijena") = ra(0)("NabCijena")
                                End If
                        End Select
                        row("Kolicina") = sdrNormativiArtikli("Kolicina")
                        row("rbr") = sdrNormativiArtikli("rbr")
                        _tablaNormativiArtikli.Rows.Add(row)
                    End While
                End With
                sdrNormativiArtikli.Close()
            Catch ex As Exception
                MsgBox("Greška kod učitavanja normativa !!!" & vbNewLine & "Opis greške : " & ex.Message, MsgBoxStyle.Critical, "Greška")
            Finally
                _tablaNormativiArtikli.EndLoadData()
                mCn.Close()
                mCn.Dispose()
            End Try
        End Using
    End Function

#End Region

    ''' <summary>
    ''' Counts flagged rows across the three editable tables; with three articles and one service
    ''' flagged it returns 4. The number of ProgresBarOne events a successful save raises equals
    ''' this value taken just before the save.
    ''' </summary>
    Public ReadOnly Property UkupnoPromjena() As Integer
        Get
            Dim cnt1 As Integer = CInt(_tablaSkladiste.Compute("COUNT(Editiran)", "Editiran = 1"))
            Dim cnt2 As Integer = CInt(_tablaUsluge.Compute("COUNT(Editiran)", "Editiran = 1"))
            Dim cnt3 As Integer = CInt(_tablaNormativi.Compute("COUNT(Editiran)", "Editiran = 1"))
            Return cnt1 + cnt2 + cnt3
        End Get
    End Property
    ''' <summary>
    ''' Writes the KN price and retail KN price of every row flagged Editiran = 1 to Artikli, Usluge
    ''' and NormativPravi, in that order. It then clears each flag and copies the same two prices
    ''' into the matching row of kGlavna's tables. Each UPDATE runs on its own, without a
    ''' transaction, so after an error the rows already saved keep Editiran = 0 and a later call
    ''' writes only the rest. Returns False after showing the error, True otherwise.
    ''' </summary>
    Public Function SpremiPromjenaEuro() As Boolean
        Dim bZnam As Boolean = True
        Using cn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                ' Both flags stay set for the whole save and are reset after the Using block, also
                ' after an error. With _popunjavamTablice True, the RowChanged handler ignores the
                ' Editiran updates made below.
                kGlavna.Popunjavam = True
                _popunjavamTablice = True
                cn.Open()
                Dim cmd As New SQLiteCommand(cn)
                With cmd
                    ' The parameters are added once and only their values change per row; the
                    ' command text is assigned again on every iteration.
                    .Parameters.Add("@ID", DbType.Int32)
                    .Parameters.Add("@CijenaKN", DbType.Decimal)
                    .Parameters.Add("@CijenaEUR", DbType.Decimal)
                    .Parameters.Add("@MaloprodajnaCijenaKN", DbType.Decimal)
                    .Parameters.Add("@MaloprodajnaCijenaEUR", DbType.Decimal)
                End With
                Dim drv() As DataRow
                Dim dr() As DataRow
                Dim i As Integer
                '---------U N O S     A R T I K A L A
                RaiseEvent ProgresInfo("Spremam artikle...")
                drv = _tablaSkladiste.Select("Editiran = 1")
                If drv.Length > 0 Then
                    For i = 0 To drv.Length - 1
                        cmd.Parameters("@ID").Value = drv(i)("Id")
                        cmd.Parameters("@CijenaKN").Value = drv(i)("CijenaKN")
                        cmd.Parameters("@CijenaEUR").Value = drv(i)("CijenaEUR")
                        cmd.Parameters("@MaloprodajnaCijenaKN").Value = drv(i)("MaloprodajnaCijenaKN")
                        cmd.Parameters("@MaloprodajnaCijenaEUR").Value = drv(i)("MaloprodajnaCijenaEUR")
                        cmd.CommandText = "UPDATE Artikli SET Cijena = @CijenaKN, MaloprodajnaCijena = @MaloprodajnaCijenaKN WHERE ID = @ID"
                        cmd.ExecuteNonQuery()
                        ' The flag is cleared right after this row's UPDATE succeeds, so a failure
                        ' on a later row does not send this one again.
                        drv(i)("Editiran") = 0
                        ' The kGlavna row is updated only when exactly one row has that Id.
                        ' Otherwise the database changes but that table keeps its old prices.
                        dr = kGlavna.TablaArtikli.Select("ID = " & drv(i)("Id").ToString)
                        If dr.Length = 1 Then
                            dr(0)("Cijena") = drv(i)("CijenaKN")
                            dr(0)("MaloprodajnaCijena") = drv(i)("MaloprodajnaCijenaKN")
                        End If
                        ' Fires once per saved row, after the database and the kGlavna row are
                        ' updated.
                        RaiseEvent ProgresBarOne()
                    Next
                End If
                '---------U N O S     U S L U G A
                RaiseEvent ProgresInfo("Spremam usluge...")
                drv = _tablaUsluge.Select("Editiran = 1")
                If drv.Length > 0 Then
                    For i = 0 To drv.Length - 1
                        cmd.Parameters("@ID").Value = drv(i)("Id")
                        cmd.Parameters("@CijenaKN").Value = drv(i)("CijenaKN")
                        cmd.Parameters("@CijenaEUR").Value = drv(i)("CijenaEUR")
                        cmd.Parameters("@MaloprodajnaCijenaKN").Value = drv(i)("MaloprodajnaCijenaKN")
                        cmd.Parameters("@MaloprodajnaCijenaEUR").Value = drv(i)("MaloprodajnaCijenaEUR")
                        cmd.CommandText = "UPDATE Usluge SET Cijena = @CijenaKN, MaloprodajnaCijena = @MaloprodajnaCijenaKN WHERE ID = @ID"
                        cmd.ExecuteNonQuery()
                        drv(i)("Editiran") = 0
                        dr = kGlavna.TablaUsluge.Select("ID = " & drv(i)("Id").ToString)
                        If dr.Length = 1 Then
                            dr(0)("Cijena") = drv(i)("CijenaKN")
                            dr(0)("MaloprodajnaCijena") = drv(i)("MaloprodajnaCijenaKN")
                        End If
                        RaiseEvent ProgresBarOne()
                    Next
                End If
                '---------U N O S     N O R M A T I V A
                RaiseEvent ProgresInfo("Spremam normativi...")
                ' Norms are saved last; their in-memory copy in kGlavna is TablicaNormativiPravi.
                drv = _tablaNormativi.Select("Editiran = 1")
                If drv.Length > 0 Then
                    For i = 0 To drv.Length - 1
                        cmd.Parameters("@ID").Value = drv(i)("Id")
                        cmd.Parameters("@CijenaKN").Value = drv(i)("CijenaKN")
                        cmd.Parameters("@CijenaEUR").Value = drv(i)("CijenaEUR")
                        cmd.Parameters("@MaloprodajnaCijenaKN").Value = drv(i)("MaloprodajnaCijenaKN")
                        cmd.Parameters("@MaloprodajnaCijenaEUR").Value = drv(i)("MaloprodajnaCijenaEUR")
                        cmd.CommandText = "UPDATE NormativPravi SET Cijena = @CijenaKN, MaloprodajnaCijena = @MaloprodajnaCijenaKN WHERE ID = @ID"
                        cmd.ExecuteNonQuery()
                        drv(i)("Editiran") = 0
                        dr = kGlavna.TablicaNormativiPravi.Select("ID = " & drv(i)("Id").ToString)
                        If dr.Length = 1 Then
                            dr(0)("Cijena") = drv(i)("CijenaKN")
                            dr(0)("MaloprodajnaCijena") = drv(i)("MaloprodajnaCijenaKN")
                        End If
                        RaiseEvent ProgresBarOne()
                    Next
                End If
                RaiseEvent ProgresInfo("Gotovo")
            Catch ex As Exception
                ' The error text is shown here and not rethrown. The caller learns of the failure
                ' only from the False return value.
                MessageBox.Show("Došlo je do greške kod spremanja podataka !" & vbNewLine & "Opis greške :" & ex.Message)
                bZnam = False
            Finally
                cn.Close()
            End Try
        End Using
        kGlavna.Popunjavam = False
        _popunjavamTablice = False
        Return bZnam
    End Function
    ''' <summary>
    ''' Performs the same steps as SpremiPromjenaEuro, table by table, with the same flags, progress
    ''' events, per-row flag clearing and return value.
    ''' </summary>
    Public Function SpremiPromjeneBaze() As Boolean
        Dim bZnam As Boolean = True
        Using cn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                kGlavna.Popunjavam = True
                _popunjavamTablice = True
                cn.Open()
                Dim cmd As New SQLiteCommand(cn)
                With cmd
                    .Parameters.Add("@ID", DbType.Int32)
                    .Parameters.Add("@CijenaKN", DbType.Decimal)
                    .Parameters.Add("@CijenaEUR", DbType.Decimal)
                    .Parameters.Add("@MaloprodajnaCijenaKN", DbType.Decimal)
                    .Parameters.Add("@MaloprodajnaCijenaEUR", DbType.Decimal)
                End With
                Dim drv() As DataRow
                Dim dr() As DataRow
                Dim i As Integer
                '---------U N O S     A R T I K A L A
                RaiseEvent ProgresInfo("Spremam artikle...")
                drv = _tablaSkladiste.Select("Editiran = 1")
                If drv.Length > 0 Then
                    For i = 0 To drv.Length - 1
                        cmd.Parameters("@ID").Value = drv(i)("Id")
                        cmd.Parameters("@CijenaKN").Value = drv(i)("CijenaKN")
                        cmd.Parameters("@CijenaEUR").Value = drv(i)("CijenaEUR")
                        cmd.Parameters("@MaloprodajnaCijenaKN").Value = drv(i)("MaloprodajnaCijenaKN")
                        cmd.Parameters("@MaloprodajnaCijenaEUR").Value = drv(i)("MaloprodajnaCijenaEUR")
                        cmd.CommandText = "UPDATE Artikli SET Cijena = @CijenaKN, MaloprodajnaCijena = @MaloprodajnaCijenaKN WHERE ID = @ID"
                        cmd.ExecuteNonQuery()
                        drv(i)("Editiran") = 0
                        ' As in the other save method, kGlavna's article row is updated only when
                        ' exactly one row with that Id exists.
                        dr = kGlavna.TablaArtikli.Select("ID = " & drv(i)("Id").ToString)
                        If dr.Length = 1 Then
                            dr(0)("Cijena") = drv(i)("CijenaKN")
                            dr(0)("MaloprodajnaCijena") = drv(i)("MaloprodajnaCijenaKN")
                        End If
                        RaiseEvent ProgresBarOne()
                    Next
                End If
                '---------U N O S     U S L U G A
                RaiseEvent ProgresInfo("Spremam usluge...")
                drv = _tablaUsluge.Select("Editiran = 1")
                If drv.Length > 0 Then
                    For i = 0 To drv.Length - 1
                        cmd.Parameters("@ID").Value = drv(i)("Id")
                        cmd.Parameters("@CijenaKN").Value = drv(i)("CijenaKN")
                        cmd.Parameters("@CijenaEUR").Value = drv(i)("CijenaEUR")
                        cmd.Parameters("@MaloprodajnaCijenaKN").Value = drv(i)("MaloprodajnaCijenaKN")
                        cmd.Parameters("@MaloprodajnaCijenaEUR").Value = drv(i)("MaloprodajnaCijenaEUR")
                        cmd.CommandText = "UPDATE Usluge SET Cijena = @CijenaKN, MaloprodajnaCijena = @MaloprodajnaCijenaKN WHERE ID = @ID"
                        cmd.ExecuteNonQuery()
                        drv(i)("Editiran") = 0
                        dr = kGlavna.TablaUsluge.Select("ID = " & drv(i)("Id").ToString)
                        If dr.Length = 1 Then
                            dr(0)("Cijena") = drv(i)("CijenaKN")
                            dr(0)("MaloprodajnaCijena") = drv(i)("MaloprodajnaCijenaKN")
                        End If
                        RaiseEvent ProgresBarOne()
                    Next
                End If
                '---------U N O S     N O R M A T I V A
                RaiseEvent ProgresInfo("Spremam normativi...")
                drv = _tablaNormativi.Select("Editiran = 1")
                If drv.Length > 0 Then
                    For i = 0 To drv.Length - 1
                        cmd.Parameters("@ID").Value = drv(i)("Id")
                        cmd.Parameters("@CijenaKN").Value = drv(i)("CijenaKN")
                        cmd.Parameters("@CijenaEUR").Value = drv(i)("CijenaEUR")
                        cmd.Parameters("@MaloprodajnaCijenaKN").Value = drv(i)("MaloprodajnaCijenaKN")
                        cmd.Parameters("@MaloprodajnaCijenaEUR").Value = drv(i)("MaloprodajnaCijenaEUR")
                        cmd.CommandText = "UPDATE NormativPravi SET Cijena = @CijenaKN, MaloprodajnaCijena = @MaloprodajnaCijenaKN WHERE ID = @ID"
                        cmd.ExecuteNonQuery()
                        drv(i)("Editiran") = 0
                        dr = kGlavna.TablicaNormativiPravi.Select("ID = " & drv(i)("Id").ToString)
                        If dr.Length = 1 Then
                            dr(0)("Cijena") = drv(i)("CijenaKN")
                            dr(0)("MaloprodajnaCijena") = drv(i)("MaloprodajnaCijenaKN")
                        End If
                        RaiseEvent ProgresBarOne()
                    Next
                End If
                RaiseEvent ProgresInfo("Gotovo")
            Catch ex As Exception
                MessageBox.Show("Došlo je do greške kod spremanja podataka !" & vbNewLine & "Opis greške :" & ex.Message)
                bZnam = False
            Finally
                cn.Close()
            End Try
        End Using
        kGlavna.Popunjavam = False
        _popunjavamTablice = False
        Return bZnam
    End Function
    ''' <summary>
    ''' Shared RowChanged handler of the three editable tables; it only ever turns CanSaveChanges
    ''' on. Once that is True it is not recomputed. A row change that leaves no row flagged keeps it
    ''' False. While CanSaveChanges is False, each change outside loading or saving counts the
    ''' flagged rows in all three tables.
    ''' </summary>
    Private Sub m_TablaArtikli_RowChanged(sender As Object, e As DataRowChangeEventArgs)
        If Not _popunjavamTablice Then
            If Not CanSaveChanges Then
                CanSaveChanges = UkupnoPromjena > 0
            End If
        End If
    End Sub
#Region "EVENTS"
    ''' <summary>
    ''' Raised by the Maloprodaja setters only, so a listener can rebuild its filter or its columns
    ''' when retail prices are switched on or off.
    ''' </summary>
    Public Event RobaMaloprodajaChanged()
    Public Event UslugeMaloprodajaChanged()
    Public Event NormativiMaloprodajaChanged()
    'ROBA
    Public Event SkladisteFilter()
    'USLUGE
    Public Event UslugeFilter()
    'NORMATIVI
    Public Event NormativiFilter()
    ''' <summary>
    ''' ProgresInfo carries a status text before each table and at the end of a save; ProgresBarOne
    ''' marks one saved row.
    ''' </summary>
    Public Event ProgresBarOne()
    Public Event ProgresInfo(ByVal info As String)
#End Region
    ''' <summary>
    ''' Construction opens the database. InitializeTables must run first, because PopuniTablice
    ''' fills the tables it creates and attaches handlers to them.
    ''' </summary>
    Public Sub New()
        Me.InitializeTables()
        Me.PopuniTablice()
    End Sub
#Region "Property Changed"
    ''' <summary>
    ''' Raises PropertyChanged with the given name. Callers pass property names as string literals,
    ''' so renaming a property means changing its string too.
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

#End Region
End Class
