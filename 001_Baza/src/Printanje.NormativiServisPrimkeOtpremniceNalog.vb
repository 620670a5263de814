' Loads the data for printed documents into in-memory DataTables from the local SQLite database: a
' norm with its component lines, service receipts, service delivery notes, service work orders,
' and the table layouts for work orders. Each public entry point first stores the requested IDs in
' mIndexi, then builds fresh tables with a fixed column order, then fills them. Reader fields are
' copied into rows by position, so each SELECT list must keep the same order and count as the
' columns of the table it feeds. The header table mTablica, the line table mTablicaArtikli and the
' consumption table mTablicaArtikli1 are shared fields, so each call replaces or empties what an
' earlier print left in them. Load errors are shown in a message box and not rethrown, and rows
' read before the error stay in the tables.
Partial Public Class Printanje
    Implements IDisposable


#Region "Normativ Pravi"

    ''' <summary>
    ''' Reads each norm whose ID is in mIndexi, one ID at a time. The header row goes into
    ''' _TablicaNormativi and the component lines into _TablicaNormativiArtikli, both copied by
    ''' column position. An empty mIndexi runs no query and adds nothing. An exception stops the
    ''' loop at the failing ID, and rows added for earlier IDs are kept.
    ''' </summary>
    Private Function PopuniNormativi() As Byte

        Using DataC As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                ' These three tables belong to the service prints and are emptied here. The norm
                ' rows go to _TablicaNormativi and _TablicaNormativiArtikli, which this method
                ' only appends to, so repeated calls add to whatever rows those tables already
                ' hold.
                If Not mTablica Is Nothing Then
                    mTablica.Rows.Clear()
                End If
                If Not mTablicaArtikli Is Nothing Then
                    mTablicaArtikli.Rows.Clear()
                End If
                If Not mTablicaArtikli1 Is Nothing Then
                    mTablicaArtikli1.Rows.Clear()
                End If
                DataC.Open()
                Dim DataK As New SQLite.SQLiteCommand(String.Empty, DataC)
                Dim DataT As SQLite.SQLiteDataReader = Nothing
                Dim DataR As DataRow = Nothing
                ' One Int32 parameter serves both statements of an iteration: its value is set
                ' once per ID and is then read by the header query and by the component query.
                DataK.Parameters.Add("@ID", DbType.Int32)
                For i As Integer = 0 To mIndexi.Length - 1
                    ' The text is set again at the top of every iteration because the component
                    ' query below replaces it on the same command. The six fields (ID, name,
                    ' Sifra, measure name, tax name, Cijena) fill _TablicaNormativi by position. A
                    ' missing tax or measure row gives DBNull through the outer joins instead of
                    ' dropping the norm.
                    DataK.CommandText = "SELECT NormativPravi.ID, NormativPravi.Naziv, Sifra, Mjere.Naziv, Porezi.Naziv, Cijena FROM NormativPravi LEFT OUTER JOIN Porezi ON IDPorez = Porezi.ID LEFT OUTER JOIN Mjere ON IDMjera = Mjere.ID WHERE NormativPravi.ID = @ID"
                    DataK.Parameters(0).Value = mIndexi(i)
                    ' SingleRow takes only the first match. An ID with no row adds neither a
                    ' header nor items, and its reader is closed on that path.
                    DataT = DataK.ExecuteReader(CommandBehavior.SingleRow)
                    If DataT.Read Then

                        DataR = _TablicaNormativi.NewRow()
                        ' Field j of the reader goes to column j of the new row, so adding or
                        ' reordering a field in the SELECT shifts every value that follows it.
                        For j As Integer = 0 To DataT.FieldCount - 1
                            DataR(j) = DataT(j)
                        Next
                        _TablicaNormativi.Rows.Add(DataR)

                        ' The header reader is closed before the same command is executed again,
                        ' because System.Data.SQLite will not run a command while that command
                        ' still has an active reader.
                        DataT.Close()

                        ' A component line points at either a service or a goods item through the
                        ' same IDArtikal, so both tables are outer-joined on it. The Artikal flag
                        ' then picks which table supplies the code, name and measure: 0 takes them
                        ' from Usluge and 1 takes them from Artikli. Any other flag value makes
                        ' all three CASE results NULL. ORDER BY rbr returns lines in their
                        ' sequence numbers, so lines with rbr 3, 1, 2 come out as 1, 2, 3.
                        DataK.CommandText = "SELECT IDNormativ, CASE " & _
                                    " WHEN Artikal = 0 THEN Usluge.Sifra " & _
                                    "WHEN Artikal = 1 THEN Artikli.Sifra " & _
                                    "END, " & _
                                    " CASE " & _
                                    " WHEN Artikal = 0 THEN Usluge.Naziv " & _
                                    "WHEN Artikal = 1 THEN Artikli.Naziv " & _
                                    "END, " & _
                                    "CASE " & _
                                    " WHEN Artikal = 0 THEN (SELECT Naziv FROM Mjere WHERE ID = Usluge.Mjera) " & _
                                    "WHEN Artikal = 1 THEN (SELECT Naziv FROM Mjere WHERE ID = Artikli.Mjera) " & _
                                    "END, " & _
                                    "NormativPraviArtikli.Kolicina, rbr FROM NormativPraviArtikli " & _
                                    "LEFT OUTER JOIN Artikli ON IDArtikal = Artikli.ID " & _
                                    "LEFT OUTER JOIN Usluge ON IDArtikal = Usluge.ID " & _
                                    "WHERE IDNormativ=@ID ORDER BY rbr"
                        ' This reader has no SingleRow, so it returns every component of the
                        ' current norm, possibly none.
                        DataT = DataK.ExecuteReader()

                        With DataT
                            Do While .Read
                                DataR = _TablicaNormativiArtikli.NewRow()
                                For j As Integer = 0 To .FieldCount - 1
                                    DataR(j) = .Item(j)
                                Next
                                _TablicaNormativiArtikli.Rows.Add(DataR)
                            Loop
                            .Close()
                        End With
                    Else
                        ' The reader is also closed on the no-match path, so it is not still open
                        ' when the next iteration executes the command again.
                        DataT.Close()
                    End If
                Next


            Catch ex As Exception
                ' The error is shown and swallowed. The caller carries on with whatever rows were
                ' loaded before the failure.
                MsgBox(ex.Message)
            Finally
                ' Runs on both the success and the error path. The Using block then disposes the
                ' connection as well.
                DataC.Close()
            End Try
        End Using

    End Function
#End Region


#Region "Servis Primke"
    ''' <summary>
    ''' The IDs must be stored before filling, because PopuniServisPrimke reads them from mIndexi.
    ''' The tables must be built before filling, because the fill creates rows with NewRow on them.
    ''' </summary>
    Public Function ServisPrimke(indexi() As Integer) As Byte
        mIndexi = indexi
        InicijalizirajServisPrimke()
        PopuniServisPrimke()
    End Function

    ''' <summary>
    ''' Builds new header and line tables, dropping both the schema and the rows of any earlier
    ''' print. The 17 header columns match the 17 header fields by position. Naziv lands in Partner
    ''' and MB in Maticni. The contact's Ime, Telefoni and Email land in Kontakt, KontaktTelefon and
    ''' KontaktMail, and the operator's Ime lands in Izradio.
    ''' </summary>
    Private Function InicijalizirajServisPrimke() As Byte
        mTablica = New DataTable
        With mTablica.Columns
            .Clear()
            .Add("ID", GetType(Integer))
            .Add("Broj", GetType(Integer))
            .Add("Datum", GetType(Date))
            .Add("Partner", GetType(String))
            .Add("Adresa", GetType(String))
            .Add("Mjesto", GetType(String))
            .Add("Maticni", GetType(String))
            .Add("OIB", GetType(String))
            .Add("Dodatno", GetType(String))
            .Add("Drzava", GetType(String))
            .Add("Telefon", GetType(String))
            .Add("Mail", GetType(String))
            .Add("Kontakt", GetType(String))
            .Add("KontaktTelefon", GetType(String))
            .Add("KontaktMail", GetType(String))
            .Add("Izradio", GetType(String))
            .Add("Komentar", GetType(String))
        End With

        ' The line table has 15 columns, but its query returns 14 fields. The copy loop fills
        ' IDPrimka through Mjera by position. GrupaString, the last column, is filled afterwards
        ' from IDGrupa.
        mTablicaArtikli = New DataTable
        mTablicaArtikli = New DataTable("Artikli")
        With mTablicaArtikli.Columns
            .Add("IDPrimka", GetType(Integer))
            .Add("Rbr", GetType(Integer))
            .Add("Naziv", GetType(String))
            .Add("IDGrupa", GetType(Integer))
            .Add("OpisKvar", GetType(String))
            .Add("Komentar", GetType(String))
            ' Adds Dodatno1 to Dodatno6 in the same order the line queries select Dodatno1 to
            ' Dodatno6.
            For i As Integer = 1 To 6
                .Add("Dodatno" & i.ToString, GetType(String))
            Next
            .Add("Kolicina", GetType(Decimal))
            .Add("Mjera", GetType(String))
            .Add("GrupaString", GetType(String))
        End With
    End Function
    ''' <summary>
    ''' Loads every receipt in mIndexi with a single batch of two statements: first all headers,
    ''' then all their lines. Lines link to headers by IDPrimka equal to the header ID.
    ''' </summary>
    Private Function PopuniServisPrimke() As Byte
        Using DataC As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                If Not mTablica Is Nothing Then
                    mTablica.Rows.Clear()
                End If
                If Not mTablicaArtikli Is Nothing Then
                    mTablicaArtikli.Rows.Clear()
                End If
                ' Receipts do not rebuild mTablicaArtikli1, so it may still hold a consumption
                ' table from an earlier work-order print. Clearing its rows keeps those old lines
                ' out of this print.
                If Not mTablicaArtikli1 Is Nothing Then
                    mTablicaArtikli1.Rows.Clear()
                End If
                DataC.Open()
                Dim DataK As New SQLite.SQLiteCommand(String.Empty, DataC)
                Dim DataT As SQLite.SQLiteDataReader = Nothing
                Dim DataR As DataRow = Nothing
                ' The returned text is placed directly after IN in both statements, so by SQL
                ' syntax it has to be a complete parenthesized list.
                Dim sIndexi As String = DajIndexiSqlIn(mIndexi)
                ' The two statements are separated by a semicolon and sent as one command. The
                ' reader exposes their results one after another, in the order the statements are
                ' written.
                Dim sSQL As String = "SELECT T1.ID, T1.Broj, T1.Datum, Naziv, Adresa, Mjesto, MB, T2.OIB, " & _
                "Dodatno, Drzava, Telefon, T2.Mail, T5.Ime, T5.Telefoni, T5.Email,T6.Ime, T1.Komentar " & _
                "FROM ServisPrimke T1 " & _
                "LEFT OUTER JOIN Partneri T2 ON T1.IDPartner = T2.ID " & _
                "LEFT OUTER JOIN PartneriKontakti T5 ON  T1.IDKontakt = T5.ID " & _
                "LEFT OUTER JOIN Operateri T6 ON T1.IDOperater = T6.ID " & _
                " WHERE T1.ID IN " & sIndexi & _
                                    ";SELECT IDPrimka, Rbr, ServisPrimkeArtikli.Naziv, IDGrupa, OpisKvara, " & _
                                    "Komentar, Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Kolicina, Mjere.Naziv FROM ServisPrimkeArtikli " & _
                                    "LEFT OUTER JOIN Mjere ON ServisPrimkeArtikli.IDMjera = Mjere.ID WHERE IDPrimka IN " & sIndexi

                DataK.CommandText = sSQL
                ' CloseConnection closes the connection when the reader is closed. The Finally
                ' below closes it too, which covers an exception thrown before the reader is
                ' closed.
                DataT = DataK.ExecuteReader(CommandBehavior.CloseConnection)

                With DataT
                    Do While .Read
                        DataR = mTablica.NewRow()
                        For i As Integer = 0 To DataT.FieldCount - 1
                            DataR(i) = DataT.Item(i)
                        Next
                        mTablica.Rows.Add(DataR)
                    Loop
                    ' This moves the reader to the line results. Without it, the second loop would
                    ' read nothing, because the first loop has already used up the header rows.
                    .NextResult()
                    Do While .Read
                        DataR = mTablicaArtikli.NewRow()
                        For i As Integer = 0 To DataT.FieldCount - 1
                            DataR(i) = DataT.Item(i)
                        Next
                        ' Fills the one column the query does not supply. CInt throws on a DBNull
                        ' IDGrupa, which sends control to the Catch while keeping the rows already
                        ' added.
                        DataR("GrupaString") = bServis.DajGrupaString(CInt(DataR("IDGrupa")))
                        mTablicaArtikli.Rows.Add(DataR)
                    Loop
                    .Close()
                End With

            Catch ex As Exception
                ' As with the other prints, the message is shown and the partly filled tables
                ' remain.
                MsgBox(ex.Message)
            Finally
                DataC.Close()
            End Try
        End Using
    End Function

#End Region

#Region "Servis Otpremnice"

    ''' <summary>
    ''' Follows the same order as ServisPrimke: store the IDs, build the tables, then fill them.
    ''' </summary>
    Public Function ServisOtpremnice(indexi() As Integer) As Byte
        mIndexi = indexi
        InicijalizirajServisOtpremnice()
        PopuniServisOtpremnice()
    End Function

    ''' <summary>
    ''' The column layouts are the same as for receipts. Here the header ID column receives the ID
    ''' of the receipt behind each delivery note, not the delivery note's own ID, as the query in
    ''' PopuniServisOtpremnice shows.
    ''' </summary>
    Private Function InicijalizirajServisOtpremnice() As Byte
        mTablica = New DataTable
        With mTablica.Columns
            .Clear()
            .Add("ID", GetType(Integer))
            .Add("Broj", GetType(Integer))
            .Add("Datum", GetType(Date))
            .Add("Partner", GetType(String))
            .Add("Adresa", GetType(String))
            .Add("Mjesto", GetType(String))
            .Add("Maticni", GetType(String))
            .Add("OIB", GetType(String))
            .Add("Dodatno", GetType(String))
            .Add("Drzava", GetType(String))
            .Add("Telefon", GetType(String))
            .Add("Mail", GetType(String))
            .Add("Kontakt", GetType(String))
            .Add("KontaktTelefon", GetType(String))
            .Add("KontaktMail", GetType(String))
            .Add("Izradio", GetType(String))
            .Add("Komentar", GetType(String))
        End With

        mTablicaArtikli = New DataTable
        mTablicaArtikli = New DataTable("Artikli")
        With mTablicaArtikli.Columns
            .Add("IDPrimka", GetType(Integer))
            .Add("Rbr", GetType(Integer))
            .Add("Naziv", GetType(String))
            .Add("IDGrupa", GetType(Integer))
            .Add("OpisKvar", GetType(String))
            .Add("Komentar", GetType(String))
            For i As Integer = 1 To 6
                .Add("Dodatno" & i.ToString, GetType(String))
            Next
            .Add("Kolicina", GetType(Decimal))
            .Add("Mjera", GetType(String))
            .Add("GrupaString", GetType(String))
        End With
    End Function

    ''' <summary>
    ''' Selects delivery notes by their own IDs but keys both tables by the receipt each note
    ''' belongs to. This lets header and line rows be matched through the ID and IDPrimka columns,
    ''' just as for receipts.
    ''' </summary>
    Private Function PopuniServisOtpremnice() As Byte
        Using DataC As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                If Not mTablica Is Nothing Then
                    mTablica.Rows.Clear()
                End If
                If Not mTablicaArtikli Is Nothing Then
                    mTablicaArtikli.Rows.Clear()
                End If
                If Not mTablicaArtikli1 Is Nothing Then
                    mTablicaArtikli1.Rows.Clear()
                End If
                DataC.Open()
                Dim DataK As New SQLite.SQLiteCommand(String.Empty, DataC)
                Dim DataT As SQLite.SQLiteDataReader = Nothing
                Dim DataR As DataRow = Nothing
                Dim sIndexi As String = DajIndexiSqlIn(mIndexi)
                ' T3.ID, the receipt ID, is selected into the ID column so that it equals IDPrimka
                ' on the line rows. The INNER JOIN to ServisPrimke leaves out any delivery note
                ' whose IDPrimka matches no receipt. Partner, contact and operator come from the
                ' delivery note itself through outer joins, giving DBNull when absent.
                Dim sSQL As String = "SELECT T3.ID, T1.Broj, T1.Datum, Naziv, Adresa, Mjesto, MB, T2.OIB, " & _
                "Dodatno, Drzava, Telefon, T2.Mail, T5.Ime, T5.Telefoni, T5.Email, T6.Ime, T1.Komentar " & _
                "FROM ServisOtpremnice T1 " & _
                "LEFT OUTER JOIN Partneri T2 ON T1.IDPartner = T2.ID " & _
                "INNER JOIN ServisPrimke T3 on T1.IDPrimka = T3.ID " & _
                "LEFT OUTER JOIN PartneriKontakti T5 ON  T1.IDKontakt = T5.ID " & _
                "LEFT OUTER JOIN Operateri T6 ON T1.IDOperater = T6.ID " & _
                " WHERE T1.ID IN " & sIndexi & _
                ";SELECT IDPrimka, Rbr, ServisPrimkeArtikli.Naziv, IDGrupa, OpisKvara, " & _
                                    "Komentar, Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Kolicina, Mjere.Naziv FROM ServisPrimkeArtikli " & _
                                    "LEFT OUTER JOIN Mjere ON ServisPrimkeArtikli.IDMjera = Mjere.ID WHERE IDPrimka IN " & _
                                    "(SELECT IDPrimka FROM ServisOtpremnice WHERE ID IN " & sIndexi & ")"

                ' The item statement matches IDPrimka with IN against a subquery, so every row
                ' the subquery returns is used. With several delivery note IDs passed, items
                ' come from each receipt they belong to.
                DataK.CommandText = sSQL
                DataT = DataK.ExecuteReader(CommandBehavior.CloseConnection)

                With DataT
                    Do While .Read
                        DataR = mTablica.NewRow()
                        For i As Integer = 0 To DataT.FieldCount - 1
                            DataR(i) = DataT.Item(i)
                        Next
                        mTablica.Rows.Add(DataR)
                    Loop
                    .NextResult()
                    Do While .Read
                        DataR = mTablicaArtikli.NewRow()
                        For i As Integer = 0 To DataT.FieldCount - 1
                            DataR(i) = DataT.Item(i)
                        Next
                        ' Fills the group text the query does not return. As with receipts, a NULL
                        ' IDGrupa makes CInt throw and ends the load.
                        DataR("GrupaString") = bServis.DajGrupaString(CInt(DataR("IDGrupa")))
                        mTablicaArtikli.Rows.Add(DataR)
                    Loop
                    .Close()
                End With

            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                DataC.Close()
            End Try
        End Using
    End Function

#End Region


#Region "ServisNalog"

    ''' <summary>
    ''' Besides the header and line tables of the other service prints, this entry point also fills
    ''' mTablicaArtikli1 with the goods and services consumed on each work order.
    ''' </summary>
    Public Function ServisNalog(indexi() As Integer) As Byte
        mIndexi = indexi
        InicijalizirajServisNalog()
        PopuniServisNalog()
    End Function
    ''' <summary>
    ''' The header and line layouts match the receipt ones. The third table, Utrosak, has ten
    ''' columns, one for each field of each SELECT in the consumption union.
    ''' </summary>
    Private Function InicijalizirajServisNalog() As Byte
        mTablica = New DataTable
        With mTablica.Columns
            .Clear()
            .Add("ID", GetType(Integer))
            .Add("Broj", GetType(Integer))
            .Add("Datum", GetType(Date))
            .Add("Partner", GetType(String))
            .Add("Adresa", GetType(String))
            .Add("Mjesto", GetType(String))
            .Add("Maticni", GetType(String))
            .Add("OIB", GetType(String))
            .Add("Dodatno", GetType(String))
            .Add("Drzava", GetType(String))
            .Add("Telefon", GetType(String))
            .Add("Mail", GetType(String))
            .Add("Kontakt", GetType(String))
            .Add("KontaktTelefon", GetType(String))
            .Add("KontaktMail", GetType(String))
            .Add("Izradio", GetType(String))
            .Add("Komentar", GetType(String))
        End With

        mTablicaArtikli = New DataTable("Artikli")
        With mTablicaArtikli.Columns
            .Add("IDPrimka", GetType(Integer))
            .Add("Rbr", GetType(Integer))
            .Add("Naziv", GetType(String))
            .Add("IDGrupa", GetType(Integer))
            .Add("OpisKvar", GetType(String))
            .Add("Komentar", GetType(String))
            For i As Integer = 1 To 6
                .Add("Dodatno" & i.ToString, GetType(String))
            Next
            .Add("Kolicina", GetType(Decimal))
            .Add("Mjera", GetType(String))
            .Add("GrupaString", GetType(String))
        End With

        ' The artikal column is set as a constant in the query: 1 for goods rows and 0 for service
        ' rows. Rows from the two sources can be told apart only through this column.
        mTablicaArtikli1 = New DataTable("Utrosak")
        With mTablicaArtikli1.Columns
            .Add("IDNalog", GetType(Integer))
            .Add("IDArtikal", GetType(Integer))
            .Add("Sifra", GetType(String))
            .Add("Naziv", GetType(String))
            .Add("Kolicina", GetType(Decimal))
            .Add("Cijena", GetType(Decimal))
            .Add("NabCijena", GetType(Decimal))
            .Add("Mjera", GetType(String))
            .Add("Rbr", GetType(Integer))
            .Add("artikal", GetType(Integer))
        End With
    End Function

    ''' <summary>
    ''' Runs three statements in one batch: the work-order headers, the receipt lines attached to
    ''' each work order, and the consumed goods and services. Each result is read into its own table
    ''' in that order.
    ''' </summary>
    Private Function PopuniServisNalog() As Byte
        Using DataC As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                If Not mTablica Is Nothing Then
                    mTablica.Rows.Clear()
                End If
                If Not mTablicaArtikli Is Nothing Then
                    mTablicaArtikli.Rows.Clear()
                End If
                If Not mTablicaArtikli1 Is Nothing Then
                    mTablicaArtikli1.Rows.Clear()
                End If
                DataC.Open()
                Dim DataK As New SQLite.SQLiteCommand(String.Empty, DataC)
                Dim DataT As SQLite.SQLiteDataReader = Nothing
                Dim DataR As DataRow = Nothing
                Dim sIndexi As String = DajIndexiSqlIn(mIndexi)
                ' The header takes partner and contact from the receipt the work order refers to
                ' (T3), but takes the operator from the work order itself. The INNER JOIN to
                ' ServisPrimke leaves out any work order whose IDPrimka matches no receipt. The
                ' text contains vbNewLine breaks and indentation only for layout, and SQLite
                ' ignores them.
                Dim sSQL As String = "SELECT T1.ID," & vbNewLine & _
                                               "                                               T1.Broj," & vbNewLine & _
                                               "                                               T1.Datum," & vbNewLine & _
                                               "                                               Naziv," & vbNewLine & _
                                               "                                               Adresa," & vbNewLine & _
                                               "                                               Mjesto," & vbNewLine & _
                                               "                                               MB," & vbNewLine & _
                                               "                                               T2.OIB," & vbNewLine & _
                                               "                                               Dodatno," & vbNewLine & _
                                               "                                               Drzava," & vbNewLine & _
                                               "                                               Telefon," & vbNewLine & _
                                               "                                               T2.Mail," & vbNewLine & _
                                               "                                               T5.Ime," & vbNewLine & _
                                               "                                               T5.Telefoni," & vbNewLine & _
                                               "                                               T5.Email," & vbNewLine & _
                                               "                                               T6.Ime," & vbNewLine & _
                                               "                                               T1.Komentar" & vbNewLine & _
                                               "                                          FROM ServisRadniNalog T1" & vbNewLine & _
                                               "                                               INNER JOIN" & vbNewLine & _
                                               "                                               ServisPrimke T3 ON T1.IDPrimka = T3.ID" & vbNewLine & _
                                               "                                               LEFT OUTER JOIN" & vbNewLine & _
                                               "                                               Partneri T2 ON t3.IDPartner = T2.ID" & vbNewLine & _
                                               "                                               LEFT OUTER JOIN" & vbNewLine & _
                                               "                                               PartneriKontakti T5 ON T3.IDKontakt = T5.ID" & vbNewLine & _
                                               "                                               LEFT OUTER JOIN" & vbNewLine & _
                                               "                                               Operateri T6 ON T1.IDOperater = T6.ID" & vbNewLine & _
                                               "                                               WHERE T1.ID IN " & sIndexi & ";" & vbNewLine & _
                                               "                                          SELECT IDRadniNalog," & vbNewLine & _
                                               "                                               Rbr," & vbNewLine & _
                                               "                                               T2.Naziv," & vbNewLine & _
                                               "                                               IDGrupa," & vbNewLine & _
                                               "                                               OpisKvara," & vbNewLine & _
                                               "                                               T1.Komentar," & vbNewLine & _
                                               "                                               T1.Dodatno1," & vbNewLine & _
                                               "                                               T1.Dodatno2," & vbNewLine & _
                                               "                                               T1.Dodatno3," & vbNewLine & _
                                               "                                               T1.Dodatno4," & vbNewLine & _
                                               "                                               T1.Dodatno5," & vbNewLine & _
                                               "                                               T1.Dodatno6," & vbNewLine & _
                                               "                                               Kolicina," & vbNewLine & _
                                               "                                               Mjere.Naziv" & vbNewLine & _
                                               "                                          FROM ServisRadniNalogArtikli T1" & vbNewLine & _
                                               "                                               INNER JOIN" & vbNewLine & _
                                               "                                               ServisPrimkeArtikli T2 ON T1.IDArtikal = T2.ID" & vbNewLine & _
                                               "                                               LEFT OUTER JOIN" & vbNewLine & _
                                               "                                               Mjere ON T2.IDMjera = Mjere.ID" & vbNewLine & _
                                               "                                          WHERE IDRadniNalog IN " & sIndexi & ";" & vbNewLine & _
                                               "                                          SELECT IDNalog," & vbNewLine & _
                                               "                                               IDArtikal," & vbNewLine & _
                                               "                                               a.Sifra," & vbNewLine & _
                                               "                                               a.Naziv," & vbNewLine & _
                                               "                                               RNB.Kolicina," & vbNewLine & _
                                               "                                               ifnull(RNB.Cijena,a.Cijena) AS Cijena," & vbNewLine & _
                                               "                                               ifnull(RNB.NabCijena, a.NabCijena) AS NabCijena," & vbNewLine & _
                                               "                                               ifnull(m.Naziv, 'kom')," & vbNewLine & _
                                               "                                               RNB.Rbr," & vbNewLine & _
                                               "                                               1 AS artikal" & vbNewLine & _
                                               "                                          FROM ServisRadniNalogRoba RNB" & vbNewLine & _
                                               "                                               JOIN" & vbNewLine & _
                                               "                                               Artikli a ON RNB.IDArtikal = a.ID" & vbNewLine & _
                                               "                                               LEFT JOIN" & vbNewLine & _
                                               "                                               mjere m ON a.Mjera = m.ID" & vbNewLine & _
                                               "                                          WHERE IDNalog IN " & sIndexi & vbNewLine & _
                                               "                                          union" & vbNewLine & _
                                               "                                          SELECT IDNalog," & vbNewLine & _
                                               "                                               IDUsluga AS IDArtikal," & vbNewLine & _
                                               "                                               u.Sifra," & vbNewLine & _
                                               "                                               u.Naziv," & vbNewLine & _
                                               "                                               RNU.Kolicina," & vbNewLine & _
                                               "                                               ifnull(RNU.Cijena,u.Cijena) AS Cijena," & vbNewLine & _
                                               "                                               NULL AS NabCijena," & vbNewLine & _
                                               "                                               ifnull(m.Naziv, 'kom')," & vbNewLine & _
                                               "                                               RNU.Rbr," & vbNewLine & _
                                               "                                               0 AS artikal" & vbNewLine & _
                                               "                                           FROM ServisRadniNalogUsluge RNU" & vbNewLine & _
                                               "                                                JOIN" & vbNewLine & _
                                               "                                                Usluge u ON RNU.IDUsluga = u.ID" & vbNewLine & _
                                               "                                                LEFT JOIN" & vbNewLine & _
                                               "                                                mjere m ON u.Mjera = m.ID" & vbNewLine & _
                                               "                                           WHERE IDNalog IN " & sIndexi

                DataK.CommandText = sSQL
                DataT = DataK.ExecuteReader(CommandBehavior.CloseConnection)

                With DataT
                    Do While .Read
                        DataR = mTablica.NewRow()
                        For i As Integer = 0 To DataT.FieldCount - 1
                            DataR(i) = DataT.Item(i)
                        Next
                        mTablica.Rows.Add(DataR)
                    Loop
                    ' The second result puts IDRadniNalog in the IDPrimka column, so line rows
                    ' link to the work-order ID held in the header's ID column. Its INNER JOIN to
                    ' ServisPrimkeArtikli keeps only work-order lines whose IDArtikal points at an
                    ' existing receipt line.
                    .NextResult()
                    Do While .Read
                        DataR = mTablicaArtikli.NewRow()
                        For i As Integer = 0 To DataT.FieldCount - 1
                            DataR(i) = DataT.Item(i)
                        Next
                        DataR("GrupaString") = bServis.DajGrupaString(CInt(DataR("IDGrupa")))
                        mTablicaArtikli.Rows.Add(DataR)
                    Loop
                    ' The third result is a UNION of goods and services. For each row, ifnull
                    ' takes the price stored on the work-order row and falls back to the catalog
                    ' price: a goods row with Cijena NULL and catalog Cijena 12.50 gives 12.50.
                    ' Services have no purchase price, so NabCijena is NULL for them, and a
                    ' missing measure becomes 'kom'. UNION also removes rows that are identical
                    ' across both parts. No ORDER BY is given, so the row order is not fixed.
                    .NextResult()
                    Do While .Read
                        ' The ten fields are copied by position into Utrosak: IDNalog, IDArtikal,
                        ' Sifra, Naziv, Kolicina, Cijena, NabCijena, the measure, Rbr and artikal.
                        DataR = mTablicaArtikli1.NewRow()
                        For i As Integer = 0 To DataT.FieldCount - 1
                            DataR(i) = DataT.Item(i)
                        Next
                        mTablicaArtikli1.Rows.Add(DataR)
                    Loop
                    .Close()
                End With

            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                DataC.Close()
            End Try
        End Using
    End Function

#End Region

#Region "Radni Nalog"


    ''' <summary>
    ''' Stores the IDs and builds the three work-order tables before PopuniRadniNalog is called.
    ''' That call then sees both the new IDs and the new empty tables.
    ''' </summary>
    Public Function RadniNalog(indexi() As Integer) As Byte
        mIndexi = indexi
        InicijalizirajRadniNalog()
        PopuniRadniNalog()

    End Function


    ''' <summary>
    ''' This header layout differs from the service prints. It has 15 columns, with no contact
    ''' fields, and adds Napomena after Komentar.
    ''' </summary>
    Private Function InicijalizirajRadniNalog() As Byte
        mTablica = New DataTable
        With mTablica.Columns
            .Clear()
            .Add("ID", GetType(Integer))
            .Add("Broj", GetType(Integer))
            .Add("Datum", GetType(Date))
            .Add("Partner", GetType(String))
            .Add("Adresa", GetType(String))
            .Add("Mjesto", GetType(String))
            .Add("Maticni", GetType(String))
            .Add("OIB", GetType(String))
            .Add("Dodatno", GetType(String))
            .Add("Drzava", GetType(String))
            .Add("Telefon", GetType(String))
            .Add("Mail", GetType(String))
            .Add("Izradio", GetType(String))
            .Add("Komentar", GetType(String))
            .Add("Napomena", GetType(String))
        End With

        ' The product line table has 17 columns. Its extra text columns are named Dodatni1 to
        ' Dodatni6, not Dodatno like in the service line tables, so code that addresses them by
        ' name must use this spelling.
        mTablicaArtikli = New DataTable
        mTablicaArtikli = New DataTable("Proizvodi")
        With mTablicaArtikli.Columns
            .Add("ID", GetType(Integer))                'zauzeto
            .Add("IDNalog", GetType(Integer))           'zauzeto
            .Add("IDProizvod", GetType(Integer))        'zauzeto
            .Add("Sifra", GetType(String))              'zauzeto
            .Add("Naziv", GetType(String))              'zauzeto
            .Add("Komentar", GetType(String))           'zauzeto
            .Add("Napomena", GetType(String))           'zauzeto
            For i As Integer = 1 To 6
                .Add("Dodatni" & i.ToString, GetType(String))   'zauzeto
            Next
            .Add("Kolicina", GetType(Decimal))                  'zauzeto
            .Add("Mjera", GetType(String))                      'zauzeto
            .Add("Rbr", GetType(Integer))                       'zauzeto
            .Add("ImaUtrosak", GetType(Integer))                'zauzeto
        End With

        ' This consumption table has an IDNalogProizvod column after IDNalog, giving 11 columns
        ' instead of the ten in the ServisNalog version. Any positional copy into it has to
        ' account for that shift of every later column by one.
        mTablicaArtikli1 = New DataTable("Utrosak")
        With mTablicaArtikli1.Columns
            .Add("IDNalog", GetType(Integer))
            .Add("IDNalogProizvod", GetType(Integer))
            .Add("IDArtikal", GetType(Integer))
            .Add("Sifra", GetType(String))
            .Add("Naziv", GetType(String))
            .Add("Kolicina", GetType(Decimal))
            .Add("Cijena", GetType(Decimal))
            .Add("NabCijena", GetType(Decimal))
            .Add("Mjera", GetType(String))
            .Add("Rbr", GetType(Integer))
            .Add("artikal", GetType(Integer))
        End With
    End Function

#End Region

End Class
