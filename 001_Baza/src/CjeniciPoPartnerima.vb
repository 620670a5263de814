' Builds and stores per-partner prices (a rabat and a popust percentage) for articles, services or
' normatives, chosen by SelektiranaVrsta, either for one partner or for a group of partners at
' once. The constructor fills the partner list and creates an empty item table; setting IDPartner
' or SelektiranaVrsta to a new value reloads that item table from SQLite through PopuniProizvode.
' Edits to item rows set CanSave through the RowChanged handler, except while a load is running.
' SpremiCjenike writes rows marked with RowState 1 back to the database, and UkloniArtikle deletes
' saved prices and removes their rows. String comparisons in this file ignore case.
Option Compare Text

Imports System.Data.SQLite
Imports System.ComponentModel
Imports System.Globalization
Imports Tipovi

''' <summary>
''' Klasa zadužena za kreiranje cjenika određenog partnera.
''' </summary>
Public Class CjeniciPoPartnerima

    Implements INotifyPropertyChanged

    ''' <summary>
    ''' The initial -1 means no partner; with SkupniUnos off, PopuniProizvode then leaves the item
    ''' table empty.
    ''' </summary>
    Private _IDPartner As Integer = -1
    ''' <summary>
    ''' Last partner ID that triggered a reload; the IDPartner setter compares against it so that
    ''' setting the same ID again does not query the database.
    ''' </summary>
    Private _IDPartnerStari As Integer = -1
    ''' <summary>
    ''' True while PopuniProizvode is filling the table, so the rows it adds do not count as user
    ''' changes. It starts as True and is first cleared in PopuniProizvode's Finally block.
    ''' </summary>
    Private _Popunjavam As Boolean = True

    Private _PopustPosto As Decimal
    Private _RabatPosto As Decimal
    ''' <summary>
    ''' Quantity written as a literal into the next load query; changing it does not reload the
    ''' table on its own.
    ''' </summary>
    Private _Kolicina As Decimal = 10

    Private _SkupniUnos As Boolean
    ''' <summary>
    ''' Partner IDs used for deletes and saves when SkupniUnos is True; it has no getter and must be
    ''' set before those calls.
    ''' </summary>
    Private _IndexiPartneri() As Integer

    Private _CanSave As Boolean


    ''' <summary>
    ''' Starts at -1 while the selection starts at 0, so the first assignment of any kind, including
    ''' 0, always triggers a load.
    ''' </summary>
    Private _SelektiranaVrstaStara As Integer = -1
    Private _SelektiranaVrsta As Integer
    Private _TablicaPartneri As DataTable 'partneri koji se učitavaju na početku.
    Private _TablicaArtikli As DataTable


    Public Property PopustPosto As Decimal
        Get
            Return _PopustPosto
        End Get
        Set(value As Decimal)
            _PopustPosto = value
            NotifyPropertyChanged("PopustPosto")
        End Set
    End Property

    Public Property RabatPosto As Decimal
        Get
            Return _RabatPosto
        End Get
        Set(value As Decimal)
            _RabatPosto = value
            NotifyPropertyChanged("RabatPosto")
        End Set
    End Property

    ''' <summary>
    ''' Only used by the next PopuniProizvode call, which puts it into every row's Kolicina.
    ''' </summary>
    Public Property Kolicina As Decimal
        Get
            Return _Kolicina
        End Get
        Set(value As Decimal)
            _Kolicina = value
            NotifyPropertyChanged("Kolicina")
        End Set
    End Property

    ''' <summary>
    ''' Ako je True, cjenik se unosi za više partnera odjednom.
    ''' </summary>
    Public Property SkupniUnos As Boolean
        Get
            Return _SkupniUnos
        End Get
        Set(value As Boolean)
            _SkupniUnos = value
            NotifyPropertyChanged("SkupniUnos")
        End Set
    End Property

    ''' <summary>
    ''' Holds the group of partners for the next ObrisiArtikal or SpremiCjenike call in bulk mode.
    ''' </summary>
    Public WriteOnly Property IndexiPartneri As Integer()
        Set(value As Integer())
            _IndexiPartneri = value
        End Set
    End Property

    ''' <summary>
    ''' Označava postoje li nespremljene promjene.
    ''' </summary>
    Public Property CanSave As Boolean
        Get
            Return _CanSave
        End Get
        Set(value As Boolean)
            _CanSave = value
            NotifyPropertyChanged("CanSave")
        End Set
    End Property

    ''' <summary>
    ''' The setter assigns the value first and then reloads, because PopuniProizvode reads
    ''' _IDPartner. The constructor sets the field directly, so the first assignment of a real ID
    ''' through this property still differs from the stored old value of -1 and loads.
    ''' </summary>
    Public Property IDPartner As Integer
        Get
            Return _IDPartner
        End Get
        Set(value As Integer)
            _IDPartner = value

            If _IDPartner <> _IDPartnerStari Then
                _IDPartnerStari = _IDPartner
                PopuniProizvode()
            End If
            NotifyPropertyChanged("IDPartner")
        End Set
    End Property

    ''' <summary>
    ''' Returns the partner ID of the last reload that IDPartner started.
    ''' </summary>
    Public ReadOnly Property IDPartnerStari As Integer
        Get
            Return _IDPartnerStari


        End Get
    End Property


    ''' <summary>
    ''' 0 selects articles, 1 services and 2 normatives. That choice picks the tables in every query
    ''' here, so it must match the loaded rows when deleting or saving.
    ''' </summary>
    Public Property SelektiranaVrsta As Integer
        Get
            Return _SelektiranaVrsta
        End Get
        Set(value As Integer)
            _SelektiranaVrsta = value
            If _SelektiranaVrsta <> _SelektiranaVrstaStara Then
                _SelektiranaVrstaStara = _SelektiranaVrsta

                PopuniProizvode()

            End If

            NotifyPropertyChanged("SelektiranaVrsta")
        End Set
    End Property

    ''' <summary>
    ''' Partneri
    ''' </summary>
    ''' <value>ID, Naziv, Adresa, Mjesto, OIB</value>
    ''' <returns>ID, Naziv, Adresa, Mjesto, OIB</returns>
    Public Property TablicaPartneri As DataTable
        Get
            Return _TablicaPartneri

        End Get
        Set(value As DataTable)

        End Set
    End Property

    ''' <summary>
    ''' Artikli ili Usluge ili Normativi ovisi od promjenjive SelektiranaVrsta.
    ''' </summary>
    ''' <value>ID, Sifra, Naziv, Cijena, CijenaRabat, Kolicina, RabatIznos, Iznos, CijenaPopust, PopustIznos, Ukupno, (Aktivan), (CijenaMinusRabat)</value>
    ''' <returns>ID, Sifra, Naziv, Cijena, CijenaRabat, Kolicina, RabatIznos, Iznos, CijenaPopust, PopustIznos, Ukupno, (Aktivan), (CijenaMinusRabat)</returns>
    Public Property TablicaArtikli As DataTable
        Get
            Return _TablicaArtikli

        End Get
        Set(value As DataTable)

        End Set
    End Property


    ''' <summary>
    ''' Returns no value. It must run before anything else, because both tables and the RowChanged
    ''' handler are created here.
    ''' </summary>
    Private Function Inicijaliziraj() As Byte

        'Kreiraju se tablice
        _TablicaArtikli = New DataTable("Artikli")

        ' PopuniProizvode copies reader columns by position, so the first twelve columns here must
        ' stay in the same order as the SELECT lists there. CijenaMinusRabat is computed after the
        ' copy, and RowState keeps its default.
        With _TablicaArtikli.Columns
            .Add("ID", GetType(Integer))
            .Add("Sifra", GetType(String))
            .Add("Naziv", GetType(String))
            .Add("Cijena", GetType(Decimal))
            .Add("CijenaRabat", GetType(Decimal))
            .Add("RabatIznos", GetType(Decimal))
            .Add("Kolicina", GetType(Decimal))
            .Add("Iznos", GetType(Decimal))
            .Add("CijenaPopust", GetType(Decimal))
            .Add("PopustIznos", GetType(Decimal))
            .Add("Ukupno", GetType(Decimal))
            .Add("Aktivan", GetType(Byte))
            .Add("CijenaMinusRabat", GetType(Decimal))
            .Add("RowState", GetType(Integer))
            ' Rows start at 0. SpremiCjenike saves only rows set to 1 and sets them to 2
            ' afterwards.
            .Item("RowState").DefaultValue = 0 'State Unchanged
            .Item("RowState").AllowDBNull = False
        End With

        ' Attached here and then detached and reattached around each PopuniProizvode call.
        AddHandler _TablicaArtikli.RowChanged, AddressOf TablaArtikli_RowChanged


        _TablicaPartneri = New DataTable("Partneri")

        With _TablicaPartneri.Columns
            .Add("ID", GetType(Integer))
            .Add("Naziv", GetType(String))
            .Add("Adresa", GetType(String))
            .Add("Mjesto", GetType(String))
            .Add("OIB", GetType(String))
            .Add("c", GetType(Integer))
            .Item("c").DefaultValue = 0
        End With


        ' Copies active partners with an ID above -1, ordered by Naziv, from
        ' kGlavna.TablaPartneri. Column c stays at its default 0.
        For Each Redak As DataRow In kGlavna.TablaPartneri.Select("ID > -1 AND Aktivan = 1", "Naziv")
            If Redak("ID") > -1 Then
                Dim rowPartner As DataRow = _TablicaPartneri.NewRow
                rowPartner("ID") = Redak("ID")
                rowPartner("Naziv") = Redak("Naziv")
                rowPartner("Adresa") = Redak("Adresa")
                rowPartner("Mjesto") = Redak("Mjesto")
                rowPartner("OIB") = Redak("OIB")

                _TablicaPartneri.Rows.Add(rowPartner)

            End If
        Next

    End Function

    ''' <summary>
    ''' Marks unsaved changes for any row change made outside a load. CanSave raises
    ''' PropertyChanged, so bound controls update.
    ''' </summary>
    Private Sub TablaArtikli_RowChanged(sender As Object, e As DataRowChangeEventArgs)

        If _Popunjavam = False Then
            CanSave = True
        End If


    End Sub

    ''' <summary>
    ''' Removes the in-memory rows even when ObrisiArtikal returns False for them. The function
    ''' returns no explicit value.
    ''' </summary>
    Public Function UkloniArtikle(id() As Integer) As Boolean

        ' The text built from the IDs is appended after IN to form the filter expression.
        Dim DataRows() As DataRow = _TablicaArtikli.Select("ID IN " & DajIndexiSqlIn(id))

        If DataRows IsNot Nothing Then
            For Each redak As DataRow In DataRows
                ObrisiArtikal(redak)
                _TablicaArtikli.Rows.Remove(redak)
            Next
        End If

    End Function

    ''' <summary>
    ''' Deletes the saved price of one item for the current partner, or for every partner in
    ''' _IndexiPartneri in bulk mode. On error it logs the error, shows a message and returns False.
    ''' </summary>
    Private Function ObrisiArtikal(redak As DataRow) As Boolean

        Using veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                veza.Open()

                Dim sql As String = String.Empty

                Select Case _SelektiranaVrsta
                    Case 0
                        sql = "DELETE FROM ArtikliCjenici WHERE IDArtikal =" & redak("ID").ToString

                    Case 1
                        sql = "DELETE FROM UslugeCjenici WHERE IDUsluga =" & redak("ID").ToString

                    Case 2
                        sql = "DELETE FROM NormativiPraviCjenici WHERE IDNormativ =" & redak("ID").ToString
                End Select

                ' In bulk mode the item's price is removed for the whole group in one statement.
                If _SkupniUnos Then
                    sql += " AND IDPartner IN " & DajIndexiSqlIn(_IndexiPartneri)
                Else
                    sql += " AND IDPartner =" & _IDPartner.ToString
                End If

                Call New SQLiteCommand(sql, veza).ExecuteNonQuery()
                Return True

            Catch ex As Exception
                bLogger.Error(ex.ToString)
                MsgBox("Došlo je do greške kod brisanja popusta  !!!" & vbNewLine & _
                       "Opis greške : " & ex.Message)
                Return False
            Finally
                veza.Close()
            End Try
        End Using

    End Function

    ''' <summary>
    ''' Saves rows with RowState 1 for each target partner. For every partner and every block of up
    ''' to 100 items, it deletes the old prices and inserts the current CijenaRabat and CijenaPopust
    ''' in one transaction. Any exception stops the remaining blocks, is logged and shown, and makes
    ''' the function return False.
    ''' </summary>
    Public Function SpremiCjenike() As Boolean

        Dim rowUpdate As DataRow() = _TablicaArtikli.Select("RowState = 1")

        Dim strRowsSqlIn As String = DajDataRowsSqlIn(rowUpdate, "ID")

        Dim multiSelektiran() As Integer

        ' In single mode the one partner is wrapped in an array so both modes share the same loop.
        If _SkupniUnos Then
            multiSelektiran = _IndexiPartneri
        Else
            multiSelektiran = New Integer() {_IDPartner}
        End If
        'Inače delete pa insert sve :)

        Using veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                veza.Open()

                For Each m_id_partner As Integer In multiSelektiran

                    'Obrađuje se po 100 stavki odjednom zbog IN klauzule.
                    For i As Integer = 0 To rowUpdate.Length - 1 Step 100

                        ' With 250 changed rows, i takes the values 0, 100 and 200, and the blocks
                        ' hold 100, 100 and 50 rows. With no changed rows nothing is written, but
                        ' CanSave is still cleared.
                        Dim itemovi() As DataRow = rowUpdate.Skip(i).Take(100).ToArray()

                        Dim itemSqlIn As String = DajDataRowsSqlIn(itemovi, "ID")

                        Dim sql As String = String.Empty

                        Select Case _SelektiranaVrsta
                            Case 0
                                ' The DELETE and the multi-row INSERT run as one command text
                                ' separated by a semicolon, so old prices for these items are
                                ' replaced rather than duplicated.
                                sql = "DELETE FROM ArtikliCjenici WHERE IDArtikal IN " & itemSqlIn & " AND IDPartner = " & m_id_partner
                                sql &= "; INSERT INTO ArtikliCjenici (IDArtikal, IDPartner, CijenaRabat, CijenaPopust) VALUES "

                            Case 1
                                sql = "DELETE FROM UslugeCjenici WHERE IDUsluga IN " & itemSqlIn & " AND IDPartner = " & m_id_partner
                                sql &= "; INSERT INTO UslugeCjenici (IDUsluga, IDPartner, CijenaRabat, CijenaPopust) VALUES "

                            Case 2
                                sql = "DELETE FROM NormativiPraviCjenici WHERE IDNormativ IN " & itemSqlIn & " AND IDPartner = " & m_id_partner
                                sql &= "; INSERT INTO NormativiPraviCjenici (IDNormativ, IDPartner, CijenaRabat, CijenaPopust) VALUES "

                        End Select

                        With veza
                            ' Each block commits on its own, so blocks committed before an error
                            ' stay saved in the database.
                            Using transakcija = .BeginTransaction
                                Using cmd = New SQLiteCommand(String.Empty, veza, transakcija)
                                    Dim stringValues As New List(Of String)()

                                    For Each redak As DataRow In itemovi

                                        ' The name joins the partner ID and the item ID, for
                                        ' example partner 7 and item 12 give @CijenaRabat712.
                                        ' Within one command the partner is fixed, so names are
                                        ' unique as long as item IDs are unique.
                                        Dim rabatAlijas As String = String.Format("@CijenaRabat{0}{1}", m_id_partner, redak("ID"))
                                        Dim popustAlijas As String = String.Format("@CijenaPopust{0}{1}", m_id_partner, redak("ID"))


                                        ' Each VALUES tuple places the item and partner IDs as
                                        ' literals and the two prices as parameters.
                                        stringValues.Add(String.Format("({0}, {1}, {2}, {3})", redak("ID"), m_id_partner, rabatAlijas, popustAlijas))
                                        cmd.Parameters.AddWithValue(rabatAlijas, redak("CijenaRabat"))
                                        cmd.Parameters.AddWithValue(popustAlijas, redak("CijenaPopust"))

                                    Next

                                    'Ime parametra u VALUES i u AddWithValue mora biti jednako.
                                    sql &= String.Join(", ", stringValues)

                                    cmd.CommandText = sql
                                    cmd.ExecuteNonQuery()


                                    transakcija.Commit()
                                End Using
                            End Using
                        End With

                    Next

                Next

                'Moramo reći retku da se ažurirao.
                ' Only once every chunk is committed, so the rows of a rolled-back chunk stay at 1.
                For Each redak As DataRow In rowUpdate
                    redak("RowState") = 2
                Next

                ' All blocks succeeded, so the table no longer has unsaved changes.
                CanSave = False
                Return True

            Catch ex As Exception
                bLogger.Error(ex.ToString)
                MsgBox("Došlo je do greške kod spremanja cjenika !!!" & vbNewLine & _
                       "Opis greške : " & ex.Message)
                Return False
            Finally
                veza.Close()
            End Try
        End Using
    End Function


    ''' <summary>
    ''' Popunjava ProizvodiCjenici stupcima :  ID, Sifra, Naziv, Cijena, CijenaRabat, Kolicina, RabatIznos, Iznos, CijenaPopust, PopustIznos, Ukupno
    ''' </summary>
    Public Function PopuniProizvode() As Byte

        ' The handler is detached so that clearing and refilling rows does not set CanSave.
        RemoveHandler _TablicaArtikli.RowChanged, AddressOf TablaArtikli_RowChanged

        _TablicaArtikli.Rows.Clear()

        ' In single mode without a partner there is nothing to load. The handler is reattached
        ' before the early return, which leaves the table empty.
        If SkupniUnos = False Then
            If IDPartner = -1 Then
                AddHandler _TablicaArtikli.RowChanged, AddressOf TablaArtikli_RowChanged
                Return 0
            End If
        End If

        ' The connection is opened inside Try, so a failed open is caught and _Popunjavam and
        ' CanSave are still reset in Finally.
        Using veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                _Popunjavam = True
                Dim sql As String = String.Empty
                veza.Open()


                ' Bulk queries return every active item with zero prices, because a group has no
                ' single saved price list. Single queries left-join the partner's saved prices,
                ' and IFNULL turns missing ones into 0.
                Select Case _SelektiranaVrsta
                    Case 0 'Artikli
                        If SkupniUnos Then

                            ' Kolicina is formatted with the invariant culture so the SQL literal
                            ' uses a dot, for example 2.5 rather than 2,5.
                            sql = "SELECT Artikli.ID, Artikli.Sifra, Artikli.Naziv, Artikli.Cijena, 0 AS CijenaRabat,0 AS RabatIznos, " &
                                    Kolicina.ToString(CultureInfo.InvariantCulture) & " AS Kolicina, " &
                                    "0 AS Iznos, 0 AS CijenaPopust, 0 as PopustIznos, 0 AS Ukupno, Artikli.Aktivan " &
                                    "FROM Artikli WHERE Artikli.Aktivan = 1"
                        Else

                            sql = "SELECT Artikli.ID, Artikli.Sifra, Artikli.Naziv, Artikli.Cijena, " &
                                    "IFNULL(ArtikliCjenici.CijenaRabat, 0) AS CijenaRabat, 0 AS RabatIznos, " &
                                    Kolicina.ToString(CultureInfo.InvariantCulture) & " " &
                                    " AS Kolicina, 0 AS Iznos, " &
                                    "IFNULL(ArtikliCjenici.CijenaPopust, 0) AS CijenaPopust, 0 as PopustIznos, 0 AS Ukupno, " &
                                    "Artikli.Aktivan" & " " &
                                    "FROM Artikli LEFT OUTER JOIN " &
                                    "ArtikliCjenici ON Artikli.ID = ArtikliCjenici.IDArtikal AND (ArtikliCjenici.IDPartner = " & _IDPartner.ToString & " OR ArtikliCjenici.IDPartner IS NULL)  WHERE Artikli.Aktivan = 1"

                        End If

                    Case 1  'Usluge

                        If SkupniUnos Then
                            sql = "SELECT Usluge.ID, Usluge.Sifra, Usluge.Naziv, Usluge.Cijena, 0 AS CijenaRabat,0 AS RabatIznos, " &
                                    Kolicina.ToString(CultureInfo.InvariantCulture) & " AS Kolicina, " &
                                    "0 AS Iznos, 0 AS CijenaPopust, 0 as PopustIznos, 0 AS Ukupno, Usluge.Aktivan " &
                                    "FROM Usluge WHERE Usluge.Aktivan = 1"
                        Else
                            sql = "SELECT Usluge.ID, Usluge.Sifra, Usluge.Naziv, Usluge.Cijena, IFNULL(UslugeCjenici.CijenaRabat, 0) AS CijenaRabat, 0 AS RabatIznos, " &
                                    Kolicina.ToString(CultureInfo.InvariantCulture) & "  " &
                                    "AS Kolicina, 0 AS Iznos, IFNULL(UslugeCjenici.CijenaPopust, 0) AS CijenaPopust, 0 as PopustIznos, 0 AS Ukupno, Usluge.Aktivan FROM Usluge LEFT OUTER JOIN UslugeCjenici ON Usluge.ID = UslugeCjenici.IDUsluga AND (UslugeCjenici.IDPartner = " & _IDPartner.ToString & " OR UslugeCjenici.IDPartner IS NULL) WHERE Usluge.Aktivan = 1 "

                        End If

                    Case 2 'Normativi pravi

                        If SkupniUnos Then
                            ' Normatives have no Aktivan filter here; every row gets Aktivan 1
                            ' from the query.
                            sql = "SELECT NormativPravi.ID, NormativPravi.Sifra, NormativPravi.Naziv, NormativPravi.Cijena, 0 AS CijenaRabat,0 AS RabatIznos, " &
                                    Kolicina.ToString(CultureInfo.InvariantCulture) & " AS Kolicina, " &
                                    "0 AS Iznos, 0 AS CijenaPopust, 0 as PopustIznos, 0 AS Ukupno, 1 AS Aktivan " &
                                    "FROM NormativPravi"
                        Else
                            sql = "SELECT NormativPravi.ID, NormativPravi.Sifra, NormativPravi.Naziv, NormativPravi.Cijena, " &
                                    "IFNULL(NormativiPraviCjenici.CijenaRabat, 0) AS CijenaRabat, " &
                                    "0 AS RabatIznos, " &
                                    Kolicina.ToString(CultureInfo.InvariantCulture) & "" &
                                    "  AS Kolicina, 0 AS Iznos, " &
                                    "IFNULL(NormativiPraviCjenici.CijenaPopust, 0) AS CijenaPopust, " &
                                    "0 as PopustIznos, 0 AS Ukupno, 1 AS Aktivan " &
                                    "FROM NormativPravi LEFT OUTER JOIN " &
                                    "NormativiPraviCjenici ON NormativPravi.ID = NormativiPraviCjenici.IDNormativ AND (NormativiPraviCjenici.IDPartner = " & _IDPartner.ToString & " OR NormativiPraviCjenici.IDPartner IS NULL)"

                        End If
                End Select

                Dim Reader As SQLiteDataReader

                ' CloseConnection makes closing the reader also close the connection.
                Reader = New SQLiteCommand(sql, veza).ExecuteReader(CommandBehavior.CloseConnection)
                Dim Redak As DataRow = Nothing

                With Reader

                    Do While .Read
                        Redak = _TablicaArtikli.NewRow()

                        ' The copy is positional: the SELECT columns must line up with the first
                        ' columns of _TablicaArtikli.
                        For s As Integer = 0 To .FieldCount - 1 Step 1
                            Redak(s) = .Item(s)

                        Next

                        ' CijenaRabat and CijenaPopust are treated as percentages. For example,
                        ' Cijena 100, rabat 10, Kolicina 10 and popust 5 give RabatIznos 10,
                        ' CijenaMinusRabat 90, Iznos 900, PopustIznos 45 and Ukupno 855. In strict
                        ' mode every step is rounded to FakturaCijenaDecimala places using
                        ' ZaokruzivanjeDecimala as the rounding mode.
                        If bOpcijeTvrtka.StriktnoRacunanje Then

                            If Redak("CijenaRabat") <> 0 Then
                                ' The rabat is taken from the unit price, so it applies before the
                                ' quantity.
                                Redak("RabatIznos") = Math.Round((Redak("Cijena") * (Redak("CijenaRabat") / 100)), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            Else
                                Redak("RabatIznos") = 0
                            End If

                            ' Later steps read the rounded intermediate values, so strict results
                            ' can differ from unrounded ones by the accumulated rounding.
                            Redak("CijenaMinusRabat") = Math.Round((Redak("Cijena") - Redak("RabatIznos")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

                            Redak("Iznos") = Math.Round((Redak("CijenaMinusRabat") * Redak("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

                            If Redak("CijenaPopust") <> 0 Then
                                ' The popust is taken from the total after rabat and quantity, not
                                ' from the unit price.
                                Redak("PopustIznos") = Math.Round((Redak("Iznos") * (Redak("CijenaPopust") / 100)), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            Else
                                Redak("PopustIznos") = 0
                            End If

                            Redak("Ukupno") = Math.Round((Redak("Iznos") - Redak("PopustIznos")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

                        Else

                            ' Without strict rounding the same chain runs at full decimal
                            ' precision.
                            If Redak("CijenaRabat") <> 0 Then
                                Redak("RabatIznos") = Redak("Cijena") * (Redak("CijenaRabat") / 100)
                            Else
                                Redak("RabatIznos") = 0
                            End If

                            Redak("CijenaMinusRabat") = Redak("Cijena") - Redak("RabatIznos")

                            Redak("Iznos") = Redak("CijenaMinusRabat") * Redak("Kolicina") 'umjesto izbacivanja rabat pri izračunavanju osvježavamo ga prije nastavka računa

                            If Redak("CijenaPopust") <> 0 Then
                                Redak("PopustIznos") = Redak("Iznos") * (Redak("CijenaPopust") / 100)
                            Else
                                Redak("PopustIznos") = 0
                            End If

                            Redak("Ukupno") = Redak("Iznos") - Redak("PopustIznos")

                        End If

                        ' The row is added with the handler detached and RowState at 0, so freshly
                        ' loaded prices are not treated as changes to save.
                        _TablicaArtikli.Rows.Add(Redak)

                    Loop



                    .Close()


                End With

            Catch ex As Exception
                MsgBox("Došlo je do greške kod popunjavanja artikala !!!" & vbNewLine & _
                       "Opis greške : " & ex.Message)

            Finally
                ' Runs after success and after error alike, so a load never leaves pending changes
                ' flagged.
                _Popunjavam = False
                CanSave = False
            End Try

        End Using


        ' Reattached only after filling, so later user edits set CanSave again.
        AddHandler _TablicaArtikli.RowChanged, AddressOf TablaArtikli_RowChanged

    End Function

#Region " INotifyPropertyChanged "

    ''' <summary>
    ''' Raises PropertyChanged with the given property name for data-bound views.
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))

    End Sub

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

#End Region

    ''' <summary>
    ''' Kreiranje nove klase
    ''' </summary>
    ''' <param name="m_id_partner">Vrijednost -1 ako se puni u skupinom modu</param>
    Public Sub New(m_id_partner As Integer)
        ' Builds the tables first, then stores the partner directly without going through the
        ' property, so construction does not query the item prices.
        Inicijaliziraj()
        _IDPartner = m_id_partner
    End Sub

    ''' <summary>
    ''' Creates an instance with no partner, for bulk entry or for a partner chosen later.
    ''' </summary>
    Sub New()

        Inicijaliziraj()
        _IDPartner = -1
    End Sub

End Class
