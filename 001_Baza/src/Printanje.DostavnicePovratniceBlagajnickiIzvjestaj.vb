' Loads printable data for several document kinds into the shared DataTables of Printanje:
' supplier orders, supplier delivery notes, customer returns, returns to suppliers and a cash
' report by payment method. Most public entry points store their arguments in class fields, call
' an Inicijaliziraj step that replaces mTablica and mTablicaArtikli with fresh schemas, and then
' call a Popuni step that reads SQLite and fills them. Header rows go to mTablica and line items
' to mTablicaArtikli, linked by the document ID in the first column of each. Most fill steps copy
' reader fields by position, so the SELECT column order must match the column order in the
' matching Inicijaliziraj step. Errors are shown in a message box and not rethrown, so the tables
' may be only partly filled.
Imports System.Data.SQLite
Imports System.Windows.Forms
Imports Tipovi
Partial Public Class Printanje
    Implements IDisposable

#Region "  Narudžbenice  "

    ''' <summary>
    ''' Fills the order tables for each ID in mIndexi: the header with its partner data, then its
    ''' lines in rbr order, and finally one call to PopuniKataloski. Rows are made with NewRow, so
    ''' mTablica and mTablicaArtikli must already exist with their columns defined.
    ''' </summary>
    Private Function PopuniNarudzbenice() As Byte
        Using conn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                ' Only rows are cleared, so the column layout built earlier is kept and reused.
                If mTablica IsNot Nothing Then mTablica.Rows.Clear()
                If mTablicaArtikli IsNot Nothing Then mTablicaArtikli.Rows.Clear()
                If mTablicaArtikli1 IsNot Nothing Then mTablicaArtikli1.Rows.Clear()

                conn.Open()
                Dim comm As New SQLiteCommand(String.Empty, conn)
                Dim dr As SQLiteDataReader = Nothing
                Dim Row As DataRow = Nothing
                ' One command and one @ID parameter serve both the header and line queries; only
                ' CommandText and the value change per order.
                comm.Parameters.Add("@ID", DbType.Int32)
                For i As Integer = 0 To mIndexi.Length - 1
                    ' The LEFT OUTER JOIN keeps an order even when its partner row is missing, and
                    ' the partner fields then come back as DBNull. In SQLite a NULL Posta or
                    ' Mjesto makes the joined place string NULL. ifnull turns a missing Izradio
                    ' into an empty string.
                    comm.CommandText = _
                        "SELECT Narudzbenica.ID, Broj, Datum, Partneri.Naziv, Adresa, Posta || ' ' || Mjesto, MB, " & _
                            "Partneri.OIB, VrijediDana, Komentar, Storno, TekstPrije, TekstPoslije, Partneri.ID AS IDPartner, Dodatno, Drzava, ifnull( Izradio,'') AS Izradio " & _
                                " FROM Narudzbenica LEFT OUTER JOIN Partneri ON Narudzbenica.IDPartner = Partneri.ID" & _
                                " WHERE Narudzbenica.ID = @ID"
                    comm.Parameters(0).Value = mIndexi(i)
                    ' SingleRow is used because only the first match is read; an ID with no match
                    ' goes to the Else branch and adds nothing.
                    dr = comm.ExecuteReader(CommandBehavior.SingleRow)
                    If dr.Read Then
                        Row = mTablica.NewRow

                        ' The first eight query fields are copied by position: ID, Broj, Datum,
                        ' partner name, address, the postcode and place joined with a space, MB
                        ' and OIB. They must keep the order of the first eight columns of
                        ' mTablica. The remaining fields are copied by name.
                        For k As Integer = 0 To 7
                            Row(k) = dr(k)
                        Next

                        Row("TekstPrije") = dr("TekstPrije")
                        Row("TekstPoslije") = dr("TekstPoslije")
                        ' Copying by name lets VrijediDana land in a column with a different name,
                        ' Odgoda.
                        Row("Odgoda") = dr("VrijediDana")
                        Row("Storno") = dr("Storno")
                        Row("Komentar") = dr("Komentar")
                        Row("IDPartner") = dr("IDPartner")
                        Row("Dodatno") = dr("Dodatno")
                        Row("Drzava") = dr("Drzava")
                        Row("Izradio") = dr("Izradio")
                        mTablica.Rows.Add(Row)
                        ' The header reader is closed before the same command is executed again
                        ' for the lines.
                        dr.Close()

                        ' A NULL unit of measure is printed as '---', and the lines come back
                        ' ordered by rbr.
                        comm.CommandText = "SELECT IDNarudzbenica, Sifra, Naziv, Kolicina, NabCijena, rbr, DodatniTekst, " & _
                                                "CASE WHEN Mjera IS NULL THEN '---' ELSE Mjera END AS Mjera, IDArtikal" & _
                                                " FROM NarudzbenicaArtikli WHERE IDNarudzbenica = @ID ORDER BY rbr"
                        dr = comm.ExecuteReader()
                        Dim sPorez As String = String.Empty
                        Dim r As SQLiteDataReader = dr
                        Do While r.Read
                            Row = mTablicaArtikli.NewRow
                            ' IDFakture holds the order ID here, which ties each line to its
                            ' header row in mTablica.
                            Row("IDFakture") = r(0)
                            Row("Sifra") = r("Sifra")
                            Row("Naziv") = r("Naziv")
                            Row("Kolicina") = r("Kolicina")
                            ' For orders, Cijena is filled from the purchase price NabCijena.
                            Row("Cijena") = r("NabCijena")
                            Row("Dodatno") = r("DodatniTekst")
                            Row("Mjera") = r("Mjera")
                            Row("IDArtikal") = r("IDArtikal")
                            mTablicaArtikli.Rows.Add(Row)
                        Loop
                        r.Close()
                        r = Nothing
                    Else
                        dr.Close()
                    End If
                Next
                ' This runs after the loop, once all headers and lines are in the tables.
                PopuniKataloski()
            Catch ex As Exception
                ' Any failure is reported to the user and swallowed, and rows added before it stay
                ' in the tables.
                MsgBox(ex.Message)
            Finally
                conn.Close()
            End Try
        End Using
    End Function

#End Region

#Region "   Dostavnice dobavljača   "

    ''' <summary>
    ''' Entry point for supplier delivery notes: it records the IDs in mIndexi, rebuilds the
    ''' schemas, then fills them. The fill step writes into the columns the first call creates, so
    ''' the two calls must run in this order.
    ''' </summary>
    Public Function DostavniceDobavljaca(indexi() As Integer) As Byte
        mIndexi = indexi
        InicijalizirajDostavniceDobavljaca()
        PopuniDostavniceDobavljaca()
    End Function

    ''' <summary>
    ''' Replaces both tables, so the columns always match what PopuniDostavniceDobavljaca copies by
    ''' position. mTablica takes 16 query fields into its first 16 columns and leaves Ovisni empty.
    ''' mTablicaArtikli takes 10 fields into IDFakture through rbr, Ukupno is computed afterwards,
    ''' and the columns after it stay empty.
    ''' </summary>
    Private Function InicijalizirajDostavniceDobavljaca() As Byte
        mTablica = New DataTable
        With mTablica.Columns
            .Clear()
            .Add("ID", GetType(Int32))
            .Add("Broj", GetType(Int32))
            .Add("Datum", GetType(Date))
            .Add("Partner", GetType(String))
            .Add("Adresa", GetType(String))
            .Add("Mjesto", GetType(String))
            .Add("Maticni", GetType(String))
            .Add("OIB", GetType(String))
            .Add("Iznos", GetType(Decimal))
            ' This column receives DobavljacBroj, the tenth header field.
            .Add("PartnerBroj", GetType(String))
            .Add("Komentar", GetType(String))
            .Add("Porez", GetType(Decimal))
            .Add("Sveukupno", GetType(Decimal))
            .Add("Storno", GetType(Int32))
            .Add("Dodatno", GetType(String))
            .Add("Drzava", GetType(String))
            .Add("Ovisni", GetType(Decimal))
        End With
        mTablicaArtikli = New DataTable
        With mTablicaArtikli.Columns
            .Clear()
            .Add("IDFakture", GetType(Int32))
            .Add("Sifra", GetType(String))
            .Add("Naziv", GetType(String))
            .Add("Mjera", GetType(String))
            .Add("Kolicina", GetType(Decimal))
            .Add("Cijena", GetType(Decimal))
            .Add("Rabat", GetType(Decimal))
            .Add("Iznos", GetType(Decimal))
            .Add("Porez", GetType(Decimal))
            .Add("rbr", GetType(Int32))
            .Add("Ukupno", GetType(Decimal))
            .Add("Ovisni", GetType(Decimal))
            .Add("Popust", GetType(Decimal))
            .Add("ProdCijena", GetType(Decimal))
            .Add("PorezStopaNabava", GetType(Decimal))
            .Add("IDPorezProd", GetType(Int32))
            .Add("PorezStopaProd", GetType(Decimal))
        End With
    End Function

    ''' <summary>
    ''' Fills the delivery-note tables for each ID in mIndexi: one header row for each note found,
    ''' followed by its lines in rbr order.
    ''' </summary>
    Private Function PopuniDostavniceDobavljaca() As Byte
        Using conn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                If mTablica IsNot Nothing Then mTablica.Rows.Clear()
                If mTablicaArtikli IsNot Nothing Then mTablicaArtikli.Rows.Clear()
                If mTablicaArtikli1 IsNot Nothing Then mTablicaArtikli1.Rows.Clear()

                conn.Open()
                Dim comm As New SQLiteCommand(String.Empty, conn)
                Dim dr As SQLiteDataReader = Nothing
                Dim Row As DataRow = Nothing
                comm.Parameters.Add("@ID", DbType.Int32)
                mTablica.Rows.Clear()
                mTablicaArtikli.Rows.Clear()
                For i As Integer = 0 To mIndexi.Length - 1
                    comm.CommandText = _
                        "SELECT DostavniceDobavljaca.ID, Broj, Datum, Partneri.Naziv, " & _
                             "Adresa, Posta || ' ' || Mjesto, MB, Partneri.OIB, Ukupno, DobavljacBroj, Komentar, " & _
                             "Porez, Sveukupno, Storno, Dodatno, Drzava FROM DostavniceDobavljaca LEFT OUTER JOIN " & _
                             "Partneri ON DostavniceDobavljaca.Partner = Partneri.ID WHERE DostavniceDobavljaca.ID = @ID"
                    comm.Parameters(0).Value = mIndexi(i)
                    ' An ID that matches no note is skipped after its reader is closed.
                    dr = comm.ExecuteReader(CommandBehavior.SingleRow)
                    If dr.Read Then
                        Row = mTablica.NewRow
                        Dim j As Int32
                        ' Copies every field by position, so Ukupno lands in Iznos and
                        ' DobavljacBroj in PartnerBroj. Adding or reordering a selected field
                        ' shifts every column after it.
                        For j = 0 To dr.FieldCount - 1
                            Row(j) = dr(j)
                        Next
                        mTablica.Rows.Add(Row)
                        dr.Close()
                        ' Cijena shows Kupovna, while Iznos is Kolicina times NabCijena rounded to
                        ' two decimals; for example, 3 × 12.50 gives 37.50. A missing unit join
                        ' leaves Mjera as DBNull.
                        comm.CommandText = "SELECT IDDostavnica, Sifra, DostavniceDobavljacaArtikli.Naziv, Mjere.Naziv, Kolicina, " & _
                              "Kupovna, Rabat, round(Kolicina * NabCijena ,2), PorezNabava, rbr FROM DostavniceDobavljacaArtikli LEFT OUTER JOIN " & _
                              "Mjere ON DostavniceDobavljacaArtikli.Mjera = Mjere.ID WHERE IDDostavnica = @ID ORDER BY rbr"
                        dr = comm.ExecuteReader
                        Dim r As SQLiteDataReader = dr
                        Do While r.Read
                            Row = mTablicaArtikli.NewRow
                            For k As Int32 = 0 To r.FieldCount - 1
                                Row(k) = r(k)
                            Next
                            ' Ukupno is the line amount plus tax: Iznos 37.50 with Porez 9.38
                            ' gives 46.88. A line with no tax value gets Ukupno equal to Iznos,
                            ' which avoids converting DBNull to Decimal.
                            If Not Row("Porez").Equals(DBNull.Value) Then
                                Row("Ukupno") = CDec(Row("Iznos")) + CDec(Row("Porez"))
                            Else
                                Row("Ukupno") = Row("Iznos")
                            End If
                            mTablicaArtikli.Rows.Add(Row)
                        Loop
                        r.Close()
                        r = Nothing
                    Else
                        dr.Close()
                    End If
                Next
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                conn.Close()
            End Try
        End Using
    End Function

#End Region

#Region "  Odobrenja  "

    ''' <summary>
    ''' Runs the two steps for approvals. Unlike the other entry points it takes no IDs and builds
    ''' no new schema, so the fill step works on whatever tables the previous report left.
    ''' </summary>
    Public Function Odobrenja() As Byte
        InicijalizirajOdobrenja()
        PopuniOdobrenja()
    End Function

    Private Function InicijalizirajOdobrenja() As Byte

    End Function

    ''' <summary>
    ''' Clears the rows of any existing tables and opens a connection; no query is run.
    ''' </summary>
    Private Function PopuniOdobrenja() As Byte
        Using conn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                If mTablica IsNot Nothing Then mTablica.Rows.Clear()
                If mTablicaArtikli IsNot Nothing Then mTablicaArtikli.Rows.Clear()
                If mTablicaArtikli1 IsNot Nothing Then mTablicaArtikli1.Rows.Clear()

                conn.Open()
                Dim comm As New SQLiteCommand(String.Empty, conn)
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                conn.Close()
            End Try
        End Using
    End Function

#End Region

#Region "   Povratnice kupaca   "

    ''' <summary>
    ''' Entry point for customer returns. m_sustav picks the price basis: 0 uses sale prices and
    ''' totals, and any other value uses purchase prices and totals. It is stored in _Sustav before
    ''' the fill step reads it.
    ''' </summary>
    Public Function PovratniceKupaca(indexi() As Integer, Optional ByVal m_sustav As Int32 = 0) As Byte
        _Sustav = m_sustav
        mIndexi = indexi
        InicijalizirajPovratniceKupaca()
        PopuniPovratniceKupaca()
    End Function

    ''' <summary>
    ''' Both tables have exactly as many columns as the matching queries return (11 for the header,
    ''' 8 for the lines), so positional copying fills every column.
    ''' </summary>
    Private Function InicijalizirajPovratniceKupaca() As Byte
        mTablica = New DataTable
        With mTablica.Columns
            .Clear()
            .Add("ID", GetType(Int32))
            .Add("Broj", GetType(Int32))
            .Add("Datum", GetType(Date))
            .Add("Partner", GetType(String))
            .Add("Adresa", GetType(String))
            .Add("Mjesto", GetType(String))
            .Add("Maticni", GetType(String))
            .Add("OIB", GetType(String))
            .Add("Iznos", GetType(Decimal))
            .Add("Dodatno", GetType(String))
            .Add("Drzava", GetType(String))
        End With
        mTablicaArtikli = New DataTable
        With mTablicaArtikli.Columns
            .Clear()
            .Add("IDFakture", GetType(Int32))
            .Add("Sifra", GetType(String))
            .Add("Naziv", GetType(String))
            .Add("Mjera", GetType(String))
            .Add("Kolicina", GetType(Decimal))
            .Add("Cijena", GetType(Decimal))
            .Add("Iznos", GetType(Decimal))
            .Add("rbr", GetType(Int32))
        End With
    End Function

    Private Function PopuniPovratniceKupaca() As Byte
        Using conn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                If mTablica IsNot Nothing Then mTablica.Rows.Clear()
                If mTablicaArtikli IsNot Nothing Then mTablicaArtikli.Rows.Clear()
                If mTablicaArtikli1 IsNot Nothing Then mTablicaArtikli1.Rows.Clear()

                conn.Open()
                Dim comm As New SQLiteCommand(String.Empty, conn)
                Dim dr As SQLiteDataReader = Nothing
                Dim Row As DataRow = Nothing
                comm.Parameters.Add("@ID", DbType.Int32)
                For i As Integer = 0 To mIndexi.Length - 1
                    ' The two header queries differ only in the total, ProdajaUkupno for _Sustav 0
                    ' and NabavaUkupno otherwise; either one lands in Iznos.
                    If _Sustav = 0 Then
                        comm.CommandText = _
                            "SELECT PovratKupcima.ID, Broj, Datum, Partneri.Naziv, " & _
                                "Adresa, Posta || ' ' || Mjesto, MB, Partneri.OIB, ProdajaUkupno, Dodatno, Drzava FROM PovratKupcima LEFT OUTER JOIN " & _
                                "Partneri ON PovratKupcima.Partner = Partneri.ID WHERE PovratKupcima.ID = @ID"
                    Else
                        comm.CommandText = _
                            "SELECT PovratKupcima.ID, Broj, Datum, Partneri.Naziv, " & _
                                "Adresa, Posta || ' ' || Mjesto, MB, Partneri.OIB, NabavaUkupno, Dodatno, Drzava FROM PovratKupcima LEFT OUTER JOIN " & _
                                "Partneri ON PovratKupcima.Partner = Partneri.ID WHERE PovratKupcima.ID = @ID"
                    End If

                    comm.Parameters(0).Value = mIndexi(i)
                    dr = comm.ExecuteReader(CommandBehavior.SingleRow)
                    If dr.Read Then
                        Row = mTablica.NewRow
                        Dim j As Int32
                        ' Copies by position; the ninth field, whichever total was chosen, lands
                        ' in Iznos.
                        For j = 0 To dr.FieldCount - 1
                            Row(j) = dr(j)
                        Next
                        mTablica.Rows.Add(Row)
                        dr.Close()
                        ' The line query follows the same choice, so lines and header use one
                        ' price basis. Iznos is Kolicina times the chosen price rounded to two
                        ' decimals; for example, 4 × 2.495 gives 9.98.
                        If _Sustav = 0 Then
                            comm.CommandText = "SELECT IDPovrat, Sifra, PovratKupciArtikli.Naziv, Mjere.Naziv, Kolicina, " & _
                                 "ProdCijena, round(Kolicina * ProdCijena,2), rbr FROM PovratKupciArtikli LEFT OUTER JOIN " & _
                                    "Mjere ON PovratKupciArtikli.Mjera = Mjere.ID WHERE IDPovrat = @ID ORDER BY rbr"
                        Else
                            comm.CommandText = "SELECT IDPovrat, Sifra, PovratKupciArtikli.Naziv, Mjere.Naziv, Kolicina, " & _
                                "NabCijena, round(Kolicina * NabCijena,2), rbr FROM PovratKupciArtikli LEFT OUTER JOIN " & _
                                  "Mjere ON PovratKupciArtikli.Mjera = Mjere.ID WHERE IDPovrat = @ID ORDER BY rbr"
                        End If

                        dr = comm.ExecuteReader
                        Dim r As SQLiteDataReader = dr
                        Do While r.Read
                            Row = mTablicaArtikli.NewRow
                            For k As Int32 = 0 To r.FieldCount - 1
                                Row(k) = r(k)
                            Next
                            mTablicaArtikli.Rows.Add(Row)
                        Loop
                        r.Close()
                        r = Nothing
                    Else
                        dr.Close()
                    End If
                Next
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                conn.Close()
            End Try
        End Using
    End Function

#End Region

#Region "   Povratnice dobavljačima   "

    ''' <summary>
    ''' Entry point for returns to suppliers, which has no price-basis switch and reads purchase
    ''' prices only.
    ''' </summary>
    Public Function PovratniceDobavljacima(indexi() As Integer) As Byte
        mIndexi = indexi
        InicijalizirajPovratniceDobavljacima()
        PopuniPovratniceDobavljacima()
    End Function

    ''' <summary>
    ''' Same layout as the customer-return tables, 11 header and 8 line columns, matching the
    ''' queries in PopuniPovratniceDobavljacima position for position.
    ''' </summary>
    Private Function InicijalizirajPovratniceDobavljacima() As Byte
        mTablica = New DataTable
        With mTablica.Columns
            .Clear()
            .Add("ID", GetType(Int32))
            .Add("Broj", GetType(Int32))
            .Add("Datum", GetType(Date))
            .Add("Partner", GetType(String))
            .Add("Adresa", GetType(String))
            .Add("Mjesto", GetType(String))
            .Add("Maticni", GetType(String))
            .Add("OIB", GetType(String))
            .Add("Iznos", GetType(Decimal))
            .Add("Dodatno", GetType(String))
            .Add("Drzava", GetType(String))
        End With
        mTablicaArtikli = New DataTable
        With mTablicaArtikli.Columns
            .Clear()
            .Add("IDFakture", GetType(Int32))
            .Add("Sifra", GetType(String))
            .Add("Naziv", GetType(String))
            .Add("Mjera", GetType(String))
            .Add("Kolicina", GetType(Decimal))
            .Add("Cijena", GetType(Decimal))
            .Add("Iznos", GetType(Decimal))
            .Add("rbr", GetType(Int32))
        End With
    End Function

    ''' <summary>
    ''' Fills the header and lines for each ID in mIndexi from PovratDobavljacima and
    ''' PovratDobavljaciArtikli; an ID without a header row adds nothing.
    ''' </summary>
    Private Function PopuniPovratniceDobavljacima() As Byte
        Using conn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                If mTablica IsNot Nothing Then mTablica.Rows.Clear()
                If mTablicaArtikli IsNot Nothing Then mTablicaArtikli.Rows.Clear()
                If mTablicaArtikli1 IsNot Nothing Then mTablicaArtikli1.Rows.Clear()

                conn.Open()
                Dim comm As New SQLiteCommand(String.Empty, conn)
                Dim dr As SQLiteDataReader = Nothing
                Dim Row As DataRow = Nothing
                comm.Parameters.Add("@ID", DbType.Int32)
                For i As Integer = 0 To mIndexi.Length - 1
                    comm.CommandText = _
                        "SELECT PovratDobavljacima.ID, Broj, Datum, Partneri.Naziv, " & _
                             "Adresa, Posta || ' ' || Mjesto, MB, Partneri.OIB, NabavaUkupno, Dodatno, Drzava FROM PovratDobavljacima LEFT OUTER JOIN " & _
                             "Partneri ON PovratDobavljacima.Partner = Partneri.ID WHERE PovratDobavljacima.ID = @ID"
                    comm.Parameters(0).Value = mIndexi(i)
                    dr = comm.ExecuteReader(CommandBehavior.SingleRow)
                    If dr.Read Then
                        Row = mTablica.NewRow
                        Dim j As Int32
                        For j = 0 To dr.FieldCount - 1
                            Row(j) = dr(j)
                        Next
                        mTablica.Rows.Add(Row)
                        dr.Close()
                        ' Line Iznos is Kolicina times NabCijena rounded to two decimals, while
                        ' the header Iznos comes from the stored NabavaUkupno rather than from
                        ' summing these lines.
                        comm.CommandText = "SELECT IDPovrat, Sifra, PovratDobavljaciArtikli.Naziv, Mjere.Naziv, Kolicina, " & _
                              "NabCijena, round(Kolicina * NabCijena,2), rbr FROM PovratDobavljaciArtikli LEFT OUTER JOIN " & _
                              "Mjere ON PovratDobavljaciArtikli.Mjera = Mjere.ID WHERE IDPovrat = @ID ORDER BY rbr"
                        dr = comm.ExecuteReader
                        Dim r As SQLiteDataReader = dr
                        Do While r.Read
                            Row = mTablicaArtikli.NewRow
                            For k As Int32 = 0 To r.FieldCount - 1
                                Row(k) = r(k)
                            Next
                            mTablicaArtikli.Rows.Add(Row)
                        Loop
                        r.Close()
                        r = Nothing
                    Else
                        dr.Close()
                    End If
                Next
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                conn.Close()
            End Try
        End Using
    End Function

#End Region

#Region "   Blagajnički izvještaj   "

    ''' <summary>
    ''' Entry point for the cash report: it stores the date range in _DatumOd and _datumDo, then
    ''' builds and fills a table with one row per day and one column per payment method.
    ''' </summary>
    Public Function BlagajnickiIzvjestaj(DatumOd As Date, datumDo As Date) As Byte
        _datumDo = datumDo
        _DatumOd = DatumOd
        InicijalizirajBlagajnickiIzvjestaj()
        PopuniBlagajnickiIzvjestaj()
    End Function

    ''' <summary>
    ''' Only Datum is defined here; the payment-method columns and Ukupno are added by the fill step
    ''' because they depend on the data.
    ''' </summary>
    Private Function InicijalizirajBlagajnickiIzvjestaj() As Byte
        mTablica = New DataTable("BlagajnickiIzvjestaj")
        mTablica.Columns.Add("Datum", GetType(Date))
    End Function

    ''' <summary>
    ''' Builds the cash report in two passes over Fakture and FaktureMalo, counting only rows with
    ''' storno = 0. The first pass turns each payment method seen in the range into a column; the
    ''' second adds daily sums into those columns.
    ''' </summary>
    Private Function PopuniBlagajnickiIzvjestaj() As Byte
        Using conn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                If mTablica IsNot Nothing Then mTablica.Rows.Clear()

                conn.Open()
                Dim comm As New SQLiteCommand(String.Empty, conn)
                Dim Row As DataRow = Nothing

                Dim sSpojiKolone As String = Nothing

                With comm.Parameters
                    .Clear()
                    ' The lower bound is moved to the first day of the year of DatumOd, so the
                    ' report starts at the beginning of that year whatever day was passed. The
                    ' upper bound is the last second of datumDo, so invoices from that whole day
                    ' count.
                    .AddWithValue("@DatumOd", New Date(_DatumOd.Year, 1, 1))
                    .AddWithValue("@DatumDo", New Date(_datumDo.Year, _datumDo.Month, _datumDo.Day, 23, 59, 59))
                End With

                ' UNION removes duplicates, so a method used in both invoice tables yields one
                ' column; ORDER BY sets the column order by name.
                comm.CommandText = "SELECT NacinPlacanja.Naziv FROM Fakture LEFT OUTER JOIN NacinPlacanja ON IDNacPlac = NacinPlacanja.ID " & _
                                        "WHERE storno = 0 AND Datum BETWEEN  @DatumOd  AND @DatumDo" & vbCrLf & _
                                        "union " & vbCrLf & _
                                        "SELECT NacinPlacanja.Naziv FROM FaktureMalo LEFT OUTER JOIN NacinPlacanja ON IDNacPlac = NacinPlacanja.ID " & _
                                        "WHERE storno = 0 AND Datum BETWEEN  @DatumOd  AND @DatumDo" & vbCrLf & _
                                        "ORDER BY NacinPlacanja.Naziv"
                Dim red() As DataRow
                Dim r As SQLiteDataReader = comm.ExecuteReader
                Do While r.Read
                    ' Each method column defaults to 0, so a new row has a number for every
                    ' method. That lets the additive update below and the Ukupno expression work
                    ' for methods with no sales on a given day.
                    mTablica.Columns.Add(r(0).ToString(), GetType(Decimal))
                    mTablica.Columns.Item(r(0).ToString()).DefaultValue = 0
                    ' Collects bracketed names joined by plus signs, such as [A] + [B]; the
                    ' brackets let names containing spaces be used in a DataColumn expression.
                    If sSpojiKolone Is Nothing Then
                        sSpojiKolone = "[" & r(0).ToString() & "]"
                    Else
                        sSpojiKolone &= " + " & "[" & r(0).ToString() & "]"
                    End If
                Loop
                r.Close()
                mTablica.Columns.Add("Ukupno", GetType(Decimal))
                ' Ukupno is a computed column: the DataTable derives it from the method columns,
                ' so it always equals their sum.
                mTablica.Columns.Item("Ukupno").Expression = sSpojiKolone
                r = Nothing

                ' DATE(Datum) drops the time so sums group per calendar day. UNION ALL keeps a day
                ' and method found in both tables as two separate rows, which the loop below adds
                ' together.
                comm.CommandText = "SELECT DATE(Datum), SUM(Sveukupno), NacinPlacanja.Naziv " & _
                                        "FROM Fakture LEFT OUTER JOIN NacinPlacanja ON IDNacPlac = NacinPlacanja.ID " & _
                                        "WHERE storno =0 AND Datum BETWEEN @DatumOd  AND @DatumDo " & _
                                        "GROUP BY DATE(Datum),NacinPlacanja.Naziv " & vbCrLf & _
                                        "UNION ALL" & vbCrLf & _
                                        "SELECT DATE(Datum), SUM(Sveukupno), NacinPlacanja.Naziv " & _
                                        "FROM FaktureMalo LEFT OUTER JOIN NacinPlacanja ON IDNacPlac = NacinPlacanja.ID " & _
                                        "WHERE storno =0 AND Datum BETWEEN @DatumOd  AND @DatumDo" & vbCrLf & _
                                        "GROUP BY DATE(Datum),NacinPlacanja.Naziv  " & vbCrLf & _
                                        "ORDER BY DATE(Datum), NacinPlacanja.Naziv"
                ' With CloseConnection, closing r1 also closes the connection.
                Dim r1 As SQLiteDataReader = comm.ExecuteReader(CommandBehavior.CloseConnection)
                Do While r1.Read
                    ' Looks up this day's row in the table being built; the text Vratidatum
                    ' returns for the date is placed in the filter after "Datum = ".
                    red = mTablica.Select("Datum = " & Vratidatum(CType(r1(0), Date), False, True))
                    ' When the day already has exactly one row, the sum is added to that method's
                    ' column; otherwise a new row is created. For example, 100 for a method from
                    ' Fakture and 40 for the same method and day from FaktureMalo end as 140 in
                    ' that column, and Ukupno includes it.
                    If red.Length = 1 Then
                        red(0).Item(r1(2).ToString()) = CType(red(0).Item(r1(2).ToString()), Decimal) + CType(r1(1), Decimal)
                    Else
                        Row = mTablica.NewRow
                        Row("Datum") = r1(0)
                        Row(r1(2).ToString()) = CType(r1(1), Decimal)
                        mTablica.Rows.Add(Row)
                    End If
                Loop
                r1.Close()
                r1 = Nothing
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                conn.Close()
            End Try
        End Using
    End Function
#End Region
#Region "  Izvještaji kartice artikala  "
    ''' <summary>
    ''' Entry point for item card reports: it stores the IDs, the date range, the SviZapisi flag and
    ''' the Fifo flag in fields, which must be set before the initialise and fill steps that follow
    ''' read them.
    ''' </summary>
    Public Function IzvjestajiKarticeArtikala(indexi() As Integer, ByVal DatumOd As Date, datumDo As Date, ByVal SviZapisi As Boolean, ByVal Fifo As Boolean) As Byte
        mIndexi = indexi
        _datumDo = datumDo
        _DatumOd = DatumOd
        _SviZapisi = SviZapisi
        _fifo = Fifo
        InicijalizirajIzvjestajiKarticeArtikala()
        PopuniIzvjestajiKarticeArtikala()
    End Function
#End Region
End Class
