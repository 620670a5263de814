Imports System.Data.SQLite
Imports BarcodeLib
Imports NPOI.OpenXmlFormats.Spreadsheet
Imports Raverus.FiskalizacijaDEV
Imports System.Windows.Markup.Localizer
Imports System.Data
Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.DocumentObjectModel.Tables
Imports MigraDoc.RtfRendering
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util
Partial Public Class Printanje
    Implements IDisposable

    ''' <summary>
    ''' Fills mTablicaArtikli with one row per stock movement in the range, then mTablica with one
    ''' summary row per active item.
    ''' </summary>
    Function IzvjestajiRobnoStanje(ByVal DatumOd As DateTime, ByVal datumDo As DateTime) As Byte
        ' The range goes into the fields because PopuniIzvjestajiRobnoStanje reads _DatumOd and
        ' _datumDo instead of taking parameters. InicijalizirajIzvjestajiRobnoStanje has to run
        ' first. It rebuilds both tables, and the fill copies reader columns into mTablicaArtikli
        ' by position, so it needs those exact five columns in place.
        Me._datumDo = datumDo
        Me._DatumOd = DatumOd
        InicijalizirajIzvjestajiRobnoStanje()
        PopuniIzvjestajiRobnoStanje()
    End Function
    ''' <summary>
    ''' Each call replaces mTablica and mTablicaArtikli with new tables. Whatever layout another
    ''' report left in these shared fields (for example the card's header and line columns) is
    ''' dropped before the stock-report columns are defined.
    ''' </summary>
    Private Function InicijalizirajIzvjestajiRobnoStanje() As Byte
        'OSNOVNA TABLICA
        mTablica = New DataTable("Artikli")
        With mTablica.Columns
            .Clear()
            ' Only ID and the quantity and price columns are typed. Sifra and Naziv have no type
            ' given, so they default to String and take the master values as text.
            .Add("ID", GetType(System.Int32))
            .Add("Sifra")
            .Add("Naziv")
            .Add("Pocetno", GetType(Decimal))
            .Add("Ulaz", GetType(Decimal))
            .Add("Izlaz", GetType(Decimal))
            .Add("Stanje", GetType(Decimal))
            .Add("NabCijena", GetType(Decimal))
            .Add("NabCijenaAVG", GetType(Decimal))

            ' Expression columns are computed by the DataTable whenever they are read and are
            ' never assigned in code. With Ulaz 10 and NabCijena 2.5, IznosUlaz is 25. The AVG
            ' twins use NabCijenaAVG, the mean movement price, in place of the master price.
            .Add("IznosUlaz", GetType(Decimal), "Ulaz * NabCijena")
            .Add("IznosUlazAVG", GetType(Decimal), "Ulaz * NabCijenaAVG")

            ' Outgoing value uses the same two prices. With Izlaz 4 and NabCijena 2.5, IznosIzlaz
            ' is 10, and IznosUlaz minus IznosIzlaz gives the IznosStanje of 15.
            .Add("IznosIzlaz", GetType(Decimal), "Izlaz * NabCijena")
            .Add("IznosIzlazAVG", GetType(Decimal), "Izlaz * NabCijenaAVG")

            ' This is computed from Ulaz - Izlaz, not from Stanje. Because Pocetno is always 0,
            ' both give the same result. With Ulaz 10, Izlaz 4 and NabCijena 2.5, IznosStanje is
            ' 15.
            .Add("IznosStanje", GetType(Decimal), "(Ulaz - Izlaz) * NabCijena")
            .Add("IznosStanjeAVG", GetType(Decimal), "(Ulaz - Izlaz) * NabCijenaAVG")
        End With
        'OSNOVNA PRIVREMENA
        mTablicaArtikli = New DataTable("Zapisi")
        ' The order of these five columns must match the SELECT list below (IDArtikal, Datum,
        ' price, quantity, 0/1 flag), because the read loop assigns rDataRow(i) from reader column
        ' i with no name lookup.
        With mTablicaArtikli.Columns
            .Clear()
            .Add("IDArtikal", GetType(Integer))
            .Add("Datum", GetType(DateTime))
            .Add("NabCijena", GetType(Decimal))
            .Add("Kolicina", GetType(Decimal))
            .Add("Vrsta", GetType(Integer)) '0 = ULAZ, 1 = Izlaz
        End With
    End Function
    ''' <summary>
    ''' Reads every stock movement in the range from the local SQLite database into mTablicaArtikli.
    ''' It then aggregates those rows per item of kGlavna.TablaArtikli into mTablica. Both tables
    ''' must already exist with the columns set by InicijalizirajIzvjestajiRobnoStanje.
    ''' </summary>
    Private Function PopuniIzvjestajiRobnoStanje() As Byte

        Dim rArtikli() As DataRow
        Dim rArtikal As DataRow
        Dim rZapis As DataRow

        ' The Using block disposes the connection even when the Try returns early. The Finally
        ' closes it as well, so the connection is released on both the success path and the
        ' failure path.
        Using cnLokalno = New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                ' Rows are cleared but the columns are kept. A repeated fill on the same tables
                ' therefore starts from empty instead of appending to an earlier run.
                If mTablica IsNot Nothing Then
                    mTablica.Rows.Clear()
                End If
                If mTablicaArtikli IsNot Nothing Then
                    mTablicaArtikli.Rows.Clear()
                End If
                cnLokalno.Open()
                ' The command is created with empty text. The real SQL is assigned next, and the
                ' same command object then takes the two date parameters.
                Dim cmdLokalno As New SQLiteCommand(String.Empty, cnLokalno)
                Dim drLokalno As SQLiteDataReader = Nothing
                Dim rDataRow As DataRow = Nothing

                ' Vrsta 0 is incoming: supplier delivery lines, incoming invoice lines not linked
                ' to a supplier delivery (so none is counted twice), and customer returns. Vrsta 1
                ' is outgoing: article and normative lines of delivery notes and invoices (plain
                ' and retail), and supplier returns. Invoices referenced by a delivery note are
                ' skipped. Documents with a Rate row whose Rata is above 1 are skipped. A
                ' normative quantity is multiplied by its parent line's quantity, so 2 per unit on
                ' a 3-unit line gives 6. Its price is NormativNabCijena, else the latest earlier
                ' incoming-invoice price, else the master price.
                cmdLokalno.CommandText = "SELECT DostavniceDobavljacaArtikli.IDArtikal, Datum, NabCijena, Kolicina, 0 FROM DostavniceDobavljacaArtikli LEFT OUTER JOIN DostavniceDobavljaca ON IDDostavnica = DOstavniceDobavljaca.ID " &
                                         "WHERE  storno = 0 AND DostavniceDobavljaca.Datum >= @DatumOd AND DostavniceDobavljaca.Datum <= @DatumDo " &
                                         " UNION ALL " &
                                         "SELECT UFaktureArtikli.IDArtikal, Datum, NabCijena, Kolicina, 0 FROM UFaktureArtikli LEFT OUTER JOIN UFakture ON IDUFaktura = UFakture.ID " &
                                         "WHERE artikal = 1 AND storno = 0 AND IDDostavnicaDobavljaca IS NULL " &
                                         "AND UFakture.Datum >= @DatumOd AND UFakture.Datum <= @DatumDo " &
                                         " UNION ALL " &
                                         "SELECT DostavnicaNormativ.IDArtikal, Datum, CASE WHEN NormativNabCijena IS NULL THEN CASE WHEN (SELECT COUNT(*) FROM UFakture INNER JOIN UFaktureArtikli ON UFakture.ID=UFaktureArtikli.IDUFaktura WHERE Datum < Dostavnice.Datum AND storno = 0 AND Artikal = 1 AND IDArtikal = DostavnicaNormativ.IDArtikal) > 0  " &
                                         " THEN (SELECT NabCijena FROM UFakture INNER JOIN UFaktureArtikli ON UFakture.ID=UFaktureArtikli.IDUFaktura WHERE Datum < Dostavnice.Datum AND storno = 0 AND Artikal = 1 AND IDArtikal = DostavnicaNormativ.IDArtikal ORDER BY Datum DESC LIMIT 1) else (SELECT NabCijena FROM Artikli WHERE ID = DostavnicaNormativ.IDArtikal)  end ELSE NormativNabCijena END, (Kolicina * (SELECT Kolicina FROM DostavnicaArtikli WHERE ID = DostavnicaNormativ.IDDostavnicaArtikli)), 1 " &
                                         " FROM DostavnicaNormativ LEFT OUTER JOIN Dostavnice ON IDDostavnica= Dostavnice.ID " &
                                         "WHERE  Artikal= 1  AND Dostavnice.Datum >= @DatumOd AND Dostavnice.Datum <= @DatumDo AND storno = 0 AND (SELECT COUNT(*) FROM Rate WHERE Rata > 1 AND VrstaDokumenta = 1 AND IDDokument=Dostavnice.ID) = 0" &
                                         " UNION ALL " &
                                         "SELECT DostavnicaMaloNormativ.IDArtikal, Datum, CASE WHEN NormativNabCijena IS NULL THEN CASE WHEN (SELECT COUNT(*) FROM UFakture INNER JOIN UFaktureArtikli ON UFakture.ID=UFaktureArtikli.IDUFaktura WHERE Datum < DostavniceMalo.Datum AND storno = 0 AND Artikal = 1 AND IDArtikal = DostavnicaMaloNormativ.IDArtikal) > 0  " &
                                         " THEN (SELECT NabCijena FROM UFakture INNER JOIN UFaktureArtikli ON UFakture.ID=UFaktureArtikli.IDUFaktura WHERE Datum < DostavniceMalo.Datum AND storno = 0 AND Artikal = 1 AND IDArtikal = DostavnicaMaloNormativ.IDArtikal ORDER BY Datum DESC LIMIT 1) else (SELECT NabCijena FROM Artikli WHERE ID = DostavnicaMaloNormativ.IDArtikal) " &
                                         " end  ELSE NormativNabCijena END, (Kolicina * (SELECT Kolicina FROM DostavnicaMaloArtikli WHERE ID = DostavnicaMaloNormativ.IDDostavnicaArtikli)), 1" &
                                         " FROM DostavnicaMaloNormativ LEFT OUTER JOIN DostavniceMalo ON IDDostavnica= DostavniceMalo.ID WHERE  Artikal= 1  AND DostavniceMalo.Datum >= @DatumOd AND DostavniceMalo.Datum <= @DatumDo AND storno = 0 AND (SELECT COUNT(*) FROM Rate WHERE Rata > 1 AND VrstaDokumenta = 2 AND IDDokument=DostavniceMalo.ID) = 0 " &
                                         " UNION ALL " &
                                         "SELECT DostavnicaArtikli.IDArtikal, Datum, CijenaNabava, Kolicina, 1 FROM DostavnicaArtikli LEFT OUTER JOIN Dostavnice ON IDDostavnica= Dostavnice.ID WHERE artikal = 1 " &
                                         " AND Dostavnice.Datum >= @DatumOd AND Dostavnice.Datum <= @DatumDo AND storno = 0 AND (SELECT COUNT(*) FROM Rate WHERE Rata > 1 AND VrstaDokumenta = 1 AND IDDokument=Dostavnice.ID) = 0 " &
                                         " UNION ALL " &
                                         "SELECT DostavnicaMaloArtikli.IDArtikal, Datum, CijenaNabava, Kolicina, 1 FROM DostavnicaMaloArtikli LEFT OUTER JOIN DostavniceMalo ON IDDostavnica= DostavniceMalo.ID WHERE artikal = 1" &
                                         " AND DostavniceMalo.Datum >= @DatumOd AND DostavniceMalo.Datum <= @DatumDo AND storno = 0 AND (SELECT COUNT(*) FROM Rate WHERE Rata > 1 AND VrstaDokumenta = 2 AND IDDokument=DostavniceMalo.ID) = 0 " &
                                         " UNION ALL " &
                                         "SELECT FakturaNormativ.IDArtikal, Datum, CASE WHEN NormativNabCijena IS NULL THEN CASE WHEN (SELECT COUNT(*) FROM UFakture INNER JOIN UFaktureArtikli ON UFakture.ID=UFaktureArtikli.IDUFaktura WHERE Datum < Fakture.Datum AND storno = 0 AND Artikal = 1 AND IDArtikal = FakturaNormativ.IDArtikal) > 0  " &
                                         " THEN (SELECT NabCijena FROM UFakture INNER JOIN UFaktureArtikli ON UFakture.ID=UFaktureArtikli.IDUFaktura WHERE Datum < Fakture.Datum AND storno = 0 AND Artikal = 1 AND IDArtikal = FakturaNormativ.IDArtikal ORDER BY Datum DESC LIMIT 1) else (SELECT NabCijena FROM Artikli WHERE ID = FakturaNormativ.IDArtikal)  end  " &
                                         " ELSE NormativNabCijena END, ( FakturaNormativ.Kolicina * (SELECT Kolicina FROM FakturaArtikli WHERE ID = FakturaNormativ.IDFakturaArtikli)), 1" &
                                         " FROM FakturaNormativ LEFT OUTER JOIN Fakture ON IDFaktura = Fakture.ID WHERE Artikal= 1  AND Fakture.Datum >= @DatumOd AND Fakture.Datum <= @DatumDo  AND storno = 0 AND (SELECT COUNT(*) FROM Rate WHERE Rata > 1 AND VrstaDokumenta = 1 AND IDDokument=Fakture.ID) = 0 AND (SELECT COUNT(*) FROM Dostavnice WHERE IDFaktura = Fakture.ID) = 0 " &
                                         " UNION ALL " &
                                         "SELECT FakturaMaloNormativ.IDArtikal, Datum, CASE WHEN NormativNabCijena IS NULL THEN CASE WHEN (SELECT COUNT(*) FROM UFakture INNER JOIN UFaktureArtikli ON UFakture.ID=UFaktureArtikli.IDUFaktura WHERE Datum < FaktureMalo.Datum AND storno = 0 AND Artikal = 1 AND IDArtikal = FakturaMaloNormativ.IDArtikal) > 0  " &
                                         " THEN (SELECT NabCijena FROM UFakture INNER JOIN UFaktureArtikli ON UFakture.ID=UFaktureArtikli.IDUFaktura WHERE Datum < FaktureMalo.Datum AND storno = 0 AND Artikal = 1 AND IDArtikal = FakturaMaloNormativ.IDArtikal ORDER BY Datum DESC LIMIT 1) else (SELECT NabCijena FROM Artikli WHERE ID = FakturaMaloNormativ.IDArtikal) " &
                                         " end  ELSE NormativNabCijena END, (Kolicina * (SELECT Kolicina FROM FakturaArtikliMalo WHERE ID = FakturaMaloNormativ.IDFakturaArtikli)), 1 " &
                                         " FROM FakturaMaloNormativ LEFT OUTER JOIN FaktureMalo ON IDFaktura = FaktureMalo.ID WHERE Artikal= 1  " &
                                         " AND FaktureMalo.Datum >= @DatumOd AND FaktureMalo.Datum <= @DatumDo  AND storno = 0 AND (SELECT COUNT(*) FROM Rate WHERE Rata > 1 AND VrstaDokumenta = 2 AND IDDokument=FaktureMalo.ID) = 0 AND (SELECT COUNT(*) FROM DostavniceMalo WHERE IDFaktura = FaktureMalo.ID) = 0 " &
                                         " UNION ALL " &
                                         "SELECT FakturaArtikli.IDArtikal, Datum, CijenaNabava, Kolicina, 1 FROM FakturaArtikli LEFT OUTER JOIN Fakture ON IDFaktura = Fakture.ID WHERE artikal = 1  AND Fakture.Datum >= @DatumOd AND Fakture.Datum <= @DatumDo AND storno = 0 AND (SELECT COUNT(*) FROM Rate WHERE Rata > 1 AND VrstaDokumenta = 1 AND IDDokument=Fakture.ID) = 0 AND (SELECT COUNT(*) FROM Dostavnice WHERE IDFaktura = Fakture.ID) = 0 " &
                                         " UNION ALL " &
                                         "SELECT FakturaArtikliMalo.IDArtikal, Datum, CijenaNabava, Kolicina, 1 FROM FakturaArtikliMalo LEFT OUTER JOIN FaktureMalo ON IDFaktura = FaktureMalo.ID WHERE artikal = 1 AND FaktureMalo.Datum >= @DatumOd AND FaktureMalo.Datum <= @DatumDo AND storno = 0 AND (SELECT COUNT(*) FROM Rate WHERE Rata > 1 AND VrstaDokumenta = 2 AND IDDokument=FaktureMalo.ID) = 0 AND (SELECT COUNT(*) FROM DostavniceMalo WHERE IDFaktura = FaktureMalo.ID) = 0 " &
                                         " UNION ALL " &
                                         "SELECT  PovratKupciArtikli.IDArtikal, Datum, NabCijena, Kolicina, 0 FROM PovratKupciArtikli LEFT OUTER JOIN PovratKupcima ON IDPovrat = PovratKupcima.ID WHERE storno = 0  AND PovratKupcima.Datum >= @DatumOd AND PovratKupcima.Datum <= @DatumDo " &
                                         " UNION ALL " &
                                         "SELECT PovratDobavljaciArtikli.IDArtikal, Datum, NabCijena, Kolicina, 1 FROM PovratDobavljaciArtikli LEFT OUTER JOIN PovratDobavljacima ON IDPovrat = PovratDobavljacima.ID WHERE storno = 0  AND PovratDobavljacima.Datum >= @DatumOd AND PovratDobavljacima.Datum <= @DatumDo  " &
                                         " ORDER BY Datum"

                ' Both bounds are passed exactly as given and compared inclusively against each
                ' document's Datum. Unlike the card report, no time-of-day widening is applied
                ' here.
                With cmdLokalno.Parameters
                    .Clear()
                    .AddWithValue("@DatumOd", Me._DatumOd)
                    .AddWithValue("@DatumDo", Me._datumDo)
                End With
                ' The union is ordered by Datum, so mTablicaArtikli fills in date order. The sums
                ' and averages below do not depend on that order.
                drLokalno = cmdLokalno.ExecuteReader
                While drLokalno.Read()
                    rDataRow = mTablicaArtikli.NewRow
                    ' Each reader column goes to the same position in the row. A NULL from SQLite
                    ' arrives as DBNull and stays null in the typed column, which is why the
                    ' Compute filters below test IS NOT NULL.
                    For i As Integer = 0 To drLokalno.FieldCount - 1 Step 1
                        rDataRow(i) = drLokalno.Item(i)
                    Next
                    mTablicaArtikli.Rows.Add(rDataRow)
                End While

                ' The reader is closed before the Finally closes the connection. The aggregation
                ' after the Using block works only on the in-memory table.
                drLokalno.Close()
            Catch ex As Exception
                ' After a failure the message is shown and no summary rows are built.
                MsgBox(ex.Message)
                ' Returning from inside the Try still runs the Finally, so the connection is
                ' closed before the method exits with 0.
                Return 0
            Finally
                cnLokalno.Close()
            End Try
        End Using

        ' Only items with Aktivan = 1 get a row. Movements of inactive items are read but never
        ' reported.
        rArtikli = kGlavna.TablaArtikli.Select("Aktivan = 1")
        ' Ukupno holds the mean price, UkupnoU the incoming total and UkupnoI the outgoing total.
        ' Every iteration sets all three in either its Try or its Catch, so no value carries over
        ' from the previous item.
        Dim Ukupno As Decimal
        Dim UkupnoU As Decimal
        Dim UkupnoI As Decimal

        ' Each active item gets exactly one summary row, even with no movements in the range. Such
        ' an item shows zero Ulaz, Izlaz, Stanje and NabCijenaAVG.
        For i As Integer = 0 To rArtikli.Length - 1
            rArtikal = rArtikli(i)
            ' The new row follows mTablica's schema. It is filled column by column and added only
            ' at the end of the iteration.
            rZapis = mTablica.NewRow

            Try
                ' Compute returns DBNull when no row matches, and converting that to Decimal
                ' throws. The catch therefore gives 0 to every item with no movement in the range.
                UkupnoU = mTablicaArtikli.Compute("SUM(Kolicina)", "Vrsta = 0 AND Kolicina IS NOT NULL AND IDArtikal = " & rArtikal("ID").ToString)
            Catch ex As Exception
                UkupnoU = 0
            End Try

            Try
                ' Outgoing is summed the same way on Vrsta 1. The item ID is appended as literal
                ' text, so the filter compares IDArtikal with that number directly.
                UkupnoI = mTablicaArtikli.Compute("SUM(Kolicina)", "Vrsta = 1 AND Kolicina IS NOT NULL AND IDArtikal = " & rArtikal("ID").ToString)
            Catch ex As Exception
                UkupnoI = 0
            End Try

            ' Both incoming and outgoing rows take part, including normative rows whose price came
            ' from the fallback chain in the query.
            Try
                ' This is a plain mean over incoming and outgoing rows, not weighted by quantity.
                ' Prices 10 and 20 on quantities 1 and 9 give 15, not 19.
                Ukupno = mTablicaArtikli.Compute("AVG(NabCijena)", "NabCijena IS NOT NULL AND IDArtikal = " & rArtikal("ID").ToString)
            Catch ex As Exception
                ' An item with no priced rows gets 0. Its AVG-based amounts then come out as 0
                ' whatever its quantities are.
                Ukupno = 0
            End Try

            ' ID, Sifra and Naziv come straight from the master row, so the summary shows the
            ' master's code and name, not anything read from the documents.
            rZapis("ID") = rArtikal("ID")
            rZapis("Sifra") = rArtikal("Sifra")
            rZapis("Naziv") = rArtikal("Naziv")
            ' There is no opening balance, so Stanje covers only the movements inside the range.
            rZapis("Pocetno") = 0
            rZapis("Ulaz") = UkupnoU
            rZapis("Izlaz") = UkupnoI
            ' With Ulaz 10 and Izlaz 4, Stanje is 6. An item with only outgoing rows shows a
            ' negative Stanje.
            rZapis("Stanje") = (UkupnoU - UkupnoI)
            ' This is the item's current master price, not a price from the period's documents.
            ' IznosUlaz, IznosIzlaz and IznosStanje value all quantities at it.
            rZapis("NabCijena") = rArtikal("NabCijena")
            ' The mean movement price feeds IznosUlazAVG, IznosIzlazAVG and IznosStanjeAVG through
            ' their expressions.
            rZapis("NabCijenaAVG") = Ukupno

            mTablica.Rows.Add(rZapis)

        Next
    End Function

    ''' <summary>
    ''' m_indexi limits the card to the listed item IDs; Nothing lists every item that has
    ''' movements.
    ''' </summary>
    Function IzvjestajiRobnaKartica(ByVal DatumOd As DateTime, ByVal datumDo As DateTime, Optional m_indexi() As Integer = Nothing) As Byte
        ' mIndexi is a shared field read by PopuniIzvjestajiRobnaKartica, so it must be set before
        ' that call. Passing Nothing overwrites any list left by an earlier call, which makes the
        ' card include every item again.
        mIndexi = m_indexi
        Me._datumDo = datumDo
        Me._DatumOd = DatumOd
        ' InicijalizirajIzvjestajiRobnaKartica replaces mTablica and mTablicaArtikli with the card
        ' layout, so it must run before the fill assigns rows by column name.
        InicijalizirajIzvjestajiRobnaKartica()
        PopuniIzvjestajiRobnaKartica()
    End Function
    ''' <summary>
    ''' mTablica gets one header row per item (ID, Sifra, Naziv). mTablicaArtikli gets one line per
    ''' document row, linked to its header through IDArtikal.
    ''' </summary>
    Private Function InicijalizirajIzvjestajiRobnaKartica() As Byte
        'OSNOVNA TABLICA
        mTablica = New DataTable("Artikli")
        With mTablica.Columns
            .Clear()
            .Add("ID", GetType(System.Int32))
            .Add("Sifra")
            .Add("Naziv")
        End With
        'OSNOVNA PRIVREMENA
        mTablicaArtikli = New DataTable("Zapisi")
        With mTablicaArtikli.Columns
            .Clear()
            .Add("IDArtikal", GetType(Integer))
            .Add("Datum", GetType(DateTime))
            ' In this table Naziv holds the document description built by the query (type, number
            ' and partner name), not the item name.
            .Add("Naziv")
            .Add("NabCijena", GetType(Decimal))
            .Add("Cijena", GetType(Decimal))
            .Add("Kolicina", GetType(Decimal))
            ' Vrsta can also be -1 here, for inventory rows read from the query.
            .Add("Vrsta", GetType(Integer)) '0 = ULAZ, 1 = Izlaz
            .Add("rbr", GetType(Integer))
            ' rbr numbers the rows in read order, which keeps rows of the same date in query
            ' order.
            .Item("rbr").AutoIncrement = True
            ' Disallowing nulls causes no failure, because AutoIncrement gives rbr a value on
            ' every NewRow. With the default seed and step, the first row gets 0 and each later
            ' row gets one more.
            .Item("rbr").AllowDBNull = False


            ' If either operand is NULL the result is NULL. This happens on incoming rows, whose
            ' Cijena is NULL.
            .Add("Iznos", GetType(Decimal), "Kolicina * Cijena")
            ' IznosNabava values the line at its purchase price. A customer return of 2 units at
            ' NabCijena 5 arrives with Kolicina -2 and so gives -10.
            .Add("IznosNabava", GetType(Decimal), "Kolicina * NabCijena")

        End With
    End Function
    ''' <summary>
    ''' Runs the card query for the range and the optional item list. It fills mTablica with one
    ''' header per item and mTablicaArtikli with one line per document row.
    ''' </summary>
    Private Function PopuniIzvjestajiRobnaKartica() As Byte
        ' blnDodaj is local and starts as False on each call, so the first ID of every filter is
        ' written without a leading comma.
        Dim blnDodaj As Boolean

        Using cnLokalno = New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try

                If mTablica IsNot Nothing Then
                    mTablica.Rows.Clear()
                End If
                If mTablicaArtikli IsNot Nothing Then
                    mTablicaArtikli.Rows.Clear()
                End If
                ' mTablicaArtikli1 is not created by the card initializer. It is only emptied if
                ' an earlier step already created it.
                If mTablicaArtikli1 IsNot Nothing Then
                    mTablicaArtikli1.Rows.Clear()
                End If
                cnLokalno.Open()
                Dim cmdLokalno As New SQLiteCommand(String.Empty, cnLokalno)

                ' The same rDataRow variable is reused in the loop, first for a new header row and
                ' then for each line row.
                Dim rDataRow As DataRow = Nothing

                ' Vrsta is 0 for incoming invoices and supplier returns, 1 for invoices, retail
                ' invoices and customer returns, and -1 for closed inventories (Zakljucena > 0),
                ' which carry the counted KolicinaNova. Both returns negate their quantity: a
                ' customer return lowers outgoing and a supplier return lowers incoming. When an
                ' invoice's CijenaNabava is 0, the latest incoming invoice price dated before it
                ' is used, else 0. Cijena is NULL on incoming invoices and supplier returns. UNION
                ' ALL keeps identical lines, and ORDER BY Sifra, Datum sorts the whole union.
                Dim strSql As String = "SELECT 0, IDArtikal, Sifra, Naziv, Datum, 'UL.RN. br.' || Broj || ' - ' || (SELECT Naziv FROM Partneri WHERE ID = Partner) AS NAZIV_DOKUMENT, ROUND(NabCijena,2), Kolicina, NULL AS Cijena " &
                                         "FROM UFaktureArtikli LEFT OUTER JOIN UFakture ON IDUFaktura = UFakture.ID WHERE  Datum BETWEEN @DatumOd AND @DatumDo AND artikal >= 1 AND storno = 0 " &
                                         vbCrLf &
                                         "UNION ALL " &
                                         vbCrLf &
                                         $"SELECT 1, IDArtikal, Sifra, Naziv, Datum, 'RACUN br.' || Broj || ' - ' || (SELECT Naziv FROM Partneri WHERE ID = Partner) AS NAZIV_DOKUMENT, CASE WHEN CijenaNabava =0 THEN IfNULL((SELECT ROUND(NabCijena,2) " &
                                                                                                $"FROM UFaktureArtikli LEFT OUTER JOIN UFakture ON IDUFaktura = UFakture.ID WHERE UFaktureArtikli.IDArtikal =FakturaArtikli.IDArtikal AND UFakture.Datum < Fakture.Datum  AND storno = 0 ORDER BY Datum DESC LIMIT 1),0) ELSE ROUND(CijenaNabava,2) END, Kolicina, ROUND(Cijena,2) " &
                                         $"FROM FakturaArtikli LEFT OUTER JOIN Fakture ON IDFaktura = Fakture.ID WHERE  Datum BETWEEN @DatumOd AND @DatumDo AND artikal >= 1 AND storno = 0 AND (SELECT COUNT(*) FROM Rate WHERE Rata > 1 AND VrstaDokumenta = 1 AND IDDokument=Fakture.ID) = 0 " &
                                         vbCrLf &
                                         "UNION ALL " &
                                         vbCrLf &
                                         $"SELECT 1, IDArtikal, Sifra, Naziv, Datum,'RACUN (maloprodaja) br.' || Broj || ' - ' || (SELECT Naziv FROM Partneri WHERE ID = Partner) AS NAZIV_DOKUMENT, CASE WHEN CijenaNabava =0 THEN IfNULL((SELECT ROUND(NabCijena,2) " &
                                                                                                 $"FROM UFaktureArtikli LEFT OUTER JOIN UFakture ON IDUFaktura = UFakture.ID WHERE UFaktureArtikli.IDArtikal =FakturaArtikliMalo.IDArtikal AND UFakture.Datum < FaktureMalo.Datum  AND storno = 0 ORDER BY Datum DESC LIMIT 1),0) ELSE ROUND(CijenaNabava,2) END, Kolicina, ROUND(Cijena,2) " &
                                         $"FROM FakturaArtikliMalo LEFT OUTER JOIN FaktureMalo ON IDFaktura = FaktureMalo.ID WHERE  Datum BETWEEN @DatumOd AND @DatumDo AND artikal >= 1 AND storno = 0 AND (SELECT COUNT(*) FROM Rate WHERE Rata > 1 AND VrstaDokumenta = 2 AND IDDokument=FaktureMalo.ID) = 0 " &
                                         vbCrLf &
                                         "UNION ALL " &
                                         vbCrLf &
                                         "SELECT 1, IDArtikal, Sifra, Naziv, Datum,'POVR. KUPCA br.' || Broj || ' - ' || (SELECT Naziv FROM Partneri WHERE ID = Partner) AS NAZIV_DOKUMENT, ROUND(NabCijena,2), 0- Kolicina, ROUND(ProdCijena,2) AS Cijena " &
                                         "FROM PovratKupciArtikli LEFT OUTER JOIN PovratKupcima ON IDPovrat = PovratKupcima.ID WHERE  Datum BETWEEN @DatumOd AND @DatumDo AND storno = 0 " &
                                         vbCrLf &
                                         "UNION ALL " &
                                         vbCrLf &
                                         "SELECT 0, IDArtikal, Sifra, Naziv, Datum,'POVR. DOBAV. br.' || Broj || ' - ' || (SELECT Naziv FROM Partneri WHERE ID = Partner) AS NAZIV_DOKUMENT, ROUND(NabCijena,2), 0- Kolicina, NULL AS Cijena " &
                                         "FROM PovratDobavljaciArtikli LEFT OUTER JOIN PovratDobavljacima ON IDPovrat = PovratDobavljacima.ID WHERE Datum BETWEEN @DatumOd AND @DatumDo AND storno = 0 UNION ALL " &
                                         vbCrLf &
                                         "SELECT -1, IDArtikal, Sifra, Naziv, Datum,'INVENTURA br.' || Broj AS NAZIV_DOKUMENT, InventureArtikli.NabCijena, KolicinaNova, InventureArtikli.ProdCijena AS Cijena " &
                                         "FROM (InventureArtikli INNER JOIN Artikli ON IDArtikal= Artikli.ID) LEFT OUTER JOIN Inventure ON IDInventure = Inventure.ID WHERE Datum BETWEEN @DatumOd AND @DatumDo AND Zakljucena > 0 " &
                                         "ORDER BY Sifra, Datum"

                ' In the query, each description joins a label, Broj and the partner name with ||.
                ' In SQLite a NULL in any part makes the whole description NULL. Prices are
                ' rounded to two decimals in every branch except inventory, which also takes Sifra
                ' and Naziv through its join with Artikli. Both invoice branches leave out
                ' documents that have a Rate row with Rata above 1.
                Dim strFilter As String
                'POSTAVI FILTER
                If mIndexi IsNot Nothing Then
                    ' For {3, 7, 9} this gives " AND IDArtikal IN (3,7,9) ". blnDodaj keeps the
                    ' comma off the first ID. When mIndexi is Nothing, no filter is added and
                    ' every item is listed.
                    strFilter = " AND IDArtikal IN ("
                    ' Duplicate IDs only repeat inside the IN list and do not duplicate any rows.
                    For i As Integer = 0 To mIndexi.Length - 1 Step 1
                        If blnDodaj Then
                            strFilter &= "," & mIndexi(i).ToString
                        Else
                            strFilter &= mIndexi(i).ToString
                            blnDodaj = True
                        End If
                    Next
                    strFilter &= ") "
                    ' The item filter is spliced in after each occurrence of " @DatumOd AND
                    ' @DatumDo ". All six branches contain that exact text. Changing its spacing
                    ' in one branch silently drops the filter there.
                    strSql = strSql.Replace(" @DatumOd AND @DatumDo ", " @DatumOd AND @DatumDo " &
                                                      strFilter)

                End If
                ' The command text is set only after the optional filter has been spliced in.
                ' Before that, strSql is still the unfiltered query.
                cmdLokalno.CommandText = strSql

                ' Parameters are added by name, so the same two values serve every occurrence of
                ' @DatumOd and @DatumDo in all six branches.
                With cmdLokalno.Parameters
                    .Clear()
                    ' The bounds are widened to 00:00:00 and 23:59:59, so BETWEEN covers both
                    ' whole days whatever time of day the caller passes.
                    .AddWithValue("@DatumOd", New DateTime(Me._DatumOd.Year, Me._DatumOd.Month, Me._DatumOd.Day, 0, 0, 0))
                    .AddWithValue("@DatumDo", New DateTime(Me._datumDo.Year, Me._datumDo.Month, Me._datumDo.Day, 23, 59, 59))
                End With
                ' CloseConnection makes closing the reader also close the connection. The later
                ' Close in Finally then acts on an already closed connection.
                Dim drLokalno As SQLiteDataReader = cmdLokalno.ExecuteReader(CommandBehavior.CloseConnection)
                While drLokalno.Read()
                    ' A NULL IDArtikal turns into an empty string, so such rows are skipped
                    ' entirely.
                    If drLokalno.Item("IDArtikal").ToString.Length > 0 Then
                        ' The first row of each item adds its header row. Because rows arrive
                        ' sorted by Sifra, mTablica ends up in Sifra order with one row per item.
                        If Me.mTablica.Select("ID = " & drLokalno.Item("IDArtikal").ToString).Length = 0 Then
                            ' The header takes ID, Sifra and Naziv from the first row seen for the
                            ' item. For the inventory branch these come from Artikli through the
                            ' join.
                            rDataRow = Me.mTablica.NewRow
                            rDataRow.Item("ID") = drLokalno.Item("IDArtikal")
                            rDataRow.Item("Sifra") = drLokalno.Item("Sifra")
                            rDataRow.Item("Naziv") = drLokalno.Item("Naziv")
                            Me.mTablica.Rows.Add(rDataRow)
                        End If
                        'UNOS
                        rDataRow = Me.mTablicaArtikli.NewRow
                        ' Each line row links back to its header through IDArtikal. Datum is
                        ' copied as read, including its time of day.
                        rDataRow.Item("IDArtikal") = drLokalno.Item("IDArtikal")
                        rDataRow.Item("Datum") = drLokalno.Item("Datum")
                        ' The description goes into this table's Naziv column. It stays null when
                        ' the query built a NULL description.
                        rDataRow.Item("Naziv") = drLokalno.Item("NAZIV_DOKUMENT")
                        ' The price and quantity columns are unnamed expressions, so they are read
                        ' by position: 6 NabCijena, 7 Kolicina, 8 Cijena. Reordering the SELECT
                        ' list breaks this mapping.
                        rDataRow.Item("NabCijena") = drLokalno.Item(6)
                        rDataRow.Item("Cijena") = drLokalno.Item(8)
                        rDataRow.Item("Kolicina") = drLokalno.Item(7)
                        ' Vrsta is taken from the literal first column of each branch: 0, 1, or -1
                        ' for inventory rows.
                        rDataRow.Item("Vrsta") = drLokalno.Item(0)
                        Me.mTablicaArtikli.Rows.Add(rDataRow)

                    End If
                End While
                ' Closing the reader here also closes the connection because of CloseConnection.
                ' Setting the variable to Nothing only drops the local reference.
                drLokalno.Close()
                drLokalno = Nothing


            Catch ex As Exception
                ' Rows added before a failure stay in both tables, so after an error the card can
                ' hold a partial result alongside the message.
                MsgBox(ex.Message)
            Finally

                ' Runs on both the success path and the error path. Closing an already closed
                ' connection has no effect, so running it after CloseConnection is harmless.
                cnLokalno.Close()
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Stores the range, the flags, the partner IDs and the filter text in fields, then rebuilds
    ''' the partner tables from them.
    ''' </summary>
    Function KarticePartnera(m_Indexi() As Integer, ByVal DatumOd As DateTime, ByVal datumDo As DateTime, SviZapisi As Boolean, FilterPlacanje As Integer, strFilterPartneri As String) As Byte
        ' All six arguments are stored in fields for PopuniKarticePartnera to read. mIndexi is the
        ' same field the item card uses, so this call replaces any item list stored by
        ' IzvjestajiRobnaKartica.
        Me._datumDo = datumDo
        Me._DatumOd = DatumOd
        Me._SviZapisi = SviZapisi
        Me._FilterPlacanje = FilterPlacanje
        mIndexi = m_Indexi
        Me._StrPartneriDugujeFilter = strFilterPartneri
        ' The initializer must run first, because it replaces mTablica and mTablicaArtikli with
        ' the partner layout before they are filled.
        InicijalizirajKarticePartnera()
        PopuniKarticePartnera()
    End Function
    ''' <summary>
    ''' Rebuilds the two shared tables for partner cards. mTablica gets one row per ID with incoming
    ''' and outgoing amount, tax and total columns, and mTablicaArtikli gets one line per record
    ''' keyed by IDPartner.
    ''' </summary>
    Private Function InicijalizirajKarticePartnera() As Byte
        'OSNOVNA TABLICA
        mTablica = New DataTable("Artikli")
        With mTablica.Columns
            .Clear()
            .Add("ID", GetType(System.Int32))
            .Add("Naziv")
            ' Unlike the stock report, none of these total columns is an expression. Every value
            ' has to be assigned by the fill step.
            .Add("UlazIznos", GetType(Decimal))
            .Add("UlazPorez", GetType(Decimal))
            .Add("UlazUkupno", GetType(Decimal))
            .Add("IzlazIznos", GetType(Decimal))
            .Add("IzlazPorez", GetType(Decimal))
            .Add("IzlazUkupno", GetType(Decimal))
        End With
        'OSNOVNA PRIVREMENA
        mTablicaArtikli = New DataTable("Zapisi")
        With mTablicaArtikli.Columns
            .Clear()
            .Add("IDPartner", GetType(Integer))
            .Add("Datum", GetType(DateTime))
            .Add("Naziv")
            ' Iznos, Porez and Ukupno are plain columns here. Ukupno is not derived from Iznos and
            ' Porez by the table itself.
            .Add("Iznos", GetType(Decimal))
            .Add("Porez", GetType(Decimal))
            .Add("Ukupno", GetType(Decimal))
            .Add("Vrsta", GetType(Integer))
            ' Placeno is stored as an Integer.
            .Add("Placeno", GetType(Integer))
            .Add("rbr", GetType(Integer))
            ' rbr numbers the lines in read order, just as in the item card, and never stays null
            ' because AutoIncrement fills it on every NewRow.
            .Item("rbr").AutoIncrement = True
            .Item("rbr").AllowDBNull = False
        End With
    End Function

End Class
