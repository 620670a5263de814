Imports System.Data.SQLite
Imports MigraDoc.RtfRendering
Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.Rendering
Imports System.Text.RegularExpressions
Imports Baza.Zakljucavanje
Imports System.Drawing.Printing
Imports MigraDoc.DocumentObjectModel.Styles
Imports System.Data.Odbc

Partial Public Class Printanje
    Implements IDisposable


    ''' <summary>
    ''' Copies the report options into the shared fields and then rebuilds and fills the tables.
    ''' PopuniKnjigaDugovanja reads its options only from these fields, so they must be assigned
    ''' before the two calls.
    ''' </summary>
    Public Function KnjigaDugovanja(ByVal m_sviZapisi As Boolean, ByVal strPartnerFilter As String, ByVal _SviRacuni As Boolean, ByVal _SviDatumi As Boolean, ByVal m_datumOd As Date, ByVal m_datumDo As Date, ByVal datumvalute As Boolean) As Byte

        _SviZapisi = m_sviZapisi
        ' The _SviRacuni argument is stored in _fifo. When it is False, every invoice query below
        ' adds Placeno = 0, so only unpaid invoices and the partners that have them are read.
        _fifo = _SviRacuni
        _StrPartneriDugujeFilter = strPartnerFilter
        ' The _SviDatumi argument is stored in _UkljuciPorez. When it is False, every invoice
        ' query is limited to the range from _DatumOd to _datumDo; when it is True, no date
        ' condition and no date parameters are added.
        _UkljuciPorez = _SviDatumi
        _DatumOd = m_datumOd
        _datumDo = m_datumDo

        InicijalizirajKnjigaDugovanja()
        PopuniKnjigaDugovanja(datumvalute)

    End Function
    ''' <summary>
    ''' Creates new tables for partners, their invoices and the invoice payments. The tables are
    ''' replaced on each call because mTablicaArtikli is also rebuilt with a different column set by
    ''' InicijalizirajProdajaUsluga.
    ''' </summary>
    Private Function InicijalizirajKnjigaDugovanja() As Byte

        mTablica = New DataTable("Partneri")
        With mTablica.Columns
            .Add("ID", GetType(Integer))
            .Add("Naziv", GetType(String))
            .Add("Adresa", GetType(String))
            .Add("Mjesto", GetType(String))
            .Add("MB", GetType(String))
            .Add("OIB", GetType(String))
            .Add("Dodatno", GetType(String))
            .Add("Drzava", GetType(String))
            .Add("Mail", GetType(String))
            .Add("Posta", GetType(String))
            .Add("Telefon", GetType(String))
            ' The partner reader fills only the first eleven columns by position, so Check starts
            ' at 1 and Poslano at 0 from these defaults, and FileName stays null.
            .Add("Check", GetType(Integer))
            .Item("Check").DefaultValue = 1
            .Add("Poslano", GetType(Integer))
            .Item("Poslano").DefaultValue = 0
            .Add("FileName", GetType(String))
        End With


        ' Sustav records which table an invoice came from: 0 for Fakture and 1 for FaktureMalo.
        ' The payment pass uses it to choose the matching payment table.
        mTablicaArtikli = New DataTable("Fakture")
        With mTablicaArtikli.Columns
            .Add("ID", GetType(Integer))
            .Add("IDPartner", GetType(Integer))
            .Add("Datum", GetType(DateTime))
            .Add("Sveukupno", GetType(Decimal))
            .Add("Sustav", GetType(Integer))
            .Add("Broj", GetType(String))
        End With

        ' Each payment row points back to its invoice through IDRacun, which holds the invoice ID.
        ' It is filled from the IDFakture column.
        mTablicaArtikli1 = New DataTable("Placanje")
        With mTablicaArtikli1.Columns
            .Add("Datum", GetType(DateTime))
            .Add("Iznos", GetType(Decimal))
            .Add("IDRacun", GetType(Integer))
        End With

    End Function

    ''' <summary>
    ''' Runs three passes over one connection and one reused command. First it reads the partners
    ''' that have at least one matching invoice. Then it reads each partner's invoices from both
    ''' invoice tables. Then it reads each invoice's payments.
    ''' </summary>
    Private Function PopuniKnjigaDugovanja(ByVal datumvalute As Boolean) As Byte

        Using mKonekcija As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try

                ' The rows are cleared even though the tables were just recreated, so the method
                ' also leaves clean tables if it is reached with tables already filled.
                If Not mTablica Is Nothing Then mTablica.Rows.Clear()
                If Not mTablicaArtikli Is Nothing Then mTablicaArtikli.Rows.Clear()
                If Not mTablicaArtikli1 Is Nothing Then mTablicaArtikli1.Rows.Clear()

                mKonekcija.Open()


                With New SQLiteCommand(String.Empty, mKonekcija)
                    Dim mRed As DataRow = Nothing
                    ' The column order must match the first eleven columns of mTablica, because
                    ' rows are copied by position and not by name.
                    Dim strSQL As String = "SELECT ID, Naziv, Adresa, Mjesto, MB, OIB, Dodatno, Drzava, mail, Posta, Tel FROM Partneri"
                    Dim bWhere As Boolean = False


                    ' _StrPartneriDugujeFilter is inserted as raw SQL text inside parentheses. It
                    ' must therefore be a complete boolean expression over Partneri columns.
                    If _SviZapisi = False Then
                        strSQL = strSQL & " WHERE (" & Me._StrPartneriDugujeFilter & ")"
                        bWhere = True
                    End If
                    ' The invoice-existence condition is always appended. It joins the optional
                    ' filter with AND, or it starts the WHERE clause when there is no filter.
                    If bWhere Then
                        strSQL = strSQL & " AND "
                    Else
                        strSQL = strSQL & " WHERE "
                        bWhere = True
                    End If

                    ' A partner is kept only if either invoice table has a non-storno invoice for
                    ' it. Both #PLACEHOLDER# tokens later receive the same extra conditions, so
                    ' this test uses the same paid and date rules as the per-partner invoice query
                    ' below.
                    strSQL = strSQL & "((SELECT COUNT(*) FROM Fakture WHERE Partner = Partneri.ID AND  storno = 0 #PLACEHOLDER#) > 0 OR (SELECT COUNT(*) FROM FaktureMalo WHERE Partner = Partneri.ID AND storno = 0  #PLACEHOLDER#) >0)"

                    Dim strPlaceholderPlaceno As String = String.Empty

                    If _fifo = False Then
                        strPlaceholderPlaceno = " AND Placeno = 0 "
                    End If

                    ' With datumvalute the range is tested against the due date, not the issue
                    ' date. The due date is Datum shifted by Odgoda days.
                    If _UkljuciPorez = False Then
                        If Not datumvalute Then
                            strPlaceholderPlaceno = strPlaceholderPlaceno + " AND Datum BETWEEN @DatumOd AND @DatumDo"
                        Else
                            ' The CASE writes the shift as '+N days' or '-N days'. For example,
                            ' Odgoda 30 gives Datum plus 30 days, and Odgoda -5 gives '-5 days'
                            ' through ABS, which is 5 days before Datum.
                            strPlaceholderPlaceno = strPlaceholderPlaceno & " AND CASE 
                                                                WHEN Odgoda >= 0 THEN datetime(Datum, '+' || Odgoda || ' days')
                                                                ELSE datetime(Datum, '-' || ABS(Odgoda) || ' days')
                                                             END 
                                                             BETWEEN @DatumOd AND @DatumDo"
                        End If

                        ' The date parameters are added only inside this branch, because only then
                        ' does the SQL contain @DatumOd and @DatumDo.
                        .Parameters.AddWithValue("@DatumOd", _DatumOd)
                        .Parameters.AddWithValue("@DatumDo", _datumDo)
                    End If

                    strSQL = strSQL.Replace("#PLACEHOLDER#", strPlaceholderPlaceno) & " Order By Naziv"

                    .CommandText = strSQL
                    Dim reader As SQLiteDataReader = .ExecuteReader

                    While reader.Read

                        mRed = mTablica.NewRow
                        ' The partner columns are copied by position into ID through Telefon.
                        For i As Integer = 0 To reader.FieldCount - 1

                            mRed(i) = reader(i)

                        Next
                        mTablica.Rows.Add(mRed)

                    End While

                    reader.Close()
                    reader = Nothing

                    ' Clearing the parameters makes @ID, added below, the first parameter. Both
                    ' later loops rely on this by setting Parameters(0).
                    .Parameters.Clear()

                    ' The constant 0 becomes the Sustav value for Fakture rows. BrojDodatno is the
                    ' seventh column, index 6, which the custom numbering reads below.
                    strSQL = "SELECT ID, Partner, Datum, Sveukupno, 0, Broj, BrojDodatno FROM Fakture WHERE Partner = @ID AND storno=0 "


                    ' With datumvalute, the due date is returned under the alias Datum. The ORDER
                    ' BY and all number formatting then use the due date instead of the issue
                    ' date.
                    If datumvalute = True Then
                        strSQL = "SELECT ID, Partner, CASE 
                                                    WHEN Odgoda >= 0 THEN datetime(Datum, '+' || Odgoda || ' days')
                                                    ELSE datetime(Datum, '-' || ABS(Odgoda) || ' days')
                                                   END As Datum 
                                     , Sveukupno, 0, Broj, BrojDodatno FROM Fakture WHERE Partner = @ID AND storno=0 "
                    End If

                    ' The paid and date conditions are applied separately to each half of the
                    ' UNION. The first half gets them here and the FaktureMalo half gets them
                    ' after its SELECT.
                    If _fifo = False Then 'Fifo metoda za SviRacuni = false
                        strSQL = strSQL + " AND Placeno = 0 "
                    End If

                    If _UkljuciPorez = False Then
                        If Not datumvalute Then
                            strSQL = strSQL + " AND  Datum BETWEEN @DatumOd AND @DatumDo"
                        Else
                            strSQL = strSQL + " AND  CASE 
                                                                WHEN Odgoda >= 0 THEN datetime(Datum, '+' || Odgoda || ' days')
                                                                ELSE datetime(Datum, '-' || ABS(Odgoda) || ' days')
                                                             END 
                                                             BETWEEN @DatumOd AND @DatumDo"
                        End If

                    End If

                    ' The constant 1 marks FaktureMalo rows. Because this constant differs from
                    ' the 0 in the first half, UNION's removal of duplicates never merges a row
                    ' from one table with a row from the other.
                    If datumvalute Then
                        strSQL = strSQL & " UNION SELECT ID, Partner, 
                                                        CASE 
                                                            WHEN Odgoda >= 0 THEN datetime(Datum, '+' || Odgoda || ' days')
                                                            ELSE datetime(Datum, '-' || ABS(Odgoda) || ' days')
                                                        END As Datum
                                                    , Sveukupno, 1, Broj, BrojDodatno FROM FaktureMalo WHERE Partner = @ID AND storno=0"
                    Else
                        strSQL = strSQL & " UNION SELECT ID, Partner, Datum, Sveukupno, 1, Broj, BrojDodatno FROM FaktureMalo WHERE Partner = @ID AND storno=0"
                    End If

                    If _fifo = False Then 'Fifo metoda za SviRacuni = false
                        strSQL = strSQL & " AND Placeno = 0 "
                    End If
                    If _UkljuciPorez = False Then
                        If Not datumvalute Then
                            strSQL = strSQL + " AND Datum BETWEEN @DatumOd AND @DatumDo"
                        Else
                            strSQL = strSQL + " AND  CASE 
                                                                WHEN Odgoda >= 0 THEN datetime(Datum, '+' || Odgoda || ' days')
                                                                ELSE datetime(Datum, '-' || ABS(Odgoda) || ' days')
                                                             END 
                                                             BETWEEN @DatumOd AND @DatumDo"
                        End If
                    End If

                    ' ORDER BY applies to the whole UNION, so invoices from both tables are
                    ' interleaved by date, or by due date when datumvalute is set.
                    strSQL = strSQL & " Order By Datum"
                    .CommandText = strSQL
                    .Parameters.Add("@ID", DbType.Int32)

                    If _UkljuciPorez = False Then
                        .Parameters.AddWithValue("@DatumOd", _DatumOd)
                        .Parameters.AddWithValue("@DatumDo", _datumDo)
                    End If

                    ' The same command is run once per partner with only @ID changed. Invoices are
                    ' therefore grouped by partner in partner-name order and sorted by date within
                    ' each partner.
                    For ii As Integer = 0 To mTablica.Rows.Count - 1
                        .Parameters(0).Value = mTablica.Rows(ii)("ID")
                        Dim reader2 As SQLiteDataReader = .ExecuteReader
                        ' The value is reset per partner. If NumeriranjeRacuna is not 0, 1 or 2,
                        ' no case assigns it, so an invoice shows the previous invoice's number,
                        ' or an empty string for the partner's first invoice.
                        Dim strFakturuUImeRacuna As String = String.Empty
                        With reader2
                            While .Read

                                mRed = mTablicaArtikli.NewRow

                                Select Case bOpcijeTvrtka.NumeriranjeRacuna
                                    Case 0
                                        ' Case 0 pads the number to at least three digits and adds
                                        ' the invoice year. For example, Broj 7 becomes 007
                                        ' followed by a slash and the four-digit year of Datum.
                                        strFakturuUImeRacuna = Format(.Item("Broj"), "00#") & "/" & Format(CDate(.Item("Datum")), "yyyy")
                                    Case 1
                                        ' Case 1 writes the four-digit year, a dash, the two-digit
                                        ' month and then the padded number. For example, Broj 7 in
                                        ' month 03 gives the year followed by -03007.
                                        strFakturuUImeRacuna = Format(CDate(.Item("Datum")), "yyyy") & "-" & Format(CDate(.Item("Datum")), "MM") & Format(CInt(.Item("Broj")), "00#")
                                    Case 2
                                        ' Case 2 fills a user template. Tokens <G> to <GGGG>, <M>
                                        ' to <MMMM> and <D> to <DDDD> are replaced with the
                                        ' matching year, month and day formats of Datum.
                                        If bOpcijeTvrtka.NumeriranjeCustomString.Length > 0 Then
                                            Dim strTemp As String = bOpcijeTvrtka.NumeriranjeCustomString
                                            strTemp = strTemp.Replace("<G>", Format(CDate(.Item("Datum")), "%y"))
                                            strTemp = strTemp.Replace("<GG>", Format(CDate(.Item("Datum")), "yy"))
                                            strTemp = strTemp.Replace("<GGG>", Format(CDate(.Item("Datum")), "yyy"))
                                            strTemp = strTemp.Replace("<GGGG>", Format(CDate(.Item("Datum")), "yyyy"))
                                            strTemp = strTemp.Replace("<M>", Format(CDate(.Item("Datum")), "%M"))
                                            strTemp = strTemp.Replace("<MM>", Format(CDate(.Item("Datum")), "MM"))
                                            strTemp = strTemp.Replace("<MMM>", Format(CDate(.Item("Datum")), "MMM"))
                                            strTemp = strTemp.Replace("<MMMM>", Format(CDate(.Item("Datum")), "MMMM"))
                                            strTemp = strTemp.Replace("<D>", Format(CDate(.Item("Datum")), "%d"))
                                            strTemp = strTemp.Replace("<DD>", Format(CDate(.Item("Datum")), "dd"))
                                            strTemp = strTemp.Replace("<DDD>", Format(CDate(.Item("Datum")), "ddd"))
                                            strTemp = strTemp.Replace("<DDDD>", Format(CDate(.Item("Datum")), "dddd"))
                                            ' <B> inserts the number unpadded. The padded forms
                                            ' with more B's are handled by the loop below.
                                            strTemp = strTemp.Replace("<B>", .Item("Broj").ToString)
                                            ' Pass ih builds a token of ih+1 B's and a format of
                                            ' ih zeros followed by #. For example, <BB> pads to
                                            ' two digits and <BBB> to three, so Broj 7 with <BBB>
                                            ' gives 007.
                                            For ih As Integer = 1 To strTemp.Length - 1

                                                Dim strParameter As String = "<"
                                                For count As Integer = 0 To ih
                                                    strParameter = strParameter & "B"
                                                Next
                                                strParameter = strParameter & ">"
                                                Dim s As String = String.Empty
                                                For i2 As Integer = 0 To ih - 1
                                                    s = s & "0"
                                                Next
                                                s = s & "#"
                                                strTemp = strTemp.Replace(strParameter, Format(.Item("Broj"), s))
                                            Next
                                            ' When BrojDodatno is null, the <DODATNO> token is
                                            ' left in the text as it is.
                                            If Not .IsDBNull(6) Then
                                                strTemp = strTemp.Replace("<DODATNO>", .Item("BrojDodatno").ToString)
                                            End If
                                            strFakturuUImeRacuna = strTemp
                                        Else
                                            ' An empty template falls back to the case 0 format.
                                            strFakturuUImeRacuna = Format(.Item("Broj"), "00#") & "/" & Format(CDate(.Item("Datum")), "yyyy")
                                        End If

                                End Select

                                mRed("Broj") = strFakturuUImeRacuna

                                ' The reader has seven columns, so this copies indexes 0 to 4 (ID,
                                ' Partner, Datum, Sveukupno, Sustav) by position. Broj keeps the
                                ' formatted string set above, and BrojDodatno has no column in the
                                ' table.
                                For i As Integer = 0 To .FieldCount - 3

                                    mRed(i) = .Item(i)

                                Next

                                mTablicaArtikli.Rows.Add(mRed)

                            End While
                            .Close()

                        End With

                    Next

                    ' The payment pass runs one query per invoice row. It can only run after all
                    ' partners' invoices are loaded.
                    For ii As Integer = 0 To mTablicaArtikli.Rows.Count - 1

                        ' Sustav chooses the payment table that matches the table the invoice came
                        ' from.
                        If CInt(mTablicaArtikli.Rows(ii)("Sustav")) = 0 Then
                            .CommandText = "SELECT Datum, Iznos, IDFakture FROM FakturePlacanje WHERE IDFakture = @ID"
                        Else
                            .CommandText = "SELECT Datum, Iznos, IDFakture FROM FaktureMaloPlacanje WHERE IDFakture = @ID"
                        End If

                        ' Parameters(0) is still @ID. Any date parameters left in the collection
                        ' are not used by these payment queries.
                        .Parameters(0).Value = mTablicaArtikli.Rows(ii)("ID")
                        Dim reader2 As SQLiteDataReader = .ExecuteReader

                        While reader2.Read

                            mRed = mTablicaArtikli1.NewRow

                            For i As Integer = 0 To reader2.FieldCount - 1

                                mRed(i) = reader2(i)

                            Next

                            mTablicaArtikli1.Rows.Add(mRed)

                        End While
                        reader2.Close()

                        reader2 = Nothing

                    Next

                End With

            Catch ex As Exception

                ' The error is shown as a message and not rethrown. The tables keep whatever rows
                ' were loaded before the failure.
                MsgBox(ex.Message)

            Finally

                mKonekcija.Close()

            End Try


        End Using

    End Function

    ''' <summary>
    ''' Stores the options in the shared fields and then rebuilds and fills the sales table. In this
    ''' report, Fifo set to False switches every query to the FaktureMalo and FakturaArtikliMalo
    ''' tables. SviZapisi decides whether only rows inside the date range get invoice numbers. A
    ''' null m_indexi means all service items.
    ''' </summary>
    Public Function ProdajaUsluga(ByVal m_indexi() As Integer, ByVal DatumOd As Date, ByVal datumDo As Date, ByVal SviZapisi As Boolean, ByVal Fifo As Boolean) As Byte
        mIndexi = m_indexi
        _datumDo = datumDo
        _DatumOd = DatumOd
        _SviZapisi = SviZapisi
        _fifo = Fifo
        InicijalizirajProdajaUsluga()
        PopuniProdajaUsluga()
    End Function

    ''' <summary>
    ''' Iznos is an expression column that the DataTable computes as Kolicina times Cijena, so it is
    ''' never read from the database. Brojevi stays empty until the second pass fills it.
    ''' </summary>
    Private Function InicijalizirajProdajaUsluga() As Byte
        mTablicaArtikli = New DataTable("Artikli")
        With mTablicaArtikli.Columns
            .Clear()
            .Add("Datum", GetType(Date))
            .Add("Naziv", GetType(String))
            .Add("Sifra", GetType(String))
            .Add("Mjera", GetType(String))
            .Add("Kolicina", GetType(Decimal))
            .Add("Cijena", GetType(Decimal))
            .Add("Iznos", GetType(Decimal), "Kolicina * Cijena")
            .Add("Brojevi", GetType(String))
        End With
    End Function

    ''' <summary>
    ''' Loads service sales grouped by day, name, code, unit and price, with quantities summed. It
    ''' then attaches to each grouped row the list of invoice numbers that contained that code on
    ''' that day.
    ''' </summary>
    Private Function PopuniProdajaUsluga() As Byte
        Using mKonekcija As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                If Not mTablica Is Nothing Then mTablica.Rows.Clear()
                If Not mTablicaArtikli Is Nothing Then mTablicaArtikli.Rows.Clear()
                If Not mTablicaArtikli1 Is Nothing Then mTablicaArtikli1.Rows.Clear()

                mKonekcija.Open()

                With New SQLiteCommand(String.Empty, mKonekcija)
                    Dim mRed As DataRow = Nothing
                    If mIndexi Is Nothing Then
                        ' Only rows with artikal = 0 from non-storno invoices are read. The same
                        ' item sold at two prices on one day gives two separate rows because
                        ' Cijena is part of the grouping.
                        .CommandText = "SELECT DATE(Datum), FakturaArtikli.Naziv, FakturaArtikli.Sifra, (SELECT Naziv FROM Mjere WHERE ID = FakturaArtikli.Mjera) AS MJERANAZIV, SUM(Kolicina), FakturaArtikli.Cijena FROM FakturaArtikli LEFT OUTER JOIN Fakture ON FakturaArtikli.IDFaktura =Fakture.ID WHERE artikal = 0 AND Fakture.storno = 0 GROUP BY DATE(Datum),FakturaArtikli.Naziv, FakturaArtikli.Sifra, MJERANAZIV, FakturaArtikli.Cijena ORDER BY DATE(Datum), FakturaArtikli.Naziv"
                    Else
                        Dim b As Boolean
                        Dim strSQl As String = "SELECT DATE(Datum), FakturaArtikli.Naziv, FakturaArtikli.Sifra, (SELECT Naziv FROM Mjere WHERE ID = FakturaArtikli.Mjera) AS MJERANAZIV, SUM(Kolicina), FakturaArtikli.Cijena FROM FakturaArtikli LEFT OUTER JOIN Fakture ON FakturaArtikli.IDFaktura =Fakture.ID WHERE artikal = 0 AND Fakture.storno = 0 AND (IDArtikal="
                        ' Builds an OR chain of the chosen IDs. For example, IDs 4 and 9 give
                        ' (IDArtikal=4 OR IDArtikal =9). The b flag makes sure only the first ID
                        ' is written without OR.
                        For i As Integer = 0 To mIndexi.Length - 1
                            If b = False Then
                                strSQl = strSQl & mIndexi(i).ToString
                                b = True
                            Else
                                strSQl = strSQl & " OR IDArtikal =" & mIndexi(i).ToString
                            End If
                        Next


                        strSQl = strSQl & ") GROUP BY DATE(Datum),FakturaArtikli.Naziv, FakturaArtikli.Sifra, MJERANAZIV, FakturaArtikli.Cijena ORDER BY DATE(Datum), FakturaArtikli.Naziv"
                        .CommandText = strSQl
                    End If
                    ' The switch is done by plain text replacement. Every occurrence of Fakture,
                    ' including qualified names such as Fakture.storno, becomes FaktureMalo. The
                    ' first Replace does not touch FakturaArtikli because its spelling differs, so
                    ' the second Replace still finds it.
                    If Not _fifo Then
                        .CommandText = .CommandText.Replace("Fakture", "FaktureMalo")
                        .CommandText = .CommandText.Replace("FakturaArtikli", "FakturaArtikliMalo")
                    End If

                    Dim reader As SQLiteDataReader = .ExecuteReader

                    While reader.Read

                        mRed = mTablicaArtikli.NewRow()

                        ' The six reader columns fill Datum through Cijena by position. Iznos is
                        ' left to its expression, and Brojevi stays null.
                        For i As Integer = 0 To reader.FieldCount - 1

                            mRed(i) = reader(i)

                        Next
                        mTablicaArtikli.Rows.Add(mRed)

                    End While

                    reader.Close()
                    reader = Nothing
                    '''''''''''-----------------------------BREJEVI RACUNA
                    Dim dr() As DataRow
                    ' The date range is applied here in memory and not in the SQL above. The sales
                    ' rows therefore include every date, and only the rows selected here receive
                    ' invoice numbers.
                    If _SviZapisi Then
                        dr = mTablicaArtikli.Select(String.Empty, "Datum")
                    Else
                        ' The bounds are widened by one day on each side and compared strictly,
                        ' and Vratidatum turns them into filter literals. For whole-day dates from
                        ' day 10 to day 12, the filter keeps rows dated 10, 11 and 12.
                        dr = mTablicaArtikli.Select("Datum > " & Vratidatum(_DatumOd.AddDays(-1), False, True) & " AND Datum < " & Vratidatum(_datumDo.AddDays(1), False, True), "Datum")
                    End If

                    If dr.Length > 0 Then
                        Dim str5 As String = String.Empty
                        Dim str6 As String = String.Empty
                        ' For one grouped row, lists the distinct invoice numbers on that day that
                        ' contain a service line with the same code, in number order.
                        .CommandText = "SELECT Broj, BrojDodatno FROM Fakture LEFT OUTER JOIN FakturaArtikli ON Fakture.ID = FakturaArtikli.IDFaktura WHERE DATE(Datum) = DATE(@Datum) AND storno = 0 AND Sifra = @Sifra AND artikal = 0 GROUP BY Broj ORDER BY Broj"
                        If Not _fifo Then
                            .CommandText = .CommandText.Replace("Fakture", "FaktureMalo")
                            .CommandText = .CommandText.Replace("FakturaArtikli", "FakturaArtikliMalo")
                        End If
                        ' The old parameters are cleared and the new ones are declared by name, so
                        ' they can be set by name in the loop.
                        With .Parameters
                            .Clear()
                            .Add("@Datum", DbType.DateTime)
                            .Add("@Sifra", DbType.String)
                        End With

                        For i As Integer = 0 To dr.Length - 1

                            ' Each query uses the grouped row's day and code as parameters.
                            .Parameters("@Datum").Value = dr(i)("Datum")
                            .Parameters("@Sifra").Value = dr(i)("Sifra")
                            Dim reader1 As SQLiteDataReader = .ExecuteReader

                            ' The list is reset for each grouped row. bprva makes sure the
                            ' separator is placed only between numbers.
                            str5 = String.Empty
                            Dim bprva As Boolean = False

                            With reader1
                                While .Read

                                    Select Case bOpcijeTvrtka.NumeriranjeRacuna
                                        Case 0
                                            ' In this pass, the year and month come from the
                                            ' grouped row's Datum, which is the invoice day. The
                                            ' number comes from the first reader column, Broj.
                                            str6 = Format(.Item(0), "00#") & "/" & Format(dr(i)("Datum"), "yyyy")
                                        Case 1
                                            str6 = Format(dr(i)("Datum"), "yyyy") & "-" & Format(dr(i)("Datum"), "MM") & Format(.Item(0), "00#")
                                        Case 2
                                            If bOpcijeTvrtka.NumeriranjeCustomString.Length > 0 Then
                                                Dim strTemp As String = bOpcijeTvrtka.NumeriranjeCustomString
                                                strTemp = strTemp.Replace("<G>", Format(dr(i)("Datum"), "%y"))
                                                strTemp = strTemp.Replace("<GG>", Format(dr(i)("Datum"), "yy"))
                                                strTemp = strTemp.Replace("<GGG>", Format(dr(i)("Datum"), "yyy"))
                                                strTemp = strTemp.Replace("<GGGG>", Format(dr(i)("Datum"), "yyyy"))
                                                strTemp = strTemp.Replace("<M>", Format(dr(i)("Datum"), "%M"))
                                                strTemp = strTemp.Replace("<MM>", Format(dr(i)("Datum"), "MM"))
                                                strTemp = strTemp.Replace("<MMM>", Format(dr(i)("Datum"), "MMM"))
                                                strTemp = strTemp.Replace("<MMMM>", Format(dr(i)("Datum"), "MMMM"))
                                                strTemp = strTemp.Replace("<D>", Format(dr(i)("Datum"), "%d"))
                                                strTemp = strTemp.Replace("<DD>", Format(dr(i)("Datum"), "dd"))
                                                strTemp = strTemp.Replace("<DDD>", Format(dr(i)("Datum"), "ddd"))
                                                strTemp = strTemp.Replace("<DDDD>", Format(dr(i)("Datum"), "dddd"))
                                                strTemp = strTemp.Replace("<B>", .Item("Broj").ToString)
                                                ' The padding works as in the debt book: pass j
                                                ' turns a token of j+1 B's into the number padded to
                                                ' j+1 digits.
                                                For j As Integer = 1 To strTemp.Length - 1

                                                    Dim strParameter As String = "<"
                                                    For count As Integer = 0 To j
                                                        strParameter = strParameter & "B"
                                                    Next
                                                    strParameter = strParameter & ">"
                                                    Dim s As String = String.Empty
                                                    For j2 As Integer = 0 To j - 1
                                                        s = s & "0"
                                                    Next
                                                    s = s & "#"
                                                    strTemp = strTemp.Replace(strParameter, Format(.Item("Broj"), s))
                                                Next
                                                ' When BrojDodatno is null, <DODATNO> is left in the
                                                ' text unchanged.
                                                If Not IsDBNull(.Item("BrojDodatno")) Then
                                                    strTemp = strTemp.Replace("<DODATNO>", .Item("BrojDodatno").ToString)
                                                End If
                                                str6 = strTemp
                                            Else
                                                ' An empty template falls back to the case 0 format.
                                                str6 = Format(.Item(0), "00#") & "/" & Format(dr(i)("Datum"), "yyyy")
                                            End If
                                    End Select


                                    ' For example, under case 0, invoices 5 and 8 on the same day
                                    ' give 005 and 008 with the year, joined by a comma and a
                                    ' space.
                                    If bprva = False Then
                                        str5 = str6
                                        bprva = True
                                    Else
                                        str5 = str5 & ", " & str6
                                    End If

                                End While
                                .Close()
                                ' dr holds references to rows of mTablicaArtikli, so this
                                ' assignment writes Brojevi directly into the table.
                                dr(i)("Brojevi") = str5
                            End With

                        Next

                    End If

                End With

            Catch ex As Exception

                ' The error is shown and not rethrown. Rows already loaded stay in
                ' mTablicaArtikli.
                MsgBox(ex.Message)

            Finally

                mKonekcija.Close()

            End Try


        End Using
    End Function
    ''' <summary>
    ''' Stores the range in the shared date fields and builds the URA table before PopuniURA fills
    ''' it. The fields must therefore be set before both calls.
    ''' </summary>
    Public Function URA(ByVal DatumOd As Date, ByVal datumDo As Date) As Byte

        _datumDo = datumDo
        _DatumOd = DatumOd
        InicijalizirajURA()
        PopuniURA()

    End Function


    ''' <summary>
    ''' Bases and taxes are kept in separate columns for each rate (0, 10, 22, 23 and 25), with
    ''' overall totals in Sveukupno and PorezUkupno.
    ''' </summary>
    Private Function InicijalizirajURA() As Byte
        mTablica = New DataTable("URA")
        With mTablica.Columns
            .Clear()
            .Add("Broj", GetType(String))
            .Add("Datum", GetType(DateTime))
            .Add("Partner", GetType(String))
            .Add("Maticni", GetType(String))
            .Add("OIB", GetType(String))
            .Add("Osnovica0", GetType(Decimal))
            .Add("Osnovica10", GetType(Decimal))
            .Add("Osnovica22", GetType(Decimal))
            .Add("Osnovica23", GetType(Decimal))
            .Add("Osnovica25", GetType(Decimal))
            .Add("Sveukupno", GetType(Decimal))
            .Add("PorezUkupno", GetType(Decimal))
            .Add("Porez10", GetType(Decimal))
            .Add("Porez22", GetType(Decimal))
            .Add("Porez23", GetType(Decimal))
            .Add("Porez25", GetType(Decimal))
            .Add("Placeno", GetType(Integer))
            ' rbr is numbered by the table itself, starting at 1 and never null. Each added row
            ' gets the next serial number without the filling code supplying a value.
            .Add("rbr", GetType(Integer))
            .Item("rbr").AutoIncrement = True
            .Item("rbr").AllowDBNull = False
            .Item("rbr").AutoIncrementSeed = 1

        End With



    End Function

End Class
