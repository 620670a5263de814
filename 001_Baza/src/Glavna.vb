' Loads reference lists from a SQLite database into DataTable fields on Glavna: partners,
' operators, services, partner groups, vehicles, units of measure, bank accounts, warehouses and
' finished products. Each public MrezaPopuni method opens a connection from
' bOpcijeLokalno.ConnectionString, clears its table and may add a placeholder row with ID -1, then
' passes the command to a private Popuni method. That method builds the SELECT, reads each row and
' either appends it or updates the matching existing row. An id of -1 means a full reload, an id
' above -1 refreshes that single record in place, and a filter string (partners and services only)
' refreshes a set of IDs. Errors are shown with MsgBox instead of being raised to the caller.
Option Compare Text

Imports System.ComponentModel
Imports System.Data.SQLite
Imports System.Math


Partial Public Class Glavna
    Inherits KomentarHelper
    Implements IDisposable, INotifyPropertyChanged

    ''' <summary>
    ''' Set to True at the start of every load. Only MrezaPopuniUsluge sets it back to False, in its
    ''' Finally block.
    ''' </summary>
    Private _Popunjavam As Boolean
    ''' <summary>
    ''' These tables act as in-memory caches. Most loaders copy reader columns by position, so each
    ''' table's leading columns must be in the same order as its SELECT list.
    ''' </summary>
    Private _TablaMjere As DataTable
    Private _TablaUsluge As DataTable
    ''' <summary>
    ''' Besides the columns copied from Partneri, rows also carry the derived Duguje, Potrazuje and
    ''' GDRPBool values computed in PopuniPartnere.
    ''' </summary>
    Private _TablaPartneri As DataTable
    ''' <summary>
    ''' Rows carry the first eight Zirac columns plus Stanje and ValutaString, both computed in
    ''' PopuniZiro.
    ''' </summary>
    Private _tablaZiro As DataTable
    Private _TablicaGotoviProizvodi As DataTable
    Private _TablicaSkladista As DataTable
    Private _TablicaDostavljaci As DataTable
    Private _TablicaVozila As DataTable
    Private _TablicaGrupePartnera As DataTable

    ''' <summary>
    ''' Fills _TablaPartneri in one of three modes. An id of -1 with no filter appends all partners
    ''' after a placeholder row, an id above -1 loads that one partner, and a filter loads the
    ''' listed IDs. In the last two modes a row already in the table is updated in place and a
    ''' missing one is appended. The table is not cleared here.
    ''' </summary>
    Private Function PopuniPartnere(dbKomanda As SQLiteCommand, citac As SQLiteDataReader, Optional _id_partner As Integer = -1, Optional StrPopuniFilter As String = "") As Object

        ' Each LEFT OUTER JOIN keeps partners that have no rows in a payment table. IFNULL then
        ' turns their missing totals into 0. POTRAZUJE is already reduced in SQL to total minus
        ' paid for the PartneriPlacanjeUFakture pair.
        Dim [String] As String = "SELECT 
                                   ID,
                                   Naziv,
                                   IFNULL(Adresa, ''),
                                   IFNULL(Mjesto, ''),
                                   IFNULL(Posta, ''),
                                   Kontakt,
                                   Tel,
                                   Tel1,
                                   IFNULL(mail, ''),
                                   Ziro,
                                   MB,
                                   IFNULL(Rabat, 0),
                                   OIB,
                                   Dodatno,
                                   IFNULL(WebAdresa, ''),
                                   IFNULL(PartneriPlacanjeFakture.Sveukupno, 0) AS d,
                                   IFNULL(PartneriPlacanjeFaktureP.Iznos, 0) AS d1,
                                   IFNULL(PartneriPlacanjeFaktureMalo.Sveukupno, 0) AS dm,
                                   IFNULL(PartneriPlacanjeFaktureMaloP.Iznos, 0) AS d1m,
                                   IFNULL(PartneriPlacanjeUFakture.Sveukupno, 0) - IFNULL(PartneriPlacanjeUFaktureP.Iznos, 0) AS POTRAZUJE,
                                   Drzava,
                                   IDGrupa,
                                   SWIFT,
                                   IBAN,
                                   OdgodaPlacanja,
                                   PorezniBroj,
                                   Aktivan,
                                   GDRP,
                                   GDRPDatum,
                                   GDRPVrijedi,
                                   GLN,
                                   EracunMail,
                                   SifraFina,
                                   IsCompany
                              FROM Partneri
                                   LEFT OUTER JOIN
                                   PartneriPlacanjeFakture ON Partneri.ID = PartneriPlacanjeFakture.IDPartner
                                   LEFT OUTER JOIN
                                   PartneriPlacanjeFaktureP ON Partneri.ID = PartneriPlacanjeFaktureP.IDPartner
                                   LEFT OUTER JOIN
                                   PartneriPlacanjeFaktureMalo ON Partneri.ID = PartneriPlacanjeFaktureMalo.IDPartner
                                   LEFT OUTER JOIN
                                   PartneriPlacanjeFaktureMaloP ON Partneri.ID = PartneriPlacanjeFaktureMaloP.IDPartner
                                   LEFT OUTER JOIN
                                   PartneriPlacanjeUFakture ON Partneri.ID = PartneriPlacanjeUFakture.IDPartner
                                   LEFT OUTER JOIN
                                   PartneriPlacanjeUFaktureP ON Partneri.ID = PartneriPlacanjeUFaktureP.IDPartner "


        ' A specific id takes precedence over the filter. The filter is appended right after IN,
        ' so it must already be a parenthesised list such as "(3, 8, 12)".
        If _id_partner > -1 Then
            [String] += " WHERE ID = " + _id_partner.ToString
        ElseIf StrPopuniFilter.Length > 0 Then
            [String] += " WHERE ID IN " + StrPopuniFilter
        End If

        [String] += " ORDER BY Naziv"

        dbKomanda.CommandText = [String]
        ' In single-id mode, CloseConnection makes the Close at the end of the loop also close the
        ' caller's connection.
        If _id_partner > -1 Then
            citac = dbKomanda.ExecuteReader(CommandBehavior.CloseConnection)
        Else
            citac = dbKomanda.ExecuteReader()
        End If


        Dim Red As DataRow
        Dim Update As Boolean

        Dim DugujeRac As Decimal
        Dim PotrazujeRac As Decimal
        Dim DugujeMRac As Decimal
        Dim PotrazujeMRac As Decimal
        Red = Nothing
        ' The placeholder row with ID -1 is added only on a full load. Because rows are appended
        ' in read order, it stays ahead of the partners sorted by Naziv.
        If _id_partner = -1 AndAlso StrPopuniFilter.Length = 0 Then
            Red = _TablaPartneri.NewRow
            Red.Item("ID") = -1
            Red.Item("Naziv") = " Svi partneri "
            _TablaPartneri.Rows.Add(Red)
        End If
        With citac
            Do While .Read
                ' Full load: every row read is a new row. Otherwise the table is searched by the
                ' ID just read. Exactly one match is edited in place, and zero or several matches
                ' lead to a new row.
                If _id_partner = -1 AndAlso StrPopuniFilter.Length = 0 Then

                    Red = _TablaPartneri.NewRow
                ElseIf _TablaPartneri.Select("ID = " + .Item(0).ToString).Length = 1 Then
                    Update = True
                    Red = _TablaPartneri.Select("ID = " + .Item(0).ToString)(0)
                    Red.BeginEdit()
                Else
                    Update = False

                    Red = _TablaPartneri.NewRow
                End If
                ' The first 15 reader columns (ID through WebAdresa) are copied by position into
                ' the first 15 table columns. The remaining fields are copied by name below.
                For i = 0 To 14
                    Red(i) = .Item(i)
                Next
                Red.Item("Drzava") = .Item("Drzava")
                Red.Item("IDGrupa") = .Item("IDGrupa")
                Red.Item("SWIFT") = .Item("SWIFT")
                Red.Item("IBAN") = .Item("IBAN")
                ' The table column is named Odgoda, while the query column is OdgodaPlacanja.
                Red.Item("Odgoda") = .Item("OdgodaPlacanja")
                Red.Item("PorezniBroj") = .Item("PorezniBroj")
                ' Each of the four totals falls back to 0 when it is DBNull. The SQL's IFNULL
                ' already yields 0 for missing join rows.
                If Not .Item("d").Equals(DBNull.Value) Then
                    DugujeRac = .Item("d")
                Else
                    DugujeRac = 0
                End If

                If Not .Item("d1").Equals(DBNull.Value) Then
                    PotrazujeRac = .Item("d1")
                Else
                    PotrazujeRac = 0
                End If

                If Not .Item("dm").Equals(DBNull.Value) Then
                    DugujeMRac = .Item("dm")
                Else
                    DugujeMRac = 0
                End If

                If Not .Item("d1m").Equals(DBNull.Value) Then
                    PotrazujeMRac = .Item("d1m")
                Else
                    PotrazujeMRac = 0
                End If

                ' The balance combines the first pair's difference with the retail pair's
                ' difference. For example, d=1000, d1=600, dm=200 and d1m=50 give 400 + 150 = 550.
                Red.Item("Duguje") = DugujeRac - PotrazujeRac + (DugujeMRac - PotrazujeMRac)

                ' When POTRAZUJE is DBNull the column is left as it was, so a refreshed row keeps
                ' its previous value.
                If Not .Item("POTRAZUJE").Equals(DBNull.Value) Then
                    Red.Item("Potrazuje") = .Item("POTRAZUJE")
                End If
                Red.Item("Aktivan") = .Item("Aktivan")

                Red.Item("GDRP") = .Item("GDRP")
                Red.Item("GDRPDatum") = .Item("GDRPDatum")
                Red.Item("GDRPVrijedi") = .Item("GDRPVrijedi")

                Red.Item("GLN") = .Item("GLN")
                Red.Item("EracunMail") = .Item("EracunMail")
                Red.Item("SifraFina") = .Item("SifraFina")

                ' GDRPBool is True only when GDRP reads as "1". DBNull becomes an empty string and
                ' therefore gives False, as does any other value.
                If Red.Item("GDRP").ToString = "1" Then
                    Red.Item("GDRPBool") = True
                Else
                    Red.Item("GDRPBool") = False
                End If
                Red.Item("IsCompany") = .Item("IsCompany")
                ' A full load or a new row is added to the table. An edited row is committed with
                ' EndEdit, and Update is reset so the next record starts clean.
                If _id_partner = -1 AndAlso StrPopuniFilter.Length = 0 Then
                    _TablaPartneri.Rows.Add(Red)
                ElseIf Update = True Then
                    Red.EndEdit()
                    Update = False
                Else
                    _TablaPartneri.Rows.Add(Red)
                End If
            Loop
            ' Closing the reader also closes the connection in single-id mode, because of
            ' CloseConnection.
            .Close()
        End With

    End Function
    ''' <summary>
    ''' Full reload (id -1) clears _TablicaDostavljaci and adds a "---" placeholder before reading.
    ''' An id above -1 refreshes or adds just that operator. The Finally block closes the connection
    ''' whether or not loading failed.
    ''' </summary>
    Public Function MrezaPopuniOperatere(Optional _id_operater As Integer = -1) As Byte
        Dim citac As SQLiteDataReader

        Using db As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                _Popunjavam = True

                If _id_operater = -1 Then
                    _TablicaDostavljaci.Rows.Clear()
                    ' The placeholder fills only the first seven columns: ID -1, "---", four empty
                    ' strings and 1 in the OIB position. Osnovni and Aktivan stay at their
                    ' defaults.
                    _TablicaDostavljaci.Rows.Add(-1, "---", String.Empty, String.Empty, String.Empty, String.Empty, 1)
                End If

                ' The table is cleared before the connection opens. If opening fails, the table is
                ' left holding only the placeholder.
                db.Open()
                Dim dbKomanda As New SQLiteCommand
                dbKomanda.Connection = db
                PopuniOperatere(dbKomanda, citac, _id_operater)

            Catch ex As Exception
                MsgBox(ex.Message)
            Finally

                db.Close()

            End Try
        End Using

    End Function
    ''' <summary>
    ''' Same append-or-update pattern as PopuniPartnere, but without a filter mode. Results are
    ''' ordered by ID, so the placeholder added by the caller, with ID -1, stays first.
    ''' </summary>
    Private Function PopuniOperatere(dbKomanda As SQLiteCommand, citac As SQLiteDataReader, Optional _id_operater As Integer = -1) As Object

        Dim [String] As String = "SELECT ID, Ime, Telefon, Telefon1, Mail, Mail1, OIB, Osnovni, Aktivan FROM Operateri "

        If _id_operater > -1 Then
            [String] += " WHERE ID = " + _id_operater.ToString
        End If

        [String] += " ORDER BY ID"

        dbKomanda.CommandText = [String]
        If _id_operater > -1 Then
            citac = dbKomanda.ExecuteReader(CommandBehavior.CloseConnection)
        Else
            citac = dbKomanda.ExecuteReader()
        End If


        Dim Red As DataRow
        Dim Update As Boolean

        Red = Nothing

        With citac
            Do While .Read
                If _id_operater = -1 Then
                    Red = _TablicaDostavljaci.NewRow
                ElseIf _TablicaDostavljaci.Select("ID = " + _id_operater.ToString).Length = 1 Then
                    Update = True
                    Red = _TablicaDostavljaci.Select("ID = " + _id_operater.ToString)(0)
                    Red.BeginEdit()
                Else
                    Update = False
                    Red = _TablicaDostavljaci.NewRow
                End If

                ' All nine query columns (ID, Ime, Telefon, Telefon1, Mail, Mail1, OIB, Osnovni,
                ' Aktivan) are copied by position. The table's first nine columns must follow this
                ' order.
                For i = 0 To .FieldCount - 1
                    Red.Item(i) = .Item(i)
                Next

                If _id_operater = -1 Then
                    _TablicaDostavljaci.Rows.Add(Red)
                ElseIf Update = True Then
                    Red.EndEdit()
                    Update = False
                Else
                    _TablicaDostavljaci.Rows.Add(Red)
                End If
            Loop
            .Close()
        End With

    End Function

    ''' <summary>
    ''' Reloads services inside BeginLoadData/EndLoadData, which suspends notifications, index
    ''' maintenance and constraint checks while rows are added. EndLoadData and the reset of
    ''' _Popunjavam sit in Finally, so they run even if the query fails. No placeholder row is
    ''' added.
    ''' </summary>
    Public Function MrezaPopuniUsluge(Optional _id_usluga As Integer = -1, Optional StrPopuniFilter As String = "") As Byte
        Dim citac As SQLiteDataReader

        Using db As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                _Popunjavam = True
                db.Open()
                _TablaUsluge.BeginLoadData()
                ' Only a full load with no id and no filter empties the table. Single-id and
                ' filter loads merge into the existing rows.
                If _id_usluga = -1 AndAlso StrPopuniFilter.Length = 0 Then _TablaUsluge.Rows.Clear()

                Dim dbKomanda As New SQLiteCommand
                dbKomanda.Connection = db
                PopuniUsluge(dbKomanda, citac, _id_usluga, StrPopuniFilter)

            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                db.Close()
                _TablaUsluge.EndLoadData()
                _Popunjavam = False
            End Try
        End Using

    End Function
    ''' <summary>
    ''' Filter and single-id handling match PopuniPartnere. Every column from ID through KPD2025 is
    ''' copied by position, so the table's first 13 columns must follow the SELECT order.
    ''' </summary>
    Private Function PopuniUsluge(dbKomanda As SQLiteCommand, citac As SQLiteDataReader, Optional _id_usluga As Integer = -1, Optional StrPopuniFilter As String = "") As Object

        Dim [String] As String = "SELECT ID, Sifra, Naziv, Mjera, Grupa, tbp, Cijena, Dodatno, IDFond,Kataloski, MaloprodajnaCijena, Aktivan, KPD2025 FROM Usluge "

        If _id_usluga > -1 Then
            [String] += " WHERE ID = " + _id_usluga.ToString
        ElseIf StrPopuniFilter.Length > 0 Then
            [String] += " WHERE ID IN " + StrPopuniFilter
        End If

        [String] += " ORDER BY Naziv"

        dbKomanda.CommandText = [String]
        If _id_usluga > -1 Then
            citac = dbKomanda.ExecuteReader(CommandBehavior.CloseConnection)
        Else
            citac = dbKomanda.ExecuteReader()
        End If


        Dim Red As DataRow
        Dim Update As Boolean

        Red = Nothing

        With citac
            Do While .Read
                If _id_usluga = -1 AndAlso StrPopuniFilter.Length = 0 Then
                    Red = _TablaUsluge.NewRow

                ElseIf _TablaUsluge.Select("ID = " + .Item(0).ToString).Length = 1 Then
                    Update = True
                    Red = _TablaUsluge.Select("ID = " + .Item(0).ToString)(0)
                    Red.BeginEdit()
                Else
                    Update = False
                    Red = _TablaUsluge.NewRow
                End If

                For i = 0 To .FieldCount - 1
                    Red.Item(i) = .Item(i)
                Next

                If _id_usluga = -1 AndAlso StrPopuniFilter.Length = 0 Then
                    _TablaUsluge.Rows.Add(Red)

                ElseIf Update = True Then
                    Red.EndEdit()
                    Update = False
                Else
                    _TablaUsluge.Rows.Add(Red)

                End If

            Loop
            .Close()
        End With

    End Function

    ''' <summary>
    ''' Full reload clears the groups table and adds a "---" row with ID -1. An id above -1
    ''' refreshes that one group. Unlike the operator loader there is no Finally, so the Using block
    ''' alone closes the connection.
    ''' </summary>
    Public Function MrezaPopuniGrupePartnera(Optional _id_grupa As Integer = -1) As Byte
        Dim citac As SQLiteDataReader

        Using db As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                _Popunjavam = True

                If _id_grupa = -1 Then
                    _TablicaGrupePartnera.Rows.Clear()
                    _TablicaGrupePartnera.Rows.Add(-1, "---")
                End If

                db.Open()
                Dim dbKomanda As New SQLiteCommand
                dbKomanda.Connection = db
                PopuniGrupePartnera(dbKomanda, citac, _id_grupa)

            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End Using

    End Function

    ''' <summary>
    ''' Reads ID and Naziv from GrupePartnera with no ORDER BY. Rows keep the order SQLite returns
    ''' them in, after the placeholder.
    ''' </summary>
    Private Function PopuniGrupePartnera(dbKomanda As SQLiteCommand, citac As SQLiteDataReader, Optional _id_grupa As Integer = -1) As Object

        Dim [String] As String = "SELECT ID, Naziv FROM GrupePartnera "

        If _id_grupa > -1 Then
            [String] += " WHERE ID = " + _id_grupa.ToString
        End If

        dbKomanda.CommandText = [String]
        If _id_grupa > -1 Then
            citac = dbKomanda.ExecuteReader(CommandBehavior.CloseConnection)
        Else
            citac = dbKomanda.ExecuteReader()
        End If


        Dim Red As DataRow
        Dim Update As Boolean

        Red = Nothing

        With citac
            Do While .Read
                If _id_grupa = -1 Then
                    Red = _TablicaGrupePartnera.NewRow
                ElseIf _TablicaGrupePartnera.Select("ID = " + _id_grupa.ToString).Length = 1 Then
                    Update = True
                    Red = _TablicaGrupePartnera.Select("ID = " + _id_grupa.ToString)(0)
                    Red.BeginEdit()
                Else
                    Update = False
                    Red = _TablicaGrupePartnera.NewRow
                End If

                ' Both columns are copied by position into the first two table columns.
                For i = 0 To .FieldCount - 1
                    Red.Item(i) = .Item(i)
                Next

                If _id_grupa = -1 Then
                    _TablicaGrupePartnera.Rows.Add(Red)
                ElseIf Update = True Then
                    Red.EndEdit()
                    Update = False
                Else
                    _TablicaGrupePartnera.Rows.Add(Red)
                End If
            Loop
            .Close()
        End With

    End Function

    ''' <summary>
    ''' Same flow as the group loader, applied to _TablicaVozila. Full reload clears the table and
    ''' inserts a "---" row with ID -1 first.
    ''' </summary>
    Public Function MrezaPopuniVozila(Optional _id_vozilo As Integer = -1) As Byte
        Dim citac As SQLiteDataReader

        Using db As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                _Popunjavam = True

                If _id_vozilo = -1 Then
                    _TablicaVozila.Rows.Clear()
                    _TablicaVozila.Rows.Add(-1, "---")
                End If

                db.Open()
                Dim dbKomanda As New SQLiteCommand
                dbKomanda.Connection = db
                PopuniVozila(dbKomanda, citac, _id_vozilo)

            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End Using

    End Function

    ''' <summary>
    ''' Reads ID and Naziv from Vozila unsorted. A row already cached for the requested id is edited
    ''' in place, and otherwise a new row is appended.
    ''' </summary>
    Private Function PopuniVozila(dbKomanda As SQLiteCommand, citac As SQLiteDataReader, Optional _id_vozilo As Integer = -1) As Object

        Dim [String] As String = "SELECT ID, Naziv FROM Vozila "

        If _id_vozilo > -1 Then
            [String] += " WHERE ID = " + _id_vozilo.ToString
        End If

        dbKomanda.CommandText = [String]
        If _id_vozilo > -1 Then
            citac = dbKomanda.ExecuteReader(CommandBehavior.CloseConnection)
        Else
            citac = dbKomanda.ExecuteReader()
        End If


        Dim Red As DataRow
        Dim Update As Boolean

        Red = Nothing

        With citac
            Do While .Read
                If _id_vozilo = -1 Then
                    Red = _TablicaVozila.NewRow
                ElseIf _TablicaVozila.Select("ID = " + _id_vozilo.ToString).Length = 1 Then
                    Update = True
                    Red = _TablicaVozila.Select("ID = " + _id_vozilo.ToString)(0)
                    Red.BeginEdit()
                Else
                    Update = False
                    Red = _TablicaVozila.NewRow
                End If

                ' Positional copy: ID goes into column 0 and Naziv into column 1.
                For i = 0 To .FieldCount - 1
                    Red.Item(i) = .Item(i)
                Next

                If _id_vozilo = -1 Then
                    _TablicaVozila.Rows.Add(Red)
                ElseIf Update = True Then
                    Red.EndEdit()
                    Update = False
                Else
                    _TablicaVozila.Rows.Add(Red)
                End If
            Loop
            .Close()
        End With

    End Function

    ''' <summary>
    ''' Full reload clears _TablaMjere without a placeholder row, so the list contains only real
    ''' units. An id above -1 refreshes one unit.
    ''' </summary>
    Public Function MrezaPopuniMjere(Optional _id_mjera As Integer = -1) As Byte
        Dim citac As SQLiteDataReader

        Using db As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                _Popunjavam = True
                If _id_mjera = -1 Then
                    _TablaMjere.Rows.Clear()
                End If

                db.Open()
                Dim dbKomanda As New SQLiteCommand
                dbKomanda.Connection = db
                PopuniMjere(dbKomanda, citac, _id_mjera)

            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End Using

    End Function

    ''' <summary>
    ''' Loads ID, Naziv and XMLOznaka into the first three table columns, using the same single-row
    ''' update or append logic as the other loaders.
    ''' </summary>
    Private Function PopuniMjere(dbKomanda As SQLiteCommand, citac As SQLiteDataReader, Optional _id_mjera As Integer = -1) As Object

        Dim [String] As String = "SELECT ID, Naziv, XMLOznaka FROM Mjere "

        If _id_mjera > -1 Then
            [String] += " WHERE ID = " + _id_mjera.ToString
        End If

        dbKomanda.CommandText = [String]
        If _id_mjera > -1 Then
            citac = dbKomanda.ExecuteReader(CommandBehavior.CloseConnection)
        Else
            citac = dbKomanda.ExecuteReader()
        End If


        Dim Red As DataRow
        Dim Update As Boolean

        Red = Nothing

        With citac
            Do While .Read
                If _id_mjera = -1 Then
                    Red = _TablaMjere.NewRow
                ElseIf _TablaMjere.Select("ID = " + _id_mjera.ToString).Length = 1 Then
                    Update = True
                    Red = _TablaMjere.Select("ID = " + _id_mjera.ToString)(0)
                    Red.BeginEdit()
                Else
                    Update = False
                    Red = _TablaMjere.NewRow
                End If

                ' All three reader columns are copied by position.
                For i = 0 To .FieldCount - 1
                    Red.Item(i) = .Item(i)
                Next

                If _id_mjera = -1 Then
                    _TablaMjere.Rows.Add(Red)
                ElseIf Update = True Then
                    Red.EndEdit()
                    Update = False
                Else
                    _TablaMjere.Rows.Add(Red)
                End If
            Loop
            .Close()
        End With

    End Function
    ''' <summary>
    ''' Full reload clears _tablaZiro without a placeholder. An id above -1 recomputes that one
    ''' account's row, including its balance.
    ''' </summary>
    Public Function MrezaPopuniZiro(Optional _id_ziro As Integer = -1) As Byte
        Dim citac As SQLiteDataReader

        Using db As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                _Popunjavam = True
                If _id_ziro = -1 Then
                    _tablaZiro.Rows.Clear()
                End If

                db.Open()
                Dim dbKomanda As New SQLiteCommand
                dbKomanda.Connection = db
                PopuniZiro(dbKomanda, citac, _id_ziro)

            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End Using

    End Function

    ''' <summary>
    ''' Each account row gets a computed balance Stanje and a currency label ValutaString, on top of
    ''' the Zirac columns.
    ''' </summary>
    Private Function PopuniZiro(dbKomanda As SQLiteCommand, citac As SQLiteDataReader, Optional _id_ziro As Integer = -1) As Object

        ' The correlated subquery adds a ninth column holding the sum of the account's ZiracPromet
        ' amounts. It is NULL when the account has no transactions.
        Dim [String] As String = "SELECT ID, Ziro, IBAN, Banka, DatumOtvoren, Pocetno, IDValuta, Osnovni, (SELECT SUM(Iznos) FROM ZiracPromet WHERE IDZirac = Zirac.ID) FROM Zirac "

        If _id_ziro > -1 Then
            [String] += " WHERE ID = " + _id_ziro.ToString
        End If

        dbKomanda.CommandText = [String]
        If _id_ziro > -1 Then
            citac = dbKomanda.ExecuteReader(CommandBehavior.CloseConnection)
        Else
            citac = dbKomanda.ExecuteReader()
        End If


        Dim Red As DataRow
        Dim Update As Boolean

        Red = Nothing

        With citac
            Do While .Read
                If _id_ziro = -1 Then
                    Red = _tablaZiro.NewRow
                ElseIf _tablaZiro.Select("ID = " + _id_ziro.ToString).Length = 1 Then
                    Update = True
                    Red = _tablaZiro.Select("ID = " + _id_ziro.ToString)(0)
                    Red.BeginEdit()
                Else
                    Update = False
                    Red = _tablaZiro.NewRow
                End If

                ' FieldCount - 2 copies only the first eight columns (ID through Osnovni). The
                ' ninth column, the transaction sum, is used below rather than stored.
                For i = 0 To .FieldCount - 2
                    Red.Item(i) = .Item(i)
                Next

                ' Stanje is the opening amount plus all transactions. For example, Pocetno 1000
                ' and a sum of -250 give 750. With no transactions the sum is DBNull and Stanje
                ' equals Pocetno.
                If Not .IsDBNull(.FieldCount - 1) Then
                    Red("Stanje") = CDec(Red("Pocetno")) + CDec(.Item(.FieldCount - 1))
                Else
                    Red("Stanje") = Red("Pocetno")
                End If

                ' The currency label is looked up only when IDValuta has a value. DBNull yields an
                ' empty string and is skipped, which leaves ValutaString unchanged.
                If Red("IDValuta").ToString.Length > 0 Then
                    ' DajParametarValute is called with "Id", the account's IDValuta and "Oznaka",
                    ' and its result is stored as the label.
                    Red("ValutaString") = DajParametarValute("Id", Red("IDValuta").ToString, "Oznaka")
                End If

                If _id_ziro = -1 Then
                    _tablaZiro.Rows.Add(Red)
                ElseIf Update = True Then
                    Red.EndEdit()
                    Update = False
                Else
                    _tablaZiro.Rows.Add(Red)

                End If
            Loop
            .Close()
        End With
    End Function

    ''' <summary>
    ''' Full reload clears _TablicaSkladista and adds an all-warehouses row with ID -1 ahead of the
    ''' real warehouses. An id above -1 refreshes one warehouse.
    ''' </summary>
    Public Function MrezaPopuniSkladista(Optional _id_skladiste As Integer = -1) As Byte
        Dim citac As SQLiteDataReader

        Using db As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                _Popunjavam = True
                If _id_skladiste = -1 Then
                    _TablicaSkladista.Rows.Clear()
                    _TablicaSkladista.Rows.Add(-1, "Sva skladišta")
                End If

                db.Open()
                Dim dbKomanda As New SQLiteCommand
                dbKomanda.Connection = db
                PopuniSkladista(dbKomanda, citac, _id_skladiste)

            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End Using

    End Function
    ''' <summary>
    ''' Reads ID and Naziv from Skladista unsorted and applies the shared update-or-append logic to
    ''' _TablicaSkladista.
    ''' </summary>
    Private Function PopuniSkladista(dbKomanda As SQLiteCommand, citac As SQLiteDataReader, Optional _id_skladiste As Integer = -1) As Object

        Dim [String] As String = "SELECT ID, Naziv FROM Skladista "

        If _id_skladiste > -1 Then
            [String] += " WHERE ID = " + _id_skladiste.ToString
        End If

        dbKomanda.CommandText = [String]
        If _id_skladiste > -1 Then
            citac = dbKomanda.ExecuteReader(CommandBehavior.CloseConnection)
        Else
            citac = dbKomanda.ExecuteReader()
        End If


        Dim Red As DataRow
        Dim Update As Boolean

        Red = Nothing

        With citac
            Do While .Read
                If _id_skladiste = -1 Then
                    Red = _TablicaSkladista.NewRow
                ElseIf _TablicaSkladista.Select("ID = " + _id_skladiste.ToString).Length = 1 Then
                    Update = True
                    Red = _TablicaSkladista.Select("ID = " + _id_skladiste.ToString)(0)
                    Red.BeginEdit()
                Else
                    Update = False
                    Red = _TablicaSkladista.NewRow
                End If

                ' Both columns are copied by position, so the table's first two columns must be ID
                ' and Naziv.
                For i = 0 To .FieldCount - 1
                    Red.Item(i) = .Item(i)
                Next

                If _id_skladiste = -1 Then
                    _TablicaSkladista.Rows.Add(Red)
                ElseIf Update = True Then
                    Red.EndEdit()
                    Update = False
                Else
                    _TablicaSkladista.Rows.Add(Red)
                End If
            Loop
            .Close()
        End With

    End Function

    ''' <summary>
    ''' Both arguments are required. A product id of -1 clears _TablicaGotoviProizvodi before
    ''' loading, and any other value leaves the cached rows in place. The product and order ids are
    ''' passed unchanged to PopuniSkladisteGotoviProizvodi, together with the open command.
    ''' </summary>
    Public Function MrezaPopuniSkladisteGotoviProizvodi(_id_proizvod As Integer, _id_nalog As Integer) As Byte
        Dim citac As SQLiteDataReader

        Using db As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                _Popunjavam = True
                If _id_proizvod = -1 Then
                    _TablicaGotoviProizvodi.Rows.Clear()
                End If

                db.Open()
                Dim dbKomanda As New SQLiteCommand
                dbKomanda.Connection = db

                ' The command already has the connection opened above. Any exception is caught
                ' below and shown with MsgBox.
                PopuniSkladisteGotoviProizvodi(dbKomanda, citac, _id_proizvod, _id_nalog)

            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End Using

    End Function

End Class
