' Keeps an in-memory copy of one company's rows from the SQLite table Povijest in _TablaPregled,
' writes new rows to it, and builds a row-filter string for showing that copy. Upis inserts an
' entry and mirrors it into the table with its new ID. provjeriPromijene polls for entries above
' the cut-off _ZadnjiID and replays each one into the other in-memory tables it names by action
' code. The constructor must run first: it builds both DataTables, makes sure Povijest exists,
' loads today's entries and sets the cut-off. The popunjavam flag is shared by loading, writing
' and polling. Option Compare Text makes the = and Select Case string tests in this file
' case-insensitive.
Option Compare Text

Imports Tipovi
Imports System.Data.SQLite
Imports System.Xml

''' <summary>
''' IDisposable releases the two DataTables. PropertyChanged is raised only from the IDTvrtka
''' setter; the other setters report their changes by calling Filter, which raises
''' FilterPromijenjen.
''' </summary>
Public Class LogK
    Implements IDisposable, System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' True while PopuniPregled, Upis or provjeriPromijene is running. The date setters skip their
    ''' database reload while it is set, and provjeriPromijene does nothing at all if it is already
    ''' set.
    ''' </summary>
    Private popunjavam As Boolean

    ''' <summary>
    ''' Returns "&lt;root&gt;&lt;Property .../&gt;&lt;/root&gt;" with one attribute per column,
    ''' named after the column, holding the cell's text. A Nothing row gives String.Empty. Example:
    ''' a row with ID=5 and an empty Opis gives &lt;root&gt;&lt;Property ID="5" /&gt;&lt;/root&gt;.
    ''' </summary>
    Public Function SerijalizirajXML(redak As DataRow) As String
        Dim retVal As String = String.Empty

        If redak IsNot Nothing Then
            Dim document As XmlDocument = New XmlDocument
            document.LoadXml("<root></root>")
            Dim root As XmlElement = document.DocumentElement
            Dim property_ As XmlElement = document.CreateElement("Property")
            root.AppendChild(property_)

            Dim attribute_ As XmlAttribute

            For i As Integer = 0 To redak.Table.Columns.Count - 1
                ' Cells whose text is empty are left out, and DBNull cells count as empty. A
                ' column that is present in one row can therefore be missing from the XML of
                ' another row.
                If (redak(i).ToString.Length > 0) Then
                    attribute_ = document.CreateAttribute(redak.Table.Columns(i).ColumnName)

                    Select Case redak.Table.Columns(i).GetType.ToString
                        Case "System.String"
                            attribute_.Value = redak(i).ToString
                        Case "System.Boolean"
                            attribute_.Value = redak(i).ToString
                        Case "System.Byte"
                            attribute_.Value = redak(i).ToString
                        Case "System.Int32"
                            attribute_.Value = redak(i).ToString
                        Case "System.Decimal"
                            attribute_.Value = Decimal.ToOACurrency(CDec(redak(i))).ToString
                        Case "System.DateTime"
                            attribute_.Value = CDate(redak(i)).ToBinary.ToString
                        Case Else
                            attribute_.Value = redak(i).ToString
                    End Select

                    ' The attribute is appended only after its value is set, so each column adds
                    ' at most one attribute to the single Property element.
                    property_.Attributes.Append(attribute_)
                End If
            Next

            ' InnerXml returns the whole document without an XML declaration, because LoadXml was
            ' given only the root element.
            retVal = document.InnerXml

            document = Nothing
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' Builds the same &lt;root&gt;&lt;Property .../&gt;&lt;/root&gt; shape from an object's public
    ''' properties, found by reflection. Unlike the DataRow overload, empty values still produce an
    ''' attribute, and the object itself is not checked for Nothing.
    ''' </summary>
    Public Function SerijalizirajXML(klasa As Object) As String
        Dim retVal As String = String.Empty

        Dim properties As Reflection.PropertyInfo() = klasa.GetType.GetProperties()

        Dim document As XmlDocument = New XmlDocument
        document.LoadXml("<root></root>")
        Dim root As XmlElement = document.DocumentElement
        Dim property_ As XmlElement = document.CreateElement("Property")
        root.AppendChild(property_)

        Dim attribute_ As XmlAttribute

        For Each item In properties
            ' Only writable properties that carry no custom attributes are written. Putting any
            ' attribute on a property is therefore enough to keep it out of the XML.
            If item IsNot Nothing AndAlso item.CanWrite AndAlso item.GetCustomAttributes(False).Length = 0 Then

                attribute_ = document.CreateAttribute(item.Name)

                ' The match is on the full type name, and Option Compare Text makes it
                ' case-insensitive. Nullable types and every other type fall through to Case Else
                ' and use ToString.
                Select Case item.PropertyType.ToString
                    Case "System.String"
                        attribute_.Value = item.GetValue(klasa, Nothing).ToString
                    Case "System.Boolean"
                        attribute_.Value = item.GetValue(klasa, Nothing).ToString
                    Case "System.Byte"
                        attribute_.Value = item.GetValue(klasa, Nothing).ToString
                    Case "System.Int32"
                        attribute_.Value = item.GetValue(klasa, Nothing).ToString
                    Case "System.Decimal"
                        ' ToOACurrency scales by 10000 into an Int64. For example, 12.5 is written
                        ' as "125000", and a value outside the Currency range throws
                        ' OverflowException.
                        attribute_.Value = Decimal.ToOACurrency(CDec(item.GetValue(klasa, Nothing))).ToString
                    Case "System.DateTime"
                        ' ToBinary packs the ticks and the DateTimeKind into one Int64, which
                        ' DateTime.FromBinary can turn back into the same date.
                        attribute_.Value = CDate(item.GetValue(klasa, Nothing)).ToBinary.ToString
                    Case Else
                        attribute_.Value = item.GetValue(klasa, Nothing).ToString
                End Select

                property_.Attributes.Append(attribute_)
            End If
        Next

        retVal = document.InnerXml

        document = Nothing

        Return retVal
    End Function

    ''' <summary>
    ''' The fields without S hold the visible range, which defaults to today from 00:00:00 to
    ''' 23:59:59. The S fields hold the earliest start and the latest end requested so far. The date
    ''' setters reload from the database only when a new bound goes past these.
    ''' </summary>
    Private _DatumOdS As New DateTime(Now.Year, Now.Month, Now.Day)
    Private _DatumOd As New DateTime(Now.Year, Now.Month, Now.Day)
    Private _DatumDoS As New DateTime(Now.Year, Now.Month, Now.Day, 23, 59, 59)
    Private _DatumDo As New DateTime(Now.Year, Now.Month, Now.Day, 23, 59, 59)
    ''' <summary>
    ''' -1 means no operator condition: Filter adds the IDOperater clause only for values above -1.
    ''' The S copy lets the setter skip re-filtering when the same value is set again.
    ''' </summary>
    Private _IDOperater As Integer = -1
    Private _IDOperaterS As Integer = -1
    Private _TablaPregled As DataTable
    Private _TablaRadnja As DataTable
    ''' <summary>
    ''' The SQL in this class takes the company from bOpcijeLokalno.IDTvrtke, not from this field.
    ''' </summary>
    Private _IDTvrtka As Integer

#Region "Properties"

    Public Property DatumOd As DateTime
        Get
            Return Me._DatumOd
        End Get
        Set(value As DateTime)
            ' The new start is always stored. A reload runs only when the start moves earlier than
            ' any start used before, and that reload queries the current DatumOd to DatumDo.
            ' Moving the start later only narrows the filter over rows already loaded.
            Me._DatumOd = value

            If Me._DatumOdS > Me._DatumOd Then
                Me._DatumOdS = Me._DatumOd

                ' Skips the reload while another load, write or poll has the flag set. Filter
                ' still runs below, so the view updates over the rows already in memory.
                If Not popunjavam Then
                    PopuniPregled()
                End If
            End If
            Filter()
        End Set
    End Property

    Public Property DatumDo As DateTime
        Get
            Return Me._DatumDo
        End Get
        Set(value As DateTime)
            ' Mirrors DatumOd: the database is queried again only when the end moves later than
            ' the latest end used so far. Every set still rebuilds the filter.
            Me._DatumDo = value

            If Me._DatumDoS < Me._DatumDo Then
                Me._DatumDoS = Me._DatumDo

                If Not popunjavam Then
                    PopuniPregled()
                End If
            End If
            Filter()
        End Set
    End Property

    Public Property IDOperater As Integer
        Get
            Return Me._IDOperater
        End Get
        Set(value As Integer)
            Me._IDOperater = value

            ' Filter runs only when the value differs from the previous one.
            If Me._IDOperater <> Me._IDOperaterS Then
                Me._IDOperaterS = Me._IDOperater

                Filter()
            End If
        End Set
    End Property

    Public Property TablaPregled As DataTable
        Get
            Return _TablaPregled
        End Get
        Set(ByVal value As DataTable)
            ' The table is replaced by reference. Later loads, inserts and filters work on
            ' whatever table was assigned here, so it needs the same column order as the one
            ' InicijalizirajTablice builds.
            _TablaPregled = value
        End Set
    End Property

    Public Property TablaRadnja As DataTable
        Get
            Return _TablaRadnja
        End Get
        Set(ByVal value As DataTable)
            _TablaRadnja = value
        End Set
    End Property

    Public Property IDTvrtka As Integer
        Get
            Return _IDTvrtka
        End Get
        Set(ByVal value As Integer)
            _IDTvrtka = value
            ' Listeners are told about the change before the data is reloaded, so a handler that
            ' reads TablaPregled still sees the old rows.
            NotifyPropertyChanged("IDTvrtka")

            ' DatumDo takes the current time of day, not 23:59:59. The full reload that follows
            ' therefore queries entries only up to now, while Filter still ends the visible range
            ' at 23:59:59 of the same day.
            DatumDo = Now
            PopuniPregled()
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Builds the empty schemas. It must run before PopuniRedoveRadnje and before any load, because
    ''' both of those write into these tables.
    ''' </summary>
    Private Function InicijalizirajTablice() As Byte
        Me._TablaRadnja = New DataTable("Radnje")


        With Me._TablaRadnja.Columns
            .Add("ID", GetType(Integer))
            .Add("Radnja", GetType(String))
            .Add("Checkirano", GetType(Boolean))
        End With

        With Me._TablaRadnja.Columns
            ' Action rows are added with True explicitly, so this default only matters for rows
            ' added later without a value.
            .Item("Checkirano").DefaultValue = True
        End With

        Me._TablaPregled = New DataTable("Pregled")

        ' PopuniPregled copies reader columns by position, so this order must stay in step with
        ' its SQLColumns list. Dodatno from the database lands in Opis here, and Sustav lands in
        ' sustav.
        With Me._TablaPregled.Columns
            .Add("ID", GetType(Integer))
            .Add("IDTvrtka", GetType(Integer))
            .Add("IDOperater", GetType(Integer))
            .Add("Datum", GetType(DateTime))
            .Add("Radnja", GetType(Integer))
            .Add("RefID", GetType(Integer))
            .Add("Opis", GetType(String))
            .Add("XmlOpis", GetType(String))
            .Add("sustav", GetType(Integer))
            .Add("IPAdresa", GetType(String))
        End With

        PopuniRedoveRadnje()
    End Function

    ''' <summary>
    ''' Sets Checkirano on every action except the ID -1 row. It does not call Filter, so the caller
    ''' has to do that. While the -1 row is still checked, DajStringCheckiraneRadnje still returns
    ''' an empty action filter.
    ''' </summary>
    Public Function Checkiraj(Checkirano As Boolean) As Byte
        Dim radnje As DataRow() = Me._TablaRadnja.Select("ID>-1")

        For i As Integer = 0 To radnje.Length - 1
            radnje(i).Item("Checkirano") = Checkirano
        Next

        Return 1
    End Function

    ''' <summary>
    ''' Fills the action list. The row with ID -1 works as a switch for all actions, and IDs 0 to
    ''' 126 are the codes that Upis stores in Radnja and that OdigrajPromijene dispatches on. Any
    ''' exception while adding rows is swallowed, leaving the list partly filled.
    ''' </summary>
    Private Function PopuniRedoveRadnje() As Boolean
        Dim vratiVrijednost As Boolean

        Try
            Me._TablaRadnja.Rows.Add(New Object() {-1, "Sve radnje", True})
            Me._TablaRadnja.Rows.Add(New Object() {0, "Prijava korisnika", True})
            Me._TablaRadnja.Rows.Add(New Object() {1, "Odjava korisnika", True})
            Me._TablaRadnja.Rows.Add(New Object() {2, "Aktiviranje/deaktiviranje korisnika", True})
            Me._TablaRadnja.Rows.Add(New Object() {3, "Unos artikla", True})
            Me._TablaRadnja.Rows.Add(New Object() {4, "Promjena artikla", True})
            Me._TablaRadnja.Rows.Add(New Object() {5, "Brisanje artikla", True})
            Me._TablaRadnja.Rows.Add(New Object() {6, "Unos usluge", True})
            Me._TablaRadnja.Rows.Add(New Object() {7, "Promjena usluge", True})
            Me._TablaRadnja.Rows.Add(New Object() {8, "Brisanje usluge", True})
            Me._TablaRadnja.Rows.Add(New Object() {9, "Unos partnera", True})
            Me._TablaRadnja.Rows.Add(New Object() {10, "Promjena partnera", True})
            Me._TablaRadnja.Rows.Add(New Object() {11, "Brisanje partnera", True})
            Me._TablaRadnja.Rows.Add(New Object() {12, "Unos operatera", True})
            Me._TablaRadnja.Rows.Add(New Object() {13, "Promjena operatera", True})
            Me._TablaRadnja.Rows.Add(New Object() {14, "Brisanje operatera", True})
            Me._TablaRadnja.Rows.Add(New Object() {15, "Unos fonda", True})
            Me._TablaRadnja.Rows.Add(New Object() {16, "Promjena fonda", True})
            Me._TablaRadnja.Rows.Add(New Object() {17, "Brisanje fonda", True})
            Me._TablaRadnja.Rows.Add(New Object() {18, "Unos grupe artikala", True})
            Me._TablaRadnja.Rows.Add(New Object() {19, "Promjena grupe artikala", True})
            Me._TablaRadnja.Rows.Add(New Object() {20, "Brisanje grupe artikala", True})
            Me._TablaRadnja.Rows.Add(New Object() {21, "Unos načina plaćanja", True})
            Me._TablaRadnja.Rows.Add(New Object() {22, "Promjena načina plaćanja", True})
            Me._TablaRadnja.Rows.Add(New Object() {23, "Brisanje načina plaćanja", True})
            Me._TablaRadnja.Rows.Add(New Object() {24, "Unos grupiranog artikla", True})
            Me._TablaRadnja.Rows.Add(New Object() {25, "Promjena grupiranog artikla", True})
            Me._TablaRadnja.Rows.Add(New Object() {26, "Brisanje grupiranog artikla", True})
            Me._TablaRadnja.Rows.Add(New Object() {27, "Unos normativa", True})
            Me._TablaRadnja.Rows.Add(New Object() {28, "Promjena normativa", True})
            Me._TablaRadnja.Rows.Add(New Object() {29, "Brisanje normativa", True})
            Me._TablaRadnja.Rows.Add(New Object() {30, "Unos poreza", True})
            Me._TablaRadnja.Rows.Add(New Object() {31, "Promjena poreza", True})
            Me._TablaRadnja.Rows.Add(New Object() {32, "Brisanje poreza", True})
            Me._TablaRadnja.Rows.Add(New Object() {33, "Unos predloška narudžbenice", True})
            Me._TablaRadnja.Rows.Add(New Object() {34, "Unos predloška ponude", True})
            Me._TablaRadnja.Rows.Add(New Object() {35, "Unos predloška otrpemnice", True})
            Me._TablaRadnja.Rows.Add(New Object() {36, "Unos predloška računa", True})
            Me._TablaRadnja.Rows.Add(New Object() {37, "Promjena predloška narudžbenice", True})
            Me._TablaRadnja.Rows.Add(New Object() {38, "Promjena predloška ponude", True})
            Me._TablaRadnja.Rows.Add(New Object() {39, "Promjena predloška otrpemnice", True})
            Me._TablaRadnja.Rows.Add(New Object() {40, "Promjena predloška računa", True})
            Me._TablaRadnja.Rows.Add(New Object() {41, "Brisanje predloška narudžbenice", True})
            Me._TablaRadnja.Rows.Add(New Object() {42, "Brisanje predloška ponude", True})
            Me._TablaRadnja.Rows.Add(New Object() {43, "Brisanje predloška otrpemnice", True})
            Me._TablaRadnja.Rows.Add(New Object() {44, "Brisanje predloška računa", True})
            Me._TablaRadnja.Rows.Add(New Object() {45, "Unos otpremnice robe", True})
            Me._TablaRadnja.Rows.Add(New Object() {46, "Promjena otpremnice robe", True})
            Me._TablaRadnja.Rows.Add(New Object() {47, "Brisanje otpremnice robe", True})
            Me._TablaRadnja.Rows.Add(New Object() {48, "Unos dostavnice dobavljača", True})
            Me._TablaRadnja.Rows.Add(New Object() {49, "Promjena dostavnice dobavljača", True})
            Me._TablaRadnja.Rows.Add(New Object() {50, "Brisanje dostavnice dobavljača", True})
            Me._TablaRadnja.Rows.Add(New Object() {51, "Unos izlaznog računa", True})
            Me._TablaRadnja.Rows.Add(New Object() {52, "Promjena izlaznog računa", True})
            Me._TablaRadnja.Rows.Add(New Object() {53, "Brisanje izlaznog računa", True})
            Me._TablaRadnja.Rows.Add(New Object() {54, "Unos inventure", True})
            Me._TablaRadnja.Rows.Add(New Object() {55, "Promjena inventure", True})
            Me._TablaRadnja.Rows.Add(New Object() {56, "Brisanje inventure", True})
            Me._TablaRadnja.Rows.Add(New Object() {57, "Unos narudžbenice", True})
            Me._TablaRadnja.Rows.Add(New Object() {58, "Promjena narudžbenice", True})
            Me._TablaRadnja.Rows.Add(New Object() {59, "Brisanje narudžbenice", True})
            Me._TablaRadnja.Rows.Add(New Object() {60, "Unos avansnog računa", True})
            Me._TablaRadnja.Rows.Add(New Object() {61, "Promjena avansnog računa", True})
            Me._TablaRadnja.Rows.Add(New Object() {62, "Brisanje avansnog računa", True})
            Me._TablaRadnja.Rows.Add(New Object() {63, "Unos ponude", True})
            Me._TablaRadnja.Rows.Add(New Object() {64, "Promjena ponude", True})
            Me._TablaRadnja.Rows.Add(New Object() {65, "Brisanje ponude", True})
            Me._TablaRadnja.Rows.Add(New Object() {66, "Unos povratnice dobavljaču", True})
            Me._TablaRadnja.Rows.Add(New Object() {67, "Promjena povratnice dobavljaču", True})
            Me._TablaRadnja.Rows.Add(New Object() {68, "Brisanje povratnice dobavljaču", True})
            Me._TablaRadnja.Rows.Add(New Object() {69, "Unos povratnice kupca", True})
            Me._TablaRadnja.Rows.Add(New Object() {70, "Promjena povratnice kupca", True})
            Me._TablaRadnja.Rows.Add(New Object() {71, "Brisanje povratnice kupca", True})
            Me._TablaRadnja.Rows.Add(New Object() {72, "Unos ulaznog računa", True})
            Me._TablaRadnja.Rows.Add(New Object() {73, "Promjena ulaznog računa", True})
            Me._TablaRadnja.Rows.Add(New Object() {74, "Brisanje ulaznog računa", True})
            Me._TablaRadnja.Rows.Add(New Object() {75, "Unos bankovnog izvoda", True})
            Me._TablaRadnja.Rows.Add(New Object() {76, "Brisanje bankovnog izvoda", True})
            Me._TablaRadnja.Rows.Add(New Object() {77, "Storno otpremnice", True})
            Me._TablaRadnja.Rows.Add(New Object() {78, "Renumeracija otpremnica", True})
            Me._TablaRadnja.Rows.Add(New Object() {79, "Storno dostavnice dobavljača", True})
            Me._TablaRadnja.Rows.Add(New Object() {80, "Renumeracija dostavnica dobavljača", True})
            Me._TablaRadnja.Rows.Add(New Object() {81, "Storno izlaznog računa", True})
            Me._TablaRadnja.Rows.Add(New Object() {82, "Renumeracija izlaznih računa", True})
            Me._TablaRadnja.Rows.Add(New Object() {83, "Storno narudžbenice", True})
            Me._TablaRadnja.Rows.Add(New Object() {84, "Renumeracija narudžbenica", True})
            Me._TablaRadnja.Rows.Add(New Object() {85, "Storno ponude", True})
            Me._TablaRadnja.Rows.Add(New Object() {86, "Renumeracija ponuda", True})
            Me._TablaRadnja.Rows.Add(New Object() {87, "Storno povratnice dobavljaču", True})
            Me._TablaRadnja.Rows.Add(New Object() {88, "Renumeracija povratnica dobavljaču", True})
            Me._TablaRadnja.Rows.Add(New Object() {89, "Storno povratnice kupca", True})
            Me._TablaRadnja.Rows.Add(New Object() {90, "Renumeracija povratnica kupaca", True})
            Me._TablaRadnja.Rows.Add(New Object() {91, "Storno ulaznog računa", True})
            Me._TablaRadnja.Rows.Add(New Object() {92, "Renumeracija ulaznih računa", True})
            Me._TablaRadnja.Rows.Add(New Object() {93, "Unos uplate po izlaznom računu", True})
            Me._TablaRadnja.Rows.Add(New Object() {94, "Brisanje uplate izlaznom po računu", True})
            Me._TablaRadnja.Rows.Add(New Object() {95, "Unos isplate po ulaznom računu", True})
            Me._TablaRadnja.Rows.Add(New Object() {96, "Brisanje isplate po ulaznom računu", True})
            Me._TablaRadnja.Rows.Add(New Object() {97, "Unos ili promjena tečaja", True})
            Me._TablaRadnja.Rows.Add(New Object() {98, "Brisanje tečaja", True})
            Me._TablaRadnja.Rows.Add(New Object() {99, "Unos ili promijena valute", True})
            Me._TablaRadnja.Rows.Add(New Object() {100, "Brisanje valute", True})
            Me._TablaRadnja.Rows.Add(New Object() {101, "Unos servisne primke", True})
            Me._TablaRadnja.Rows.Add(New Object() {102, "Promjena servisne primke", True})
            Me._TablaRadnja.Rows.Add(New Object() {103, "Brisanje servisne primke", True})
            Me._TablaRadnja.Rows.Add(New Object() {104, "Unos servisnog radnog naloga", True})
            Me._TablaRadnja.Rows.Add(New Object() {105, "Promjena servisnog radnog naloga", True})
            Me._TablaRadnja.Rows.Add(New Object() {106, "Brisanje servisnog radnog naloga", True})
            Me._TablaRadnja.Rows.Add(New Object() {107, "Unos servisne otpremnice", True})
            Me._TablaRadnja.Rows.Add(New Object() {108, "Promjena servisne otpremnice", True})
            Me._TablaRadnja.Rows.Add(New Object() {109, "Brisanje servisne otpremnice", True})
            Me._TablaRadnja.Rows.Add(New Object() {110, "Unos mjere", True})
            Me._TablaRadnja.Rows.Add(New Object() {111, "Promjena mjere", True})
            Me._TablaRadnja.Rows.Add(New Object() {112, "Brisanje mjere", True})
            Me._TablaRadnja.Rows.Add(New Object() {113, "Unos skladišta", True})
            Me._TablaRadnja.Rows.Add(New Object() {114, "Promjena skladišta", True})
            Me._TablaRadnja.Rows.Add(New Object() {115, "Brisanje skladišta", True})
            Me._TablaRadnja.Rows.Add(New Object() {116, "Unos vozila", True})
            Me._TablaRadnja.Rows.Add(New Object() {117, "Promjena vozila", True})
            Me._TablaRadnja.Rows.Add(New Object() {118, "Brisanje vozila", True})
            Me._TablaRadnja.Rows.Add(New Object() {119, "Unos grupe partnera", True})
            Me._TablaRadnja.Rows.Add(New Object() {120, "Promjena grupe partnera", True})
            Me._TablaRadnja.Rows.Add(New Object() {121, "Brisanje grupe partnera", True})
            Me._TablaRadnja.Rows.Add(New Object() {122, "Unos radnog naloga proizvodnje", True})
            Me._TablaRadnja.Rows.Add(New Object() {123, "Promjena radnog naloga proizvodnje", True})
            Me._TablaRadnja.Rows.Add(New Object() {124, "Brisanje radnog naloga proizvodnje", True})
            Me._TablaRadnja.Rows.Add(New Object() {125, "Storno radnog naloga proizvodnje", True})
            Me._TablaRadnja.Rows.Add(New Object() {126, "Promjena statusa radnog naloga proizvodnje", True})

        Catch ex As Exception

        End Try

        Return vratiVrijednost
    End Function

    ''' <summary>
    ''' The highest log ID already accounted for. provjeriPromijene treats rows above it as new, and
    ''' -1 means no cut-off is known.
    ''' </summary>
    Private _ZadnjiID As Integer = -1

    ''' <summary>
    ''' Takes MAX(ID) over the in-memory rows. For example, rows with IDs 3, 7 and 12 give 12. On an
    ''' empty table Compute returns DBNull, CInt throws, and the catch sets -1.
    ''' </summary>
    Private Function DajZadnjID() As Byte
        Try
            _ZadnjiID = CInt(_TablaPregled.Compute("MAX(ID)", String.Empty))
        Catch ex As Exception
            _ZadnjiID = -1
        End Try
    End Function

    ''' <summary>
    ''' Reads the highest ID stored in the database for the current company. When the table is
    ''' empty, the query returns DBNull or an error occurs, _ZadnjiID keeps its previous value.
    ''' </summary>
    Public Function BazaDajZadnjiID() As Byte
        Using conn As New SQLiteConnection(bOpcijeLokalno.ConnectionStringLog)
            Try
                conn.Open()

                ' The company ID is an integer and is joined straight into the SQL text, for
                ' example "... WHERE IDTvrtka = 4".
                Dim cmd As New SQLiteCommand("SELECT max(ID) from Povijest WHERE IDTvrtka = " & Module1.bOpcijeLokalno.IDTvrtke.ToString, conn)
                Dim obj As Object = cmd.ExecuteScalar

                If obj IsNot Nothing AndAlso Not obj.Equals(DBNull.Value) Then
                    _ZadnjiID = CInt(obj)
                End If
            Catch ex As Exception
            Finally
                conn.Close()
                conn.Dispose()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Makes sure the Povijest table exists. It counts sqlite_master entries of type table named
    ''' Povijest and creates the table when the count is not 1. A failure is shown in a message box
    ''' instead of being thrown.
    ''' </summary>
    Private Function ProvijeriBazu() As Boolean
        Dim vratiVrijednost As Boolean

        Using conn As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionStringLog)
            Dim msg As String = String.Empty
            Try
                conn.Open()

                Dim cmd As SQLite.SQLiteCommand = New SQLite.SQLiteCommand("SELECT COUNT(*) FROM SQLITE_MASTER where type='table' AND name='Povijest'", conn)

                Dim rez As Boolean
                Dim obj As Object = cmd.ExecuteScalar

                ' SQLite returns COUNT(*) as a 64-bit integer, so CInt converts it. Exactly 1
                ' means the table is present.
                If obj IsNot Nothing AndAlso obj.ToString.Length > 0 Then
                    If CInt(obj) = 1 Then
                        rez = True
                    Else
                        rez = False
                    End If
                Else
                    rez = False
                End If

                If Not rez Then
                    ' IF NOT EXISTS keeps the statement harmless if the table already exists.
                    ' AUTOINCREMENT makes SQLite hand out ever-increasing IDs that are never
                    ' reused, which the ID-based cut-off in polling relies on.
                    cmd.CommandText = "CREATE  TABLE  IF NOT EXISTS Povijest (ID INTEGER PRIMARY KEY  AUTOINCREMENT  NOT NULL , IDTvrtka INTEGER  NOT NULL, IDOperater INTEGER NOT NULL  , Datum DATETIME NOT NULL , Radnja INTEGER NOT NULL,Dodatno TEXT, XmlOpis TEXT,sustav INTEGER DEFAULT -1, RefID INTEGER DEFAULT -1, IPAdresa TEXT NOT NULL)"
                    cmd.ExecuteNonQuery()
                End If

            Catch ex As Exception
                msg = ex.Message
            Finally
                conn.Close()
            End Try

            ' The message box is shown only after the Finally has closed the connection, so the
            ' dialog does not keep the database open.
            If msg.Length > 0 Then
                MsgBox(msg)
            End If

        End Using

        Return vratiVrijednost
    End Function

    ''' <summary>
    ''' Has two modes. A full load clears _TablaPregled and reads the company's entries between
    ''' DatumOd and DatumDo. The top-up mode (dopunjavam) adds only entries above _ZadnjiID that are
    ''' not already in memory. Returns True once at least one row was read. Errors are swallowed,
    ''' leaving the rows read so far.
    ''' </summary>
    Public Function PopuniPregled(Optional dopunjavam As Boolean = False) As Boolean
        ' Position matters: each reader field is copied into the DataTable column at the same
        ' index.
        Const SQLColumns As String = "ID, IDTvrtka, IDOperater, Datum, Radnja, RefID, Dodatno, XmlOpis, Sustav, IPAdresa"
        Const SQLFrom As String = "FROM Povijest"
        Const SQLWhere As String = "WHERE IDTvrtka ="
        Dim vratiVrijednost As Boolean = False

        popunjavam = True

        Using conn As New SQLiteConnection(bOpcijeLokalno.ConnectionStringLog)
            Try
                conn.Open()

                ' Produces text such as "SELECT ... FROM Povijest WHERE IDTvrtka =4", which the
                ' mode-specific conditions are then appended to.
                Dim sql As String = "SELECT " & SQLColumns & " " & SQLFrom & " " & SQLWhere & Module1.bOpcijeLokalno.IDTvrtke.ToString
                Dim SQLCommand As SQLiteCommand

                Dim radniRedovi As DataRow()

                If dopunjavam Then
                    ' With a cut-off of -1 no ID condition is added, and the top-up mode has no
                    ' date condition either. The query then covers the company's whole history,
                    ' minus the rows already in memory.
                    If _ZadnjiID > -1 Then
                        sql = sql & " AND ID > " & _ZadnjiID.ToString
                    End If

                    ' Rows that Upis has added locally above the cut-off are left out so they are
                    ' not duplicated. Example: with a cut-off of 100 and local rows 101 and 103,
                    ' the query becomes "... AND ID > 100 AND ID NOT IN (101,103)" and returns
                    ' 102, 104 and later.
                    radniRedovi = _TablaPregled.Select("ID >" & _ZadnjiID.ToString)
                    If radniRedovi.Length > 0 Then
                        Dim prvi As Boolean = False
                        Dim ListaID As String = "("
                        For i As Integer = 0 To radniRedovi.Length - 1
                            If prvi Then
                                ListaID = ListaID & "," & radniRedovi(i)("ID").ToString
                            Else
                                ListaID = ListaID & radniRedovi(i)("ID").ToString
                                prvi = True
                            End If
                        Next
                        ListaID = ListaID & ")"

                        sql = sql & " AND ID NOT IN " & ListaID
                    End If
                Else
                    ' Only a full load clears the table. Top-up keeps the existing rows and
                    ' appends to them.
                    _TablaPregled.Rows.Clear()

                    sql = sql & " AND Datum BETWEEN @DatumOd And @DatumDo"
                End If

                ' Both modes order by Datum, so rows are appended in time order.
                sql = sql & " ORDER BY Datum"

                SQLCommand = New SQLiteCommand(sql, conn)

                ' Parameters are bound only in full-load mode, because only that SQL contains the
                ' @DatumOd and @DatumDo placeholders.
                If Not dopunjavam Then
                    With SQLCommand.Parameters
                        .Clear()
                        .AddWithValue("@DatumOd", Me._DatumOd)
                        .AddWithValue("@DatumDo", Me._DatumDo)
                    End With
                End If

                Dim rdr As SQLiteDataReader =
                    SQLCommand.ExecuteReader

                Dim radniRed As DataRow = Nothing
                Dim ii As Integer

                While (rdr.Read())
                    radniRed = _TablaPregled.NewRow

                    For ii = 0 To rdr.FieldCount - 1
                        ' NULL database values arrive as DBNull and are stored as such in the
                        ' DataRow.
                        radniRed(ii) = rdr.Item(ii)
                    Next

                    _TablaPregled.Rows.Add(radniRed)

                    vratiVrijednost = True
                End While
                rdr.Close()
                rdr = Nothing
            Catch ex As Exception
            Finally
                conn.Close()
                conn.Dispose()
                ' The flag is cleared in Finally, so a failed query still lets later date changes
                ' and polls run.
                popunjavam = False
            End Try
        End Using

        Return vratiVrijednost
    End Function

    ''' <summary>
    ''' Inserts one log entry and mirrors it into _TablaPregled with the ID the database assigned.
    ''' Empty or Nothing mDodatno and mXmlOpis are stored as NULL, and a RefID below 0 is stored as
    ''' NULL. mIDRadnja and sustav are joined into the SQL as numbers. Any failure rolls the
    ''' transaction back and shows a message box instead of throwing.
    ''' </summary>
    Public Function Upis(ByVal mIDRadnja As Integer _
                                      , ByVal mDodatno As String _
                                      , ByVal mXmlOpis As String _
                                      , ByVal mRefID As Integer _
                                      , ByVal sustav As Integer) As Byte
        Dim vratiGa As Byte
        Dim SQLTransaction As SQLiteTransaction = Nothing

        Using conn As New SQLiteConnection(bOpcijeLokalno.ConnectionStringLog)
            Try
                popunjavam = True

                conn.Open()

                SQLTransaction = conn.BeginTransaction

                Dim radniRed As DataRow = Me._TablaPregled.NewRow
                ' The INSERT and SELECT last_insert_rowid() share one command, so ExecuteScalar
                ' returns the ID SQLite just assigned on this connection.
                Dim orLiteCmd As New SQLiteCommand("INSERT INTO Povijest (IDTvrtka, IDOperater, Datum, Radnja, Dodatno, RefID, XmlOpis, sustav, IPAdresa) VALUES (@IDTvrtka, @TrenutniOperater, @Datum, " &
                                                   mIDRadnja.ToString &
                                                   ", @Dodatno, @RefID, @XmlOpis, " & sustav.ToString & ", @IPAdresa);SELECT last_insert_rowid() ", conn)

                With orLiteCmd.Parameters
                    .AddWithValue("@IDTvrtka", bOpcijeLokalno.IDTvrtke)
                    radniRed("IDTvrtka") = bOpcijeLokalno.IDTvrtke

                    .AddWithValue("@TrenutniOperater", bOpcijeLokalno.IDOperater)
                    radniRed("IDOperater") = bOpcijeLokalno.IDOperater

                    radniRed("Radnja") = mIDRadnja
                    radniRed("sustav") = sustav

                    .AddWithValue("@Datum", Now)
                    radniRed("Datum") = Now

                    If Not mDodatno Is Nothing AndAlso mDodatno.Length > 0 Then
                        .AddWithValue("@Dodatno", mDodatno)
                        ' The text goes into the in-memory Opis column, the same place
                        ' PopuniPregled puts the database's Dodatno column, so rows written here
                        ' and rows loaded later look alike.
                        radniRed("Opis") = mDodatno
                    Else
                        .AddWithValue("@Dodatno", DBNull.Value)
                    End If

                    If mRefID > -1 Then
                        .AddWithValue("@RefID", mRefID)
                        ' When RefID is -1 or below, the in-memory column is left unset and stays
                        ' DBNull, which matches the NULL written to the database.
                        radniRed("RefID") = mRefID
                    Else
                        .AddWithValue("@RefID", DBNull.Value)
                    End If

                    If Not mXmlOpis Is Nothing AndAlso mXmlOpis.Length > 0 Then
                        .AddWithValue("@XmlOpis", mXmlOpis)
                        radniRed("XmlOpis") = mXmlOpis
                    Else
                        .AddWithValue("@XmlOpis", DBNull.Value)
                    End If

                    .AddWithValue("@IPAdresa", GetIPv4Address)

                End With

                Dim obj As Object = orLiteCmd.ExecuteScalar

                ' The row joins the table only once it has a real ID, and it is added before the
                ' commit. A NULL result takes the throw path, which rolls the insert back.
                If obj IsNot Nothing AndAlso Not obj.Equals(DBNull.Value) Then
                    radniRed("ID") = obj

                    _TablaPregled.Rows.Add(radniRed)

                    SQLTransaction.Commit()
                Else
                    Throw New Exception("Unos događaja nije uspio !!!" & vbNewLine & "Baza je vratila -1")
                End If

            Catch ex As Exception
                ' The transaction may still be Nothing if opening the connection failed, so it is
                ' checked before the rollback.
                If SQLTransaction IsNot Nothing Then
                    SQLTransaction.Rollback()
                End If

                MsgBox("Greška kod upisa u log tablicu !!!" & vbNewLine & "Opis greške :" & ex.Message,
                       MsgBoxStyle.Critical, "Greška")
            Finally
                conn.Close()
                conn.Dispose()

                SQLTransaction = Nothing

                popunjavam = False
            End Try
        End Using

        Return vratiGa
    End Function

    ''' <summary>
    ''' Builds the IN list for the action filter. It returns an empty string, meaning no action
    ''' condition, when the ID -1 row is checked. Otherwise it joins the checked IDs. For example,
    ''' with -1 unchecked and only 3 and 5 checked it returns "(3,5)". With nothing checked it
    ''' returns "()".
    ''' </summary>
    Private Function DajStringCheckiraneRadnje() As String
        Dim StringRetval As String = String.Empty
        Dim Radnja As DataRow()
        Dim prvi As Boolean

        Radnja = _TablaRadnja.Select("ID = -1")
        If Radnja.Length = 1 Then

            If Radnja(0)("Checkirano").ToString = "True" Then
                StringRetval = String.Empty
            Else
                Radnja = _TablaRadnja.Select("ID > -1")
                If Radnja.Length > 0 Then
                    StringRetval = "("
                    prvi = False

                    For i As Integer = 0 To Radnja.Length - 1
                        If Radnja(i)("Checkirano").ToString = "True" Then
                            If prvi Then
                                StringRetval = StringRetval & "," & Radnja(i)("ID").ToString
                            Else
                                StringRetval = StringRetval & Radnja(i)("ID").ToString
                                prvi = True
                            End If
                        End If
                    Next
                    StringRetval = StringRetval & ")"
                End If
            End If
        Else
            ' When there is no ID -1 row, the checked rows alone decide the list, built the same
            ' way as above.
            Radnja = _TablaRadnja.Select("ID > -1")
            If Radnja.Length > 0 Then
                StringRetval = "("
                prvi = False
                For i As Integer = 0 To Radnja.Length - 1
                    If Radnja(i)("Checkirano").ToString = "True" Then
                        If prvi Then
                            StringRetval = StringRetval & "," & Radnja(i)("ID").ToString
                        Else
                            StringRetval = StringRetval & Radnja(i)("ID").ToString
                            prvi = True
                        End If
                    End If
                Next
                StringRetval = StringRetval & ")"
            End If

        End If

        Return StringRetval
    End Function

    ''' <summary>
    ''' Carries progress text while polling and replaying. It is raised on whichever thread calls
    ''' provjeriPromijene.
    ''' </summary>
    Public Event Azuriranje(ByVal info As String)

    ''' <summary>
    ''' Replays the new log rows into the other in-memory tables. Each code group works the same
    ''' way: the delete code removes the row by RefID, the other codes reload it by RefID, and the
    ''' renumbering codes reload everything with -1. Article IDs, and IDs of documents that list
    ''' articles, are gathered so that articles are refreshed once at the end.
    ''' </summary>
    Private Function OdigrajPromijene() As Boolean
        ' Each array grows by one slot per collected ID with ReDim Preserve, and its counter holds
        ' both the used length and the next index.
        Dim IDRadnji() As Integer = Nothing
        Dim countIDRadnji As Integer = 0

        Dim idPovrata() As Integer = Nothing
        Dim pKupac As Integer = 0
        Dim idPovratDob() As Integer = Nothing
        Dim countIDPovratDob As Integer = 0
        Dim idDostDojete() As Integer = Nothing
        Dim countIDDostDojete As Integer = 0
        Dim idUfakture() As Integer = Nothing
        Dim countUFakture As Integer = 0

        Dim idDostavnicaServer() As Integer = Nothing
        Dim countDostavnicaServer As Integer = 0
        Dim idDostavnicaLocal() As Integer = Nothing
        Dim countDostavnicaLocal As Integer = 0

        Dim idFakturaServer() As Integer = Nothing
        Dim countFakturaServer As Integer = 0
        Dim idFakturaLocal() As Integer = Nothing
        Dim countFakturaLocal As Integer = 0

        ' Takes every row above the cut-off, sorted by Datum, so changes are applied in the order
        ' they happened. This includes rows that Upis added locally since the last check.
        Dim changeRowsArtikal As DataRow() = _TablaPregled.Select("ID > " & Me._ZadnjiID.ToString, "Datum")

        Dim idRefID As Integer = -1
        Dim idRadnja As Integer = -1

        Dim RefID As String

        For i As Integer = 0 To changeRowsArtikal.Length - 1
            idRadnja = CInt(changeRowsArtikal(i)("Radnja"))
            Select Case idRadnja
                Case 3, 4, 5 'artikli
                    RaiseEvent Azuriranje("Popunjavam artikle")
                    idRefID = CInt(changeRowsArtikal(i)("RefID"))

                    ' Article deletions are applied at once. Inserts and changes are only
                    ' collected here, so the articles can be reloaded in one call after the loop.
                    If idRadnja = 5 Then
                        kGlavna.MrezaObrisiRedak(idRefID, kGlavna.TablaArtikli)
                    Else
                        ReDim Preserve IDRadnji(countIDRadnji)

                        IDRadnji.SetValue(idRefID, countIDRadnji)

                        countIDRadnji += 1

                    End If

                Case 6, 7, 8 'usluge
                    RaiseEvent Azuriranje("Popunjavam usluge")
                    idRefID = CInt(changeRowsArtikal(i)("RefID"))

                    If idRadnja = 8 Then
                        kGlavna.MrezaObrisiRedak(idRefID, kGlavna.TablaUsluge)
                    Else
                        kGlavna.MrezaPopuniUsluge(idRefID, "")
                    End If

                Case 9, 10, 11 'partneri
                    RaiseEvent Azuriranje("Popunjavam partnere")
                    idRefID = CInt(changeRowsArtikal(i)("RefID"))

                    If idRadnja = 11 Then
                        kGlavna.MrezaObrisiRedak(idRefID, kGlavna.TablaPartneri)
                    Else
                        kGlavna.MrezaPopuniPartnere(idRefID, "")
                    End If

                Case 12, 13, 14 'operateri
                    RaiseEvent Azuriranje("Popunjavam operatere")
                    idRefID = CInt(changeRowsArtikal(i)("RefID"))

                    If idRadnja = 14 Then
                        kGlavna.MrezaObrisiRedak(idRefID, kGlavna.TablicaDostavljaci)
                    Else
                        kGlavna.MrezaPopuniOperatere(idRefID)
                    End If

                Case 18, 19, 20 'grupe
                    RaiseEvent Azuriranje("Popunjavam grupe")
                    idRefID = CInt(changeRowsArtikal(i)("RefID"))

                    If idRadnja = 20 Then
                        kGlavna.MrezaObrisiRedak(idRefID, kGlavna.TablaGrupe)
                    Else
                        kGlavna.MrezaPopuniGrupe(idRefID)
                    End If

                Case 21, 22, 23 'vrsta placanja
                    RaiseEvent Azuriranje("Popunjavam načine plaćanja")
                    idRefID = CInt(changeRowsArtikal(i)("RefID"))

                    If idRadnja = 23 Then
                        kGlavna.MrezaObrisiRedak(idRefID, kGlavna.TablicaNacinPlacanja)
                    Else
                        kGlavna.MrezaPopuniNacinePlacanja(idRefID)
                    End If

                Case 24, 25, 26 'grupirani artikli
                    RaiseEvent Azuriranje("Popunjavam grupirane artikle")
                    idRefID = CInt(changeRowsArtikal(i)("RefID"))

                    If idRadnja = 26 Then
                        kGlavna.MrezaObrisiRedak(idRefID, kGlavna.TablicaNormativi)
                    Else
                        kGlavna.MrezaPopuniGrupiraneArtikle(idRefID)
                    End If

                Case 27, 28, 29 'normativi
                    RaiseEvent Azuriranje("Popunjavam normative")
                    idRefID = CInt(changeRowsArtikal(i)("RefID"))

                    If idRadnja = 29 Then
                        kGlavna.MrezaObrisiRedak(idRefID, kGlavna.TablicaNormativiPravi)
                    Else
                        kGlavna.MrezaPopuniNormative(idRefID, "")
                    End If

                Case 30, 31, 32 'porezi
                    RaiseEvent Azuriranje("Popunjavam poreze")
                    idRefID = CInt(changeRowsArtikal(i)("RefID"))

                    If idRadnja = 32 Then
                        kGlavna.MrezaObrisiRedak(idRefID, kGlavna.TablaPorezi)
                    Else
                        kGlavna.MrezaPopuniPoreze(idRefID)
                    End If

                ' Every code in the four template groups, deletion included, reloads the template.
                ' The first argument is 0, 1, 2 or 3 depending on the group.
                Case 33, 37, 41 'predlożak narudzbenice
                    RaiseEvent Azuriranje("Popunjavam predložak narudžbenice")
                    idRefID = CInt(changeRowsArtikal(i)("RefID"))
                    kGlavna.UcitajPredlozak(0, idRefID)

                Case 34, 38, 42 'predlozak ponude
                    RaiseEvent Azuriranje("Popunjavam predložak ponude")
                    idRefID = CInt(changeRowsArtikal(i)("RefID"))
                    kGlavna.UcitajPredlozak(1, idRefID)

                Case 35, 39, 43 'predlozak otpremnice
                    RaiseEvent Azuriranje("Popunjavam predložak otpremnice")
                    idRefID = CInt(changeRowsArtikal(i)("RefID"))
                    kGlavna.UcitajPredlozak(2, idRefID)

                Case 36, 40, 44 'predlozak fakture
                    RaiseEvent Azuriranje("Popunjavam predložak računa")
                    idRefID = CInt(changeRowsArtikal(i)("RefID"))
                    kGlavna.UcitajPredlozak(3, idRefID)

                Case 45, 46, 47, 77, 78 'otpremnica
                    RaiseEvent Azuriranje("Popunjavam otpremnice kupcima")

                    ' 45, 46 and 77 reload the single delivery note and 47 deletes it, while 78
                    ' reloads all of them. Example: code 46 with sustav 1 and RefID 12 reloads
                    ' note 12 only if kDostavnice.Sustav is 1, and puts 12 in the local list
                    ' either way.
                    If idRadnja < 78 Then
                        idRefID = CInt(changeRowsArtikal(i)("RefID"))
                        If idRadnja = 47 Then
                            kDostavnice.MrezaBrisiDostavnicu(idRefID)
                        Else
                            If kDostavnice.Sustav.ToString = changeRowsArtikal(i)("sustav").ToString Then
                                kDostavnice.Popuni(idRefID, "")
                            End If
                            ' Entries with sustav "0" go to the server list and all others to the
                            ' local list. Each list later decides which article-line table is
                            ' queried.
                            If changeRowsArtikal(i)("sustav").ToString = "0" Then
                                ReDim Preserve idDostavnicaServer(countDostavnicaServer)
                                idDostavnicaServer.SetValue(idRefID, countDostavnicaServer)
                                countDostavnicaServer += 1
                            Else
                                ReDim Preserve idDostavnicaLocal(countDostavnicaLocal)
                                idDostavnicaLocal.SetValue(idRefID, countDostavnicaLocal)
                                countDostavnicaLocal += 1
                            End If
                        End If
                    Else
                        kDostavnice.Popuni(-1, "")
                    End If

                Case 48, 49, 50, 79, 80 'ulazna otpremnica
                    RaiseEvent Azuriranje("Popunjavam dostavnice dobavljača")
                    ' 79 is handled like a change. 80 reloads every supplier delivery note, so it
                    ' needs no RefID.
                    If idRadnja < 80 Then
                        idRefID = CInt(changeRowsArtikal(i)("RefID"))
                        If idRadnja = 50 Then
                            kDostavniceDobavljaca.MrezaBrisiDostavnicu(idRefID)
                        Else
                            kDostavniceDobavljaca.Popuni(idRefID)

                            ReDim Preserve idDostDojete(countIDDostDojete)

                            idDostDojete.SetValue(idRefID, countIDDostDojete)

                            countIDDostDojete += 1
                        End If
                    Else
                        kDostavniceDobavljaca.Popuni(-1)
                    End If

                Case 51, 52, 53, 81, 82 'faktura
                    RaiseEvent Azuriranje("Popunjavam izlazne račune")
                    If idRadnja < 82 Then
                        idRefID = CInt(changeRowsArtikal(i)("RefID"))
                        If idRadnja = 53 Then
                            kFakture.MrezaBrisiFakturu(idRefID)
                        Else
                            If kFakture.Sustav.ToString = changeRowsArtikal(i)("sustav").ToString Then
                                kFakture.Popuni(idRefID, "")
                            End If
                            If changeRowsArtikal(i)("sustav").ToString = "0" Then
                                ReDim Preserve idFakturaServer(countFakturaServer)
                                idFakturaServer.SetValue(idRefID, countFakturaServer)
                                countFakturaServer += 1
                            Else
                                ReDim Preserve idFakturaLocal(countFakturaLocal)
                                idFakturaLocal.SetValue(idRefID, countFakturaLocal)
                                countFakturaLocal += 1
                            End If
                        End If
                    Else
                        ' The full reload for code 82 runs only when the entry's sustav matches
                        ' kFakture.Sustav, the same rule used for single invoices.
                        If kFakture.Sustav.ToString = changeRowsArtikal(i)("sustav").ToString Then
                            kFakture.Popuni(-1, "")
                        End If
                    End If

                Case 54, 55, 56 'inventure
                    RaiseEvent Azuriranje("Popunjavam inventure")
                    idRefID = CInt(changeRowsArtikal(i)("RefID"))

                    If idRadnja = 56 Then
                        kInventure.MrezaBrisiInventuru(idRefID)
                    Else
                        kInventure.Popuni(idRefID)
                    End If

                Case 57, 58, 59, 83, 84 'narudzbenice
                    RaiseEvent Azuriranje("Popunjavam narudžbenice")

                    If idRadnja < 84 Then
                        idRefID = CInt(changeRowsArtikal(i)("RefID"))
                        If idRadnja = 59 Then
                            kNarudzbenice.MrezaBrisiNarudzbenicu(idRefID)
                        Else
                            kNarudzbenice.Popuni(idRefID)
                        End If
                    Else
                        kNarudzbenice.Popuni(-1)
                    End If

                Case 60, 61, 62 'avansni racuni
                    RaiseEvent Azuriranje("Popunjavam račune za primljene predujmove")
                    idRefID = CInt(changeRowsArtikal(i)("RefID"))

                    If idRadnja = 62 Then
                        kAvansRacun.MrezaBrisiAvans(idRefID)
                    Else
                        kAvansRacun.Popuni(idRefID, "")
                    End If

                Case 63, 64, 65, 85, 86 'ponude
                    RaiseEvent Azuriranje("Popunjavam ponude kupcima")

                    If idRadnja < 86 Then
                        idRefID = CInt(changeRowsArtikal(i)("RefID"))
                        If idRadnja = 65 Then
                            kPonude.MrezaBrisiPonudu(idRefID)
                        Else
                            kPonude.Popuni(idRefID)
                        End If
                    Else
                        kPonude.Popuni(-1)
                    End If

                Case 66, 67, 68, 87, 88 'Povratnica dobavljač
                    RaiseEvent Azuriranje("Popunjavam povratnice dobavljaču")

                    If idRadnja < 88 Then
                        idRefID = CInt(changeRowsArtikal(i)("RefID"))
                        If idRadnja = 68 Then
                            kPovratniceDobavljacima.MrezaBrisiPovratnicu(idRefID)
                        Else
                            kPovratniceDobavljacima.Popuni(idRefID)

                            ReDim Preserve idPovratDob(countIDPovratDob)
                            idPovratDob.SetValue(idRefID, countIDPovratDob)
                            countIDPovratDob += 1
                        End If
                    Else
                        kPovratniceDobavljacima.Popuni(-1)
                    End If

                Case 69, 70, 71, 89, 90 'Povratnica kupac
                    RaiseEvent Azuriranje("Popunjavam povratnice kupaca")

                    If idRadnja < 90 Then
                        idRefID = CInt(changeRowsArtikal(i)("RefID"))
                        If idRadnja = 71 Then
                            kPovratKupci.MrezaBrisiPovratnicuKupcu(idRefID)
                        Else
                            kPovratKupci.Popuni(idRefID)

                            ReDim Preserve idPovrata(pKupac)
                            idPovrata.SetValue(idRefID, pKupac)
                            pKupac += 1
                        End If
                    Else
                        kPovratKupci.Popuni(-1)
                    End If

                Case 72, 73, 74, 91, 92 'Ulazni račun
                    RaiseEvent Azuriranje("Popunjavam ulazne račune")

                    If idRadnja < 92 Then
                        idRefID = CInt(changeRowsArtikal(i)("RefID"))
                        If idRadnja = 74 Then
                            kUFakture.MrezaBrisiUlazniRacun(idRefID)
                        Else
                            kUFakture.Popuni(idRefID)

                            ReDim Preserve idUfakture(countUFakture)

                            idUfakture.SetValue(idRefID, countUFakture)
                            countUFakture += 1
                        End If
                    Else
                        kUFakture.Popuni(-1)
                    End If

                ' A payment entry reloads the invoice it refers to, under the same sustav rule as
                ' invoice changes.
                Case 93, 94 'uplata
                    RaiseEvent Azuriranje("Popunjavam račune")
                    idRefID = CInt(changeRowsArtikal(i)("RefID"))

                    If kFakture.Sustav.ToString = changeRowsArtikal(i)("sustav").ToString Then
                        kFakture.Popuni(idRefID, "")
                    End If
                Case 95, 96 'isplata
                    RaiseEvent Azuriranje("Popunjavam ulazne račune")
                    idRefID = CInt(changeRowsArtikal(i)("RefID"))
                    kUFakture.Popuni(idRefID)

                ' Every exchange-rate entry reloads the whole list, and its RefID is ignored.
                Case 97, 98 'tecaj
                    RaiseEvent Azuriranje("Popunjavam tečajnu listu")
                    bTecaj.Popuni()

                Case 99, 100 'valuta
                    RaiseEvent Azuriranje("Popunjavam tečajnu listu")

                    idRefID = CInt(changeRowsArtikal(i)("RefID"))

                    If idRadnja = 100 Then
                        kGlavna.MrezaObrisiRedak(idRefID, kGlavna.TablicaValute)
                    Else
                        kGlavna.MrezaPopuniValute(idRefID)
                    End If

                Case 101, 102, 103 'Servis Primka
                    RaiseEvent Azuriranje("Popunjavam servisne primke")

                    idRefID = CInt(changeRowsArtikal(i)("RefID"))

                    If idRadnja = 103 Then
                        bServisPrimke.MrezaBrisiServisPrimka(idRefID)
                    Else
                        bServisPrimke.Popuni(idRefID)
                    End If

                Case 104, 105, 106 'servisni radni nalog
                    RaiseEvent Azuriranje("Popunjavam servisne radne naloge")

                    idRefID = CInt(changeRowsArtikal(i)("RefID"))

                    If idRadnja = 106 Then
                        bServisRadniNalog.MrezaBrisiServisNalog(idRefID)
                    Else
                        bServisRadniNalog.Popuni(idRefID)
                    End If

                Case 107, 108, 109 'servisna otpremnica
                    RaiseEvent Azuriranje("Popunjavam servisne otpremnice")
                    idRefID = CInt(changeRowsArtikal(i)("RefID"))

                    If idRadnja = 109 Then
                        bServisOtpremnice.MrezaBrisiServisOtpremnica(idRefID)
                    Else
                        bServisOtpremnice.Popuni(idRefID)
                    End If

                Case 110, 111, 112 'Mjerne jedinice

                    RaiseEvent Azuriranje("Popunjavam mjerne jedinice")

                    idRefID = CInt(changeRowsArtikal(i)("RefID"))

                    If idRadnja = 112 Then
                        kGlavna.MrezaObrisiRedak(idRefID, kGlavna.TablaMjere)
                    Else
                        kGlavna.MrezaPopuniMjere(idRefID)
                    End If

                Case 113, 114, 115 'mjesto troska

                    RaiseEvent Azuriranje("Popunjavam skladišta")

                    idRefID = CInt(changeRowsArtikal(i)("RefID"))

                    If idRadnja = 115 Then
                        kGlavna.MrezaObrisiRedak(idRefID, kGlavna.TablicaSkladista)
                    Else
                        kGlavna.MrezaPopuniSkladista(idRefID)
                    End If

                Case 116, 117, 118 'vozila

                    RaiseEvent Azuriranje("Popunjavam vozila")

                    idRefID = CInt(changeRowsArtikal(i)("RefID"))

                    If idRadnja = 118 Then
                        kGlavna.MrezaObrisiRedak(idRefID, kGlavna.TablicaVozila)
                    Else
                        kGlavna.MrezaPopuniVozila(idRefID)
                    End If

                Case 119, 120, 121 'grupa partnera

                    RaiseEvent Azuriranje("Popunjavam grupe partnera")

                    idRefID = CInt(changeRowsArtikal(i)("RefID"))

                    If idRadnja = 121 Then
                        kGlavna.MrezaObrisiRedak(idRefID, kGlavna.TablicaGrupePartnera)
                    Else
                        kGlavna.MrezaPopuniGrupePartnera(idRefID)
                    End If

                ' Each production-order code first fully refreshes the finished-goods stock and
                ' only then handles the order itself.
                Case 122, 123, 124, 125, 126  'radni nalog proizvodnje

                    RaiseEvent Azuriranje("Popunjavam skladište gotovih proizvoda")
                    kGlavna.MrezaPopuniSkladisteGotoviProizvodi(-1, -1)

                    RaiseEvent Azuriranje("Popunjavam radni nalog proizvodnje")

                    idRefID = CInt(changeRowsArtikal(i)("RefID"))

                    If idRadnja = 124 Then
                        bRadniNalog.MrezaBrisiRadniNalog(idRefID)
                    Else
                        bRadniNalog.Popuni(idRefID)
                    End If
            End Select
        Next

        RefID = String.Empty

        ' When any article code appeared, only those article IDs are passed on, and the
        ' document-based list below is not built in that pass.
        If countIDRadnji > 0 Then
            RefID = Module1.DajIndexiSqlIn(IDRadnji)
            If RefID.Length > 0 Then
                kGlavna.MrezaPopuniArtikle(-1, RefID)
            End If
        Else
            ' Builds a UNION of subqueries, one per kind of document collected, each returning the
            ' IDArtikal values on those documents. Example: collected customer returns and
            ' supplier notes give " SELECT IDArtikal FROM PovratKupciArtikli WHERE IDPovrat IN
            ' <list> UNION  SELECT IDArtikal FROM DostavniceDobavljacaArtikli WHERE IDDostavnica
            ' IN <list>".
            If pKupac > 0 Then
                If RefID.Length > 0 Then
                    RefID = RefID & " UNION "
                End If
                RefID = RefID & " SELECT IDArtikal FROM PovratKupciArtikli WHERE IDPovrat IN " & Module1.DajIndexiSqlIn(idPovrata)
            End If

            If countIDPovratDob > 0 Then
                If RefID.Length > 0 Then
                    RefID = RefID & " UNION "
                End If
                RefID = RefID & " SELECT IDArtikal FROM PovratDobavljaciArtikli WHERE IDPovrat IN " & Module1.DajIndexiSqlIn(idPovratDob)
            End If

            If countIDDostDojete > 0 Then
                If RefID.Length > 0 Then
                    RefID = RefID & " UNION "
                End If
                RefID = RefID & " SELECT IDArtikal FROM DostavniceDobavljacaArtikli WHERE IDDostavnica IN " & Module1.DajIndexiSqlIn(idDostDojete)
            End If

            If countUFakture > 0 Then
                If RefID.Length > 0 Then
                    RefID = RefID & " UNION "
                End If
                ' For input invoices and for both kinds of delivery note and invoice, only lines
                ' with artikal = 1 contribute IDs.
                RefID = RefID & " SELECT IDArtikal FROM UFaktureArtikli WHERE artikal = 1 AND IDUFaktura IN " & Module1.DajIndexiSqlIn(idUfakture)
            End If

            If countDostavnicaServer > 0 Then
                If RefID.Length > 0 Then
                    RefID = RefID & " UNION "
                End If
                RefID = RefID & " SELECT IDArtikal FROM DostavnicaArtikli WHERE artikal = 1 AND  IDDostavnica IN " & Module1.DajIndexiSqlIn(idDostavnicaServer)
            End If

            If countDostavnicaLocal > 0 Then
                If RefID.Length > 0 Then
                    RefID = RefID & " UNION "
                End If
                RefID = RefID & " SELECT IDArtikal FROM DostavnicaMaloArtikli WHERE artikal = 1 AND  IDDostavnica IN " & Module1.DajIndexiSqlIn(idDostavnicaLocal)
            End If

            If countFakturaServer > 0 Then
                If RefID.Length > 0 Then
                    RefID = RefID & " UNION "
                End If
                RefID = RefID & " SELECT IDArtikal FROM FakturaArtikli WHERE artikal = 1 AND  IDFaktura IN " & Module1.DajIndexiSqlIn(idFakturaServer)
            End If

            If countFakturaLocal > 0 Then
                If RefID.Length > 0 Then
                    RefID = RefID & " UNION "
                End If
                RefID = RefID & " SELECT IDArtikal FROM FakturaArtikli WHERE artikal = 1 AND  IDFaktura IN " & Module1.DajIndexiSqlIn(idFakturaLocal)
            End If

            If RefID.Length > 0 Then
                ' The combined UNION is wrapped in parentheses so that it can stand as one IN
                ' operand.
                RefID = "( " & RefID & ") "
                kGlavna.MrezaPopuniArtikle(-1, RefID)
            End If

        End If

        ' Returns True whenever the loop finishes.
        Return True

    End Function

    ''' <summary>
    ''' One polling step. If a load, write or poll is already running it returns False at once.
    ''' Otherwise it fetches the entries above the cut-off, replays them if the database returned
    ''' any, then moves the cut-off to the table's current maximum. It returns True only when new
    ''' rows arrived and were replayed.
    ''' </summary>
    Public Function provjeriPromijene() As Boolean
        Dim vratiVrijednost As Boolean

        If Not popunjavam Then
            popunjavam = True

            RaiseEvent Azuriranje("Provjeravam bazu")

            ' Blocks the calling thread for a quarter of a second before reading the database.
            Threading.Thread.Sleep(250)

            ' A cut-off is taken from memory first if none is known, so the top-up query has a
            ' lower bound when the table holds rows.
            If _ZadnjiID = -1 Then
                DajZadnjID()
            End If

            If PopuniPregled(True) Then
                vratiVrijednost = OdigrajPromijene()

            End If

            ' Runs even when nothing new was found, so rows added by Upis since the last check
            ' also fall below the cut-off. If the table is empty, this sets the cut-off back to
            ' -1.
            DajZadnjID()

            RaiseEvent Azuriranje("Provjera gotova")

            popunjavam = False
        End If

        Return vratiVrijednost
    End Function

    ''' <summary>
    ''' Publishes this instance as bLog and stores the options before anything else, because every
    ''' database method reads its connection string from bOpcijeLokalno. The order matters: tables
    ''' first, then the Povijest check, then the day's load, then the cut-off. Filter is not called,
    ''' so PregledFilter stays empty until a setter or the caller calls it.
    ''' </summary>
    Public Sub New(ByVal innOpcijeLokalno As OpcijeLokalno)
        bLog = Me
        bOpcijeLokalno = innOpcijeLokalno

        InicijalizirajTablice()
        ProvijeriBazu()
        PopuniPregled()
        DajZadnjID()

        ' No entries today leaves the table empty and the cut-off at -1. The database maximum is
        ' then used, so the first poll looks only at entries written after startup.
        If _ZadnjiID = -1 Then
            BazaDajZadnjiID()
        End If
    End Sub

    ''' <summary>
    ''' Raised after each rebuild of the filter. Handlers read the new expression from
    ''' PregledFilter.
    ''' </summary>
    Public Event FilterPromijenjen()

    ''' <summary>
    ''' Builds a DataTable row-filter expression from the date range, the operator, the checked
    ''' actions and the free text. The range always covers whole days: a start of 14:20 becomes
    ''' 00:00:00 of that day, and the end becomes 23:59:59 of its day. Returns 1.
    ''' </summary>
    Public Function Filter() As Byte
        Me._GridFilter = String.Empty
        Dim RadnjeFilter As String = DajStringCheckiraneRadnje()

        Dim datumOd As New DateTime(Me._DatumOd.Year, Me._DatumOd.Month, Me._DatumOd.Day, 0, 0, 0)
        Dim datumDo As New DateTime(Me._DatumDo.Year, Me._DatumDo.Month, Me._DatumDo.Day, 23, 59, 59)

        Me._GridFilter = "Datum >= " & Vratidatum(datumOd, False, True) & " AND Datum <= " & Vratidatum(datumDo, True, True)

        ' The operator condition is added only for values above -1, so -1 shows entries from all
        ' operators.
        If Me._IDOperater > -1 Then
            Me._GridFilter = Me._GridFilter & " AND IDOperater =" & Me._IDOperater.ToString
        End If

        ' An empty action string means every action is shown. Otherwise a clause such as "Radnja
        ' IN (3,5)" is appended.
        If RadnjeFilter.Length > 0 Then
            Me._GridFilter = Me._GridFilter & " AND Radnja IN " & RadnjeFilter
        End If

        If Me._DodatniFilter.Length > 0 Then
            ' The text is matched anywhere in Opis, with single quotes doubled so that they stay
            ' inside the literal. For example, o'brien becomes "Opis LIKE '%O''BRIEN%'". Because a
            ' DataTable compares case-insensitively by default, the uppercasing does not stop
            ' lowercase matches.
            Me._GridFilter = Me._GridFilter & " AND Opis LIKE '%" & Me._DodatniFilter.ToUpper.Replace("'", "''") & "%'"
        End If

        RaiseEvent FilterPromijenjen()

        Return 1
    End Function


    ''' <summary>
    ''' The free-text filter applied to Opis. The S copy holds the last value that triggered a
    ''' rebuild.
    ''' </summary>
    Private _DodatniFilter As String = String.Empty
    Private _DodatniFilterS As String = String.Empty

    Public Property DodatniFilter() As String
        Get
            Return Me._DodatniFilter
        End Get
        Set(ByVal value As String)
            Me._DodatniFilter = value

            ' String.Compare is case-sensitive and is not affected by Option Compare Text, so
            ' changing only the case of the text still rebuilds the filter.
            If String.Compare(Me._DodatniFilter, Me._DodatniFilterS) <> 0 Then
                Me._DodatniFilterS = Me._DodatniFilter

                Filter()
            End If
        End Set
    End Property

    Private _GridFilter As String = String.Empty

    Public Property PregledFilter() As String
        Get
            Return Me._GridFilter
        End Get
        Set(ByVal value As String)
            ' A value set here stays only until the next Filter call, which rebuilds the
            ' expression from scratch.
            Me._GridFilter = value
        End Set
    End Property


#Region "Dispose"
    ' To detect redundant calls
    Private disposedValue As Boolean

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Both tables are disposed on the first call whatever the disposing argument is. Later
        ' calls find disposedValue set and do nothing.
        If Not Me.disposedValue Then
            If Me._TablaPregled IsNot Nothing Then
                Me._TablaPregled.Dispose()
            End If
            If Me._TablaRadnja IsNot Nothing Then
                Me._TablaRadnja.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region "N.A."

    ''' <summary>
    ''' Raises PropertyChanged with the given property name for data-binding listeners.
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(info))
    End Sub

#End Region


    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' Tells the runtime that no finalizer needs to run for this instance once the tables have
        ' been disposed.
        GC.SuppressFinalize(Me)
    End Sub

#End Region


    ''' <summary>
    ''' The INotifyPropertyChanged event. In this class it is raised only through
    ''' NotifyPropertyChanged when IDTvrtka is set.
    ''' </summary>
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
End Class
