' Fills the in-memory tables behind a printed partner account card from the SQLite database: one
' summary row per partner in mTablica and one row per invoice in mTablicaArtikli. The summary
' query is assembled as SQL text from class fields: _SviZapisi picks between all records and a
' date range, mIndexi lists chosen partner IDs, _StrPartneriDugujeFilter is a raw SQL condition,
' and _FilterPlacanje limits invoices to paid or unpaid. Every summary row is then used to run a
' second query that lists that partner's invoices from UFakture, Fakture and FaktureMalo. The
' summary rows must be read completely first, because their IDs drive the detail queries on the
' same command and connection.
Imports System.Data.SQLite
Imports Baza.Module1
Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.DocumentObjectModel.Styles
Imports MigraDoc.Rendering
Imports MigraDoc.RtfRendering
Imports MigraDoc.DocumentObjectModel.Tables
Imports Jezici

Partial Public Class Printanje
    Implements IDisposable

    ''' <summary>
    ''' Clears the target tables and opens one connection for all queries. It then fills mTablica
    ''' from the summary query, with the two outgoing-invoice tables merged into single columns.
    ''' Finally it adds one mTablicaArtikli row per invoice of each summary partner, with a readable
    ''' invoice label. Errors are shown in a message box instead of being thrown.
    ''' </summary>
    Private Function PopuniKarticePartnera() As Byte 'karice partnera ulazi i izlazi racuni
        Using N As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                    ' Clearing first stops a repeated call from appending to the previous results;
                    ' mTablicaArtikli1 is only cleared here and not filled.
                    If mTablica IsNot Nothing Then mTablica.Rows.Clear()
                    If mTablicaArtikli IsNot Nothing Then mTablicaArtikli.Rows.Clear()
                    If mTablicaArtikli1 IsNot Nothing Then mTablicaArtikli1.Rows.Clear()
                    N.Open()
                    ' One command object is reused for the summary query and for every per-partner
                    ' detail query, so its text and parameters are overwritten along the way.
                    Dim cmd As New SQLiteCommand(String.Empty, N)
                    Dim str_a As String
                    Dim DRow As DataRow = Nothing
                    Dim gIznos As Decimal
                    Dim bIznos As Decimal
                    ' Virgula records whether a WHERE has already been written; later conditions
                    ' use it to choose between WHERE and AND, or to join IDs with OR.
                    Dim Virgula As Boolean

                    ' In all-records mode there are no date bounds. The nine literal zeros give
                    ' the result the same eleven columns as the date-range queries, so the reading
                    ' loop below works for both.
                    If _SviZapisi = True Then
                        If mIndexi Is Nothing Then
                            str_a = "SELECT ID, Naziv, 0, 0, 0, 0, 0, 0, 0, 0, 0 FROM Partneri"
                        Else
                            str_a = "SELECT ID, Naziv, 0, 0, 0, 0, 0, 0, 0, 0, 0 FROM Partneri"

                            ' Each ID is written into the SQL as literal text. For example,
                            ' mIndexi {3, 8} gives " WHERE (ID = 3 OR ID =8)", closed by the
                            ' bracket appended after the loop.
                            For a = 0 To mIndexi.Length - 1
                                If Virgula = False Then
                                    str_a += " WHERE (ID = " + mIndexi(a).ToString
                                    Virgula = True
                                Else
                                    str_a += " OR ID =" + mIndexi(a).ToString
                                End If
                            Next
                            str_a += ")"
                        End If
                        ' The debt filter is pasted in as raw SQL and wrapped in brackets. It
                        ' follows an ID list with AND, or opens the WHERE itself, so with no IDs
                        ' and filter X the text becomes " WHERE (X)".
                        If _StrPartneriDugujeFilter.Length > 0 Then
                            If Virgula = False Then
                                str_a += " WHERE "
                                Virgula = True
                            Else
                                str_a += " AND "
                            End If
                            str_a += "(" + _StrPartneriDugujeFilter + ")"
                        End If

                        ' Only Placeno and Neplaceno add a condition here; PlacenoObaTipa and any
                        ' other value leave the partner list unfiltered by payment.
                        Select Case _FilterPlacanje
                            Case FilterPlacanjeMogucnosti.Placeno
                                If Virgula = False Then
                                    str_a += " WHERE "
                                    Virgula = True
                                Else
                                    str_a += " AND "
                                End If
                                ' Keeps partners whose storno = 0 invoices with Placeno > 0 total
                                ' more than zero in at least one of the three tables. SUM over no
                                ' rows is NULL and NULL > 0 is not true, so partners without such
                                ' invoices drop out.
                                str_a += " (((SELECT SUM(Ukupno) FROM Fakture WHERE storno = 0 AND partner = Partneri.ID AND Placeno > 0 ) >0 OR (SELECT SUM(Ukupno) FROM FaktureMalo WHERE storno = 0 AND partner = Partneri.ID   AND Placeno > 0) >0)  OR (SELECT SUM(Ukupno) FROM UFakture WHERE storno = 0 AND Partner = Partneri.ID  AND Placeno > 0) >0 )"
                            Case FilterPlacanjeMogucnosti.Neplaceno
                                If Virgula = False Then
                                    str_a += " WHERE "
                                    Virgula = True
                                Else
                                    str_a += " AND "
                                End If
                                ' Same test as above but for invoices with Placeno = 0.
                                str_a += " (((SELECT SUM(Ukupno) FROM Fakture WHERE storno = 0 AND partner = Partneri.ID AND Placeno = 0 ) >0 OR (SELECT SUM(Ukupno) FROM FaktureMalo WHERE storno = 0 AND partner = Partneri.ID   AND Placeno = 0) >0)  OR (SELECT SUM(Ukupno) FROM UFakture WHERE storno = 0 AND Partner = Partneri.ID  AND Placeno = 0) >0 )"
                        End Select


                        cmd.CommandText = str_a

                    Else
                        ' Date-range mode: the parameters are cleared so the command holds only
                        ' the two date bounds used by the subqueries below.
                        With cmd.Parameters
                            .Clear()
                            .AddWithValue("@DatumOd", _DatumOd)
                            .AddWithValue("@DatumDo", _datumDo)

                            ' Without an explicit ID list the partner set comes from the invoices
                            ' themselves; the debt filter, when present, is ANDed in front of the
                            ' range test.
                            If mIndexi Is Nothing Then
                                If _StrPartneriDugujeFilter.Length = 0 Then
                                    Select Case _FilterPlacanje
                                        Case FilterPlacanjeMogucnosti.PlacenoObaTipa '  SVE
                                            ' Columns 2–4 are UFakture sums of Ukupno, Porez and
                                            ' Sveukupno dated before @DatumOd. Columns 5–10 are
                                            ' the same three sums split between Fakture and
                                            ' FaktureMalo, all dated before @DatumOd. The WHERE
                                            ' keeps only partners with at least one storno = 0
                                            ' invoice dated between the two bounds in any table,
                                            ' because SUM over zero rows is NULL.
                                            str_a = "SELECT ID, Naziv,(SELECT SUM(Ukupno) FROM UFakture WHERE storno = 0 AND Partner = Partneri.ID  AND Datum < @DatumOd), (SELECT SUM(Porez) FROM UFakture WHERE storno = 0 AND Partner = Partneri.ID AND Datum < @DatumOd), (SELECT SUM(Sveukupno) FROM UFakture WHERE storno = 0 AND Partner = Partneri.ID  AND Datum < @DatumOd), (SELECT SUM(Ukupno) FROM Fakture WHERE storno = 0 AND partner = Partneri.ID  AND Datum < @DatumOd), (SELECT SUM(Ukupno) FROM FaktureMalo WHERE storno = 0 AND partner = Partneri.ID  AND Datum < @DatumOd), (SELECT SUM(Porez) FROM Fakture WHERE storno = 0 AND partner = Partneri.ID  AND Datum < @DatumOd), (SELECT SUM(Porez) FROM FaktureMalo WHERE storno = 0 AND partner = Partneri.ID  AND Datum < @DatumOd), (SELECT SUM(Sveukupno) FROM Fakture WHERE storno = 0 AND partner = Partneri.ID AND Datum < @DatumOd), (SELECT SUM(Sveukupno) FROM FaktureMalo WHERE storno = 0 AND partner = Partneri.ID  AND Datum < @DatumOd) FROM Partneri WHERE (SELECT SUM(Ukupno) FROM Fakture WHERE storno = 0 AND partner = Partneri.ID AND Datum BETWEEN @DatumOd AND @DatumDo) IS NOT NULL OR (SELECT SUM(Ukupno) FROM FaktureMalo WHERE storno = 0 AND partner = Partneri.ID  AND Datum BETWEEN @DatumOd AND @DatumDo) IS NOT NULL  OR (SELECT SUM(Ukupno) FROM UFakture WHERE storno = 0 AND Partner = Partneri.ID AND Datum BETWEEN @DatumOd AND @DatumDo) IS NOT NULL"
                                        Case FilterPlacanjeMogucnosti.Placeno
                                            ' Same column layout and range test as the unfiltered
                                            ' case, but both the earlier-period sums and the range
                                            ' test count only invoices with Placeno > 0.
                                            str_a = "SELECT ID, Naziv,(SELECT SUM(Ukupno) FROM UFakture WHERE storno = 0 AND Partner = Partneri.ID  AND Datum < @DatumOd AND Placeno > 0), (SELECT SUM(Porez) FROM UFakture WHERE storno = 0 AND Partner = Partneri.ID AND Datum < @DatumOd AND Placeno > 0), (SELECT SUM(Sveukupno) FROM UFakture WHERE storno = 0 AND Partner = Partneri.ID  AND Datum < @DatumOd AND Placeno > 0), (SELECT SUM(Ukupno) FROM Fakture WHERE storno = 0 AND partner = Partneri.ID  AND Datum < @DatumOd AND Placeno > 0), (SELECT SUM(Ukupno) FROM FaktureMalo WHERE storno = 0 AND partner = Partneri.ID  AND Datum < @DatumOd AND Placeno > 0), (SELECT SUM(Porez) FROM Fakture WHERE storno = 0 AND partner = Partneri.ID  AND Datum < @DatumOd AND Placeno > 0), (SELECT SUM(Porez) FROM FaktureMalo WHERE storno = 0 AND partner = Partneri.ID  AND Datum < @DatumOd AND Placeno > 0), (SELECT SUM(Sveukupno) FROM Fakture WHERE storno = 0 AND partner = Partneri.ID AND Datum < @DatumOd AND Placeno > 0), (SELECT SUM(Sveukupno) FROM FaktureMalo WHERE storno = 0 AND partner = Partneri.ID  AND Datum < @DatumOd AND Placeno > 0) FROM Partneri WHERE (SELECT SUM(Ukupno) FROM Fakture WHERE storno = 0 AND partner = Partneri.ID AND Datum BETWEEN @DatumOd AND @DatumDo AND Placeno > 0) IS NOT NULL OR (SELECT SUM(Ukupno) FROM FaktureMalo WHERE storno = 0 AND partner = Partneri.ID  AND Datum BETWEEN @DatumOd AND @DatumDo AND Placeno > 0) IS NOT NULL  OR (SELECT SUM(Ukupno) FROM UFakture WHERE storno = 0 AND Partner = Partneri.ID AND Datum BETWEEN @DatumOd AND @DatumDo AND Placeno > 0) IS NOT NULL"
                                        Case FilterPlacanjeMogucnosti.Neplaceno
                                            ' As above, restricted to invoices with Placeno = 0.
                                            str_a = "SELECT ID, Naziv,(SELECT SUM(Ukupno) FROM UFakture WHERE storno = 0 AND Partner = Partneri.ID  AND Datum < @DatumOd AND Placeno = 0), (SELECT SUM(Porez) FROM UFakture WHERE storno = 0 AND Partner = Partneri.ID AND Datum < @DatumOd AND Placeno = 0), (SELECT SUM(Sveukupno) FROM UFakture WHERE storno = 0 AND Partner = Partneri.ID  AND Datum < @DatumOd AND Placeno = 0), (SELECT SUM(Ukupno) FROM Fakture WHERE storno = 0 AND partner = Partneri.ID  AND Datum < @DatumOd AND Placeno = 0), (SELECT SUM(Ukupno) FROM FaktureMalo WHERE storno = 0 AND partner = Partneri.ID  AND Datum < @DatumOd AND Placeno = 0), (SELECT SUM(Porez) FROM Fakture WHERE storno = 0 AND partner = Partneri.ID  AND Datum < @DatumOd AND Placeno = 0), (SELECT SUM(Porez) FROM FaktureMalo WHERE storno = 0 AND partner = Partneri.ID  AND Datum < @DatumOd AND Placeno = 0), (SELECT SUM(Sveukupno) FROM Fakture WHERE storno = 0 AND partner = Partneri.ID AND Datum < @DatumOd AND Placeno = 0), (SELECT SUM(Sveukupno) FROM FaktureMalo WHERE storno = 0 AND partner = Partneri.ID  AND Datum < @DatumOd AND Placeno = 0) FROM Partneri WHERE (SELECT SUM(Ukupno) FROM Fakture WHERE storno = 0 AND partner = Partneri.ID AND Datum BETWEEN @DatumOd AND @DatumDo AND Placeno = 0) IS NOT NULL OR (SELECT SUM(Ukupno) FROM FaktureMalo WHERE storno = 0 AND partner = Partneri.ID  AND Datum BETWEEN @DatumOd AND @DatumDo AND Placeno = 0) IS NOT NULL  OR (SELECT SUM(Ukupno) FROM UFakture WHERE storno = 0 AND Partner = Partneri.ID AND Datum BETWEEN @DatumOd AND @DatumDo AND Placeno = 0) IS NOT NULL"
                                    End Select
                                Else
                                    Select Case _FilterPlacanje
                                        Case FilterPlacanjeMogucnosti.PlacenoObaTipa '  SVE
                                            ' The debt filter is ANDed in front of the range test.
                                            ' The brackets round the filter and round the three
                                            ' ORs keep either's ORs from binding to the other.
                                            str_a = "SELECT ID, Naziv,(SELECT SUM(Ukupno) FROM UFakture WHERE storno = 0 AND Partner = Partneri.ID  AND Datum < @DatumOd), (SELECT SUM(Porez) FROM UFakture WHERE storno = 0 AND Partner = Partneri.ID AND Datum < @DatumOd), (SELECT SUM(Sveukupno) FROM UFakture WHERE storno = 0 AND Partner = Partneri.ID  AND Datum < @DatumOd), (SELECT SUM(Ukupno) FROM Fakture WHERE storno = 0 AND partner = Partneri.ID  AND Datum < @DatumOd), (SELECT SUM(Ukupno) FROM FaktureMalo WHERE storno = 0 AND partner = Partneri.ID  AND Datum < @DatumOd), (SELECT SUM(Porez) FROM Fakture WHERE storno = 0 AND partner = Partneri.ID  AND Datum < @DatumOd), (SELECT SUM(Porez) FROM FaktureMalo WHERE storno = 0 AND partner = Partneri.ID  AND Datum < @DatumOd), (SELECT SUM(Sveukupno) FROM Fakture WHERE storno = 0 AND partner = Partneri.ID AND Datum < @DatumOd), (SELECT SUM(Sveukupno) FROM FaktureMalo WHERE storno = 0 AND partner = Partneri.ID  AND Datum < @DatumOd) FROM Partneri WHERE (" + _StrPartneriDugujeFilter + ") AND  ((SELECT SUM(Ukupno) FROM Fakture WHERE storno = 0 AND partner = Partneri.ID AND Datum BETWEEN @DatumOd AND @DatumDo) IS NOT NULL OR (SELECT SUM(Ukupno) FROM FaktureMalo WHERE storno = 0 AND partner = Partneri.ID  AND Datum BETWEEN @DatumOd AND @DatumDo) IS NOT NULL  OR (SELECT SUM(Ukupno) FROM UFakture WHERE storno = 0 AND Partner = Partneri.ID AND Datum BETWEEN @DatumOd AND @DatumDo) IS NOT NULL) "
                                        ' Same query as the unfiltered Placeno case, with the debt
                                        ' filter ANDed in front of the bracketed range test.
                                        Case FilterPlacanjeMogucnosti.Placeno
                                            str_a = "SELECT ID, Naziv,(SELECT SUM(Ukupno) FROM UFakture WHERE storno = 0 AND Partner = Partneri.ID  AND Datum < @DatumOd AND Placeno > 0), (SELECT SUM(Porez) FROM UFakture WHERE storno = 0 AND Partner = Partneri.ID AND Datum < @DatumOd AND Placeno > 0), (SELECT SUM(Sveukupno) FROM UFakture WHERE storno = 0 AND Partner = Partneri.ID  AND Datum < @DatumOd AND Placeno > 0), (SELECT SUM(Ukupno) FROM Fakture WHERE storno = 0 AND partner = Partneri.ID  AND Datum < @DatumOd AND Placeno > 0), (SELECT SUM(Ukupno) FROM FaktureMalo WHERE storno = 0 AND partner = Partneri.ID  AND Datum < @DatumOd AND Placeno > 0), (SELECT SUM(Porez) FROM Fakture WHERE storno = 0 AND partner = Partneri.ID  AND Datum < @DatumOd AND Placeno > 0), (SELECT SUM(Porez) FROM FaktureMalo WHERE storno = 0 AND partner = Partneri.ID  AND Datum < @DatumOd AND Placeno > 0), (SELECT SUM(Sveukupno) FROM Fakture WHERE storno = 0 AND partner = Partneri.ID AND Datum < @DatumOd AND Placeno > 0), (SELECT SUM(Sveukupno) FROM FaktureMalo WHERE storno = 0 AND partner = Partneri.ID  AND Datum < @DatumOd AND Placeno > 0) FROM Partneri WHERE  (" + _StrPartneriDugujeFilter + ") AND  ((SELECT SUM(Ukupno) FROM Fakture WHERE storno = 0 AND partner = Partneri.ID AND Datum BETWEEN @DatumOd AND @DatumDo AND Placeno > 0) IS NOT NULL OR (SELECT SUM(Ukupno) FROM FaktureMalo WHERE storno = 0 AND partner = Partneri.ID  AND Datum BETWEEN @DatumOd AND @DatumDo AND Placeno > 0) IS NOT NULL  OR (SELECT SUM(Ukupno) FROM UFakture WHERE storno = 0 AND Partner = Partneri.ID AND Datum BETWEEN @DatumOd AND @DatumDo AND Placeno > 0) IS NOT NULL)"
                                        Case FilterPlacanjeMogucnosti.Neplaceno
                                            str_a = "SELECT ID, Naziv,(SELECT SUM(Ukupno) FROM UFakture WHERE storno = 0 AND Partner = Partneri.ID  AND Datum < @DatumOd AND Placeno = 0), (SELECT SUM(Porez) FROM UFakture WHERE storno = 0 AND Partner = Partneri.ID AND Datum < @DatumOd AND Placeno = 0), (SELECT SUM(Sveukupno) FROM UFakture WHERE storno = 0 AND Partner = Partneri.ID  AND Datum < @DatumOd AND Placeno = 0), (SELECT SUM(Ukupno) FROM Fakture WHERE storno = 0 AND partner = Partneri.ID  AND Datum < @DatumOd AND Placeno = 0), (SELECT SUM(Ukupno) FROM FaktureMalo WHERE storno = 0 AND partner = Partneri.ID  AND Datum < @DatumOd AND Placeno = 0), (SELECT SUM(Porez) FROM Fakture WHERE storno = 0 AND partner = Partneri.ID  AND Datum < @DatumOd AND Placeno = 0), (SELECT SUM(Porez) FROM FaktureMalo WHERE storno = 0 AND partner = Partneri.ID  AND Datum < @DatumOd AND Placeno = 0), (SELECT SUM(Sveukupno) FROM Fakture WHERE storno = 0 AND partner = Partneri.ID AND Datum < @DatumOd AND Placeno = 0), (SELECT SUM(Sveukupno) FROM FaktureMalo WHERE storno = 0 AND partner = Partneri.ID  AND Datum < @DatumOd AND Placeno = 0) FROM Partneri WHERE (" + _StrPartneriDugujeFilter + ") AND  ((SELECT SUM(Ukupno) FROM Fakture WHERE storno = 0 AND partner = Partneri.ID AND Datum BETWEEN @DatumOd AND @DatumDo AND Placeno = 0) IS NOT NULL OR (SELECT SUM(Ukupno) FROM FaktureMalo WHERE storno = 0 AND partner = Partneri.ID  AND Datum BETWEEN @DatumOd AND @DatumDo AND Placeno = 0) IS NOT NULL  OR (SELECT SUM(Ukupno) FROM UFakture WHERE storno = 0 AND Partner = Partneri.ID AND Datum BETWEEN @DatumOd AND @DatumDo AND Placeno = 0) IS NOT NULL) "
                                    End Select
                                End If
                                cmd.CommandText = str_a
                            Else
                                ' With an explicit ID list neither the range test nor the debt
                                ' filter is applied. Each listed partner that exists gets a
                                ' summary row, even with no invoices in the period.
                                Select Case _FilterPlacanje
                                    Case FilterPlacanjeMogucnosti.PlacenoObaTipa '  SVE
                                        ' The text ends in "WHERE ID = " so the loop below can
                                        ' append the IDs directly.
                                        str_a = "SELECT ID, Naziv,(SELECT SUM(Ukupno) FROM UFakture WHERE storno = 0 AND Partner = Partneri.ID  AND Datum < @DatumOd), (SELECT SUM(Porez) FROM UFakture WHERE storno = 0 AND Partner = Partneri.ID AND Datum < @DatumOd), (SELECT SUM(Sveukupno) FROM UFakture WHERE storno = 0 AND Partner = Partneri.ID  AND Datum < @DatumOd), (SELECT SUM(Ukupno) FROM Fakture WHERE storno = 0 AND partner = Partneri.ID  AND Datum < @DatumOd), (SELECT SUM(Ukupno) FROM FaktureMalo WHERE storno = 0 AND partner = Partneri.ID  AND Datum < @DatumOd), (SELECT SUM(Porez) FROM Fakture WHERE storno = 0 AND partner = Partneri.ID  AND Datum < @DatumOd), (SELECT SUM(Porez) FROM FaktureMalo WHERE storno = 0 AND partner = Partneri.ID  AND Datum < @DatumOd), (SELECT SUM(Sveukupno) FROM Fakture WHERE storno = 0 AND partner = Partneri.ID AND Datum < @DatumOd), (SELECT SUM(Sveukupno) FROM FaktureMalo WHERE storno = 0 AND partner = Partneri.ID  AND Datum < @DatumOd) FROM Partneri WHERE ID = "
                                    Case FilterPlacanjeMogucnosti.Placeno
                                        str_a = "SELECT ID, Naziv,(SELECT SUM(Ukupno) FROM UFakture WHERE storno = 0 AND Partner = Partneri.ID  AND Datum < @DatumOd AND Placeno > 0), (SELECT SUM(Porez) FROM UFakture WHERE storno = 0 AND Partner = Partneri.ID AND Datum < @DatumOd AND Placeno > 0), (SELECT SUM(Sveukupno) FROM UFakture WHERE storno = 0 AND Partner = Partneri.ID  AND Datum < @DatumOd AND Placeno > 0), (SELECT SUM(Ukupno) FROM Fakture WHERE storno = 0 AND partner = Partneri.ID  AND Datum < @DatumOd AND Placeno > 0), (SELECT SUM(Ukupno) FROM FaktureMalo WHERE storno = 0 AND partner = Partneri.ID  AND Datum < @DatumOd AND Placeno > 0), (SELECT SUM(Porez) FROM Fakture WHERE storno = 0 AND partner = Partneri.ID  AND Datum < @DatumOd AND Placeno > 0), (SELECT SUM(Porez) FROM FaktureMalo WHERE storno = 0 AND partner = Partneri.ID  AND Datum < @DatumOd AND Placeno > 0), (SELECT SUM(Sveukupno) FROM Fakture WHERE storno = 0 AND partner = Partneri.ID AND Datum < @DatumOd AND Placeno > 0), (SELECT SUM(Sveukupno) FROM FaktureMalo WHERE storno = 0 AND partner = Partneri.ID  AND Datum < @DatumOd AND Placeno > 0) FROM Partneri WHERE ID = "
                                    Case FilterPlacanjeMogucnosti.Neplaceno
                                        str_a = "SELECT ID, Naziv,(SELECT SUM(Ukupno) FROM UFakture WHERE storno = 0 AND Partner = Partneri.ID  AND Datum < @DatumOd AND Placeno = 0), (SELECT SUM(Porez) FROM UFakture WHERE storno = 0 AND Partner = Partneri.ID AND Datum < @DatumOd AND Placeno = 0), (SELECT SUM(Sveukupno) FROM UFakture WHERE storno = 0 AND Partner = Partneri.ID  AND Datum < @DatumOd AND Placeno = 0), (SELECT SUM(Ukupno) FROM Fakture WHERE storno = 0 AND partner = Partneri.ID  AND Datum < @DatumOd AND Placeno = 0), (SELECT SUM(Ukupno) FROM FaktureMalo WHERE storno = 0 AND partner = Partneri.ID  AND Datum < @DatumOd AND Placeno = 0), (SELECT SUM(Porez) FROM Fakture WHERE storno = 0 AND partner = Partneri.ID  AND Datum < @DatumOd AND Placeno = 0), (SELECT SUM(Porez) FROM FaktureMalo WHERE storno = 0 AND partner = Partneri.ID  AND Datum < @DatumOd AND Placeno = 0), (SELECT SUM(Sveukupno) FROM Fakture WHERE storno = 0 AND partner = Partneri.ID AND Datum < @DatumOd AND Placeno = 0), (SELECT SUM(Sveukupno) FROM FaktureMalo WHERE storno = 0 AND partner = Partneri.ID  AND Datum < @DatumOd AND Placeno = 0) FROM Partneri WHERE ID = "
                                End Select

                                ' Virgula is still False on this path, so the first ID follows "ID
                                ' = " and later ones add " OR ID =". For example, {3, 8} gives
                                ' "WHERE ID = 3 OR ID =8".
                                For a = 0 To mIndexi.Length - 1
                                    If Virgula = False Then
                                        str_a += mIndexi(a).ToString
                                        Virgula = True
                                    Else
                                        str_a += " OR ID =" + mIndexi(a).ToString
                                    End If
                                Next

                                cmd.CommandText = str_a
                            End If
                        End With
                    End If

                    ' Reader columns: 0 ID, 1 Naziv, 2–4 UFakture sums, then pairs of
                    ' Fakture/FaktureMalo sums for Ukupno (5,6), Porez (7,8) and Sveukupno (9,10).
                    Dim DR As SQLiteDataReader = cmd.ExecuteReader()

                Do While DR.Read
                    ' mTablica needs at least eight columns: ID, name, three incoming sums and
                    ' three merged outgoing sums.
                    DRow = mTablica.NewRow()

                    ' Columns 0–4 are copied as they are, so in date mode the UFakture sums stay
                    ' DBNull when no rows match. Columns 5–7, by contrast, are always numbers.
                    For a = 0 To 4
                        DRow.Item(a) = DR.Item(a)
                    Next

                    ' A NULL sum means the partner had no matching rows in that table, so it
                    ' counts as zero in the merged total.
                    If DR.IsDBNull(5) = False Then
                        gIznos = DR.GetDecimal(5)
                    Else
                        gIznos = Decimal.Zero
                    End If

                    If DR.IsDBNull(6) = False Then
                        bIznos = DR.GetDecimal(6)
                    Else
                        bIznos = Decimal.Zero
                    End If

                    ' Fakture and FaktureMalo Ukupno are merged into one outgoing column. For
                    ' example, 100 in Fakture and NULL in FaktureMalo store 100 + 0 = 100.
                    DRow.Item(5) = Decimal.Add(gIznos, bIznos)

                    If DR.IsDBNull(7) = False Then
                        gIznos = DR.GetDecimal(7)
                    Else
                        gIznos = Decimal.Zero
                    End If

                    If DR.IsDBNull(8) = False Then
                        bIznos = DR.GetDecimal(8)
                    Else
                        bIznos = Decimal.Zero
                    End If

                    ' Outgoing Porez from both invoice tables merged into column 6.
                    DRow.Item(6) = Decimal.Add(gIznos, bIznos)

                    If DR.IsDBNull(9) = False Then
                        gIznos = DR.GetDecimal(9)
                    Else
                        gIznos = Decimal.Zero
                    End If

                    If DR.IsDBNull(10) = False Then
                        bIznos = DR.GetDecimal(10)
                    Else
                        bIznos = Decimal.Zero
                    End If

                    ' Outgoing Sveukupno from both invoice tables merged into column 7.
                    DRow.Item(7) = Decimal.Add(gIznos, bIznos)

                    mTablica.Rows.Add(DRow)
                Loop
                ' The summary reader is closed before the same command is reused for the
                ' per-partner queries.
                DR.Close()
                DR = Nothing
                'Napuni tablicu Pojedinacno
                cmd.Parameters.Clear()
                ' @ID is added first so it is Parameters(0), which the loop assigns by index for
                ' each partner.
                cmd.Parameters.Add("@ID", DbType.Int32)
                For a = 0 To mTablica.Rows.Count - 1

                    ' Detail queries mirror the summary mode: all invoices of the partner, or only
                    ' those dated between the two bounds.
                    If _SviZapisi = True Then
                        ' The three tables are stacked with a type tag: 0 for UFakture, 1 for
                        ' Fakture, 2 for FaktureMalo. UFakture supplies NULL for BrojDodatno so
                        ' every branch has eight columns. ORDER BY Datum sorts the combined
                        ' result, and UNION drops rows that match in all eight columns.
                        str_a = "SELECT Datum, Broj, Ukupno, Porez, Sveukupno, 0, NULL AS BrojDodatno, Placeno FROM UFakture WHERE Partner = @ID UNION SELECT Datum, Broj, Ukupno, Porez, Sveukupno, 1, BrojDodatno, Placeno FROM Fakture WHERE Partner = @ID UNION SELECT Datum, Broj, Ukupno, Porez, Sveukupno, 2, BrojDodatno, Placeno FROM FaktureMalo WHERE Partner = @ID ORDER BY Datum"
                    Else
                        With cmd.Parameters
                            ' The date parameters are bound by name for the detail query of this
                            ' partner.
                            .AddWithValue("@DatumOd", _DatumOd)
                            .AddWithValue("@DatumDo", _datumDo)
                        End With
                        str_a = "SELECT Datum, Broj, Ukupno, Porez, Sveukupno, 0, NULL AS BrojDodatno, Placeno FROM UFakture WHERE Partner = @ID AND Datum BETWEEN @DatumOd AND @DatumDo UNION SELECT Datum, Broj, Ukupno, Porez, Sveukupno, 1, BrojDodatno, Placeno FROM Fakture WHERE Partner = @ID AND Datum BETWEEN @DatumOd AND @DatumDo UNION SELECT Datum, Broj, Ukupno, Porez, Sveukupno, 2, BrojDodatno, Placeno FROM FaktureMalo WHERE Partner = @ID AND Datum BETWEEN @DatumOd AND @DatumDo ORDER BY Datum"
                    End If

                    cmd.CommandText = str_a
                    ' Points @ID at the partner ID from column 0 of the current summary row.
                    cmd.Parameters(0).Value = mTablica.Rows(a).Item(0)

                    Dim Reader As SQLiteDataReader = cmd.ExecuteReader
                    Dim BrojRacuna As String

                    ' Each invoice becomes one detail row. Reader columns are 0 Datum, 1 Broj, 2
                    ' Ukupno, 3 Porez, 4 Sveukupno, 5 type tag, 6 BrojDodatno, 7 Placeno.
                    Do While Reader.Read
                        DRow = mTablicaArtikli.NewRow

                        BrojRacuna = String.Empty
                        ' Column 0 of the detail row repeats the partner ID, linking it to its
                        ' summary row.
                        DRow.Item(0) = mTablica.Rows(a).Item(0)

                        ' Reader column c goes to detail column c+1: Datum to 1, invoice label to
                        ' 2, the three amounts to 3–5 and the type tag to 6. Only c = 1 is
                        ' replaced by a built label instead of the raw Broj.
                        For c = 0 To 5
                            If c = 1 Then
                                ' A type tag above zero marks an outgoing invoice from Fakture or
                                ' FaktureMalo, whose number is formatted by the company numbering
                                ' setting. Incoming UFakture numbers are shown as stored.
                                If Reader.GetInt32(5) > 0 Then
                                    Select Case bOpcijeTvrtka.NumeriranjeRacuna
                                        ' "00#" pads the number to at least three digits, so Broj
                                        ' 7 becomes "007", followed by "/" and the four-digit year
                                        ' of Datum.
                                        Case 0
                                            BrojRacuna = Format(Reader("Broj"), "00#") + "/" + Format(CDate(Reader("Datum")), "yyyy")
                                        ' Year, a dash, the two-digit month and the padded number
                                        ' run together; for example, Broj 42 in March gives the
                                        ' year followed by "-03042".
                                        Case 1
                                            BrojRacuna = Format(CDate(Reader("Datum")), "yyyy") + "-" + Format(CDate(Reader("Datum")), "MM") + Format(CInt(Reader("Broj")), "00#")
                                        Case 2
                                            ' Numbering mode 2 uses a company template with
                                            ' bracketed tokens. An empty template falls back to
                                            ' the mode 0 format. A NumeriranjeRacuna outside 0–2
                                            ' leaves BrojRacuna empty, so the label has only its
                                            ' prefix.
                                            If bOpcijeTvrtka.NumeriranjeCustomString.Length > 0 Then
                                                Dim tmp_b As String
                                                tmp_b = bOpcijeTvrtka.NumeriranjeCustomString

                                                ' Each token is replaced with its brackets, so "<G>"
                                                ' never matches inside "<GG>". "%y" is a single
                                                ' custom specifier giving the year without century
                                                ' or leading zero. Month and day names from MMM,
                                                ' MMMM, ddd and dddd follow the current culture.
                                                tmp_b = tmp_b.Replace("<G>", Format(CDate(Reader("Datum")), "%y"))
                                                tmp_b = tmp_b.Replace("<GG>", Format(CDate(Reader("Datum")), "yy"))
                                                tmp_b = tmp_b.Replace("<GGG>", Format(CDate(Reader("Datum")), "yyy"))
                                                tmp_b = tmp_b.Replace("<GGGG>", Format(CDate(Reader("Datum")), "yyyy"))
                                                tmp_b = tmp_b.Replace("<M>", Format(CDate(Reader("Datum")), "%M"))
                                                tmp_b = tmp_b.Replace("<MM>", Format(CDate(Reader("Datum")), "MM"))
                                                tmp_b = tmp_b.Replace("<MMM>", Format(CDate(Reader("Datum")), "MMM"))
                                                tmp_b = tmp_b.Replace("<MMMM>", Format(CDate(Reader("Datum")), "MMMM"))
                                                tmp_b = tmp_b.Replace("<D>", Format(CDate(Reader("Datum")), "%d"))
                                                tmp_b = tmp_b.Replace("<DD>", Format(CDate(Reader("Datum")), "dd"))
                                                tmp_b = tmp_b.Replace("<DDD>", Format(CDate(Reader("Datum")), "ddd"))
                                                tmp_b = tmp_b.Replace("<DDDD>", Format(CDate(Reader("Datum")), "dddd"))

                                                ' "<B>" takes the number with no padding.
                                                tmp_b = tmp_b.Replace("<B>", Reader("Broj").ToString)

                                                ' For each x the token has x+1 B's and the format
                                                ' has x zeros plus '#', so the token pads the number
                                                ' to that many digits: Broj 5 with "<BBB>" gives
                                                ' "005". A token of n B's is n+2 characters long, so
                                                ' the loop bound of the template length reaches
                                                ' every such token present.
                                                For x = 1 To tmp_b.Length - 1
                                                    Dim strtemp As String
                                                    strtemp = "<"
                                                    For y = 0 To x
                                                        strtemp += "B"
                                                    Next
                                                    strtemp += ">"
                                                    Dim strFormat As String
                                                    strFormat = String.Empty
                                                    For y = 0 To x - 1
                                                        strFormat += "0"
                                                    Next
                                                    strFormat += "#"

                                                    tmp_b = tmp_b.Replace(strtemp, Format(Reader("Broj"), strFormat))
                                                Next

                                                ' BrojDodatno is NULL for UFakture rows and may be
                                                ' NULL in the other tables; then "<DODATNO>" stays
                                                ' in the label as literal text.
                                                If Reader.IsDBNull(6) = False Then
                                                    tmp_b = tmp_b.Replace("<DODATNO>", Reader("BrojDodatno").ToString)
                                                End If
                                                BrojRacuna = tmp_b
                                            Else
                                                ' Fallback when no template is set: same as
                                                ' numbering mode 0.
                                                BrojRacuna = Format(Reader("Broj"), "00#") + "/" + Format(CDate(Reader("Datum")), "yyyy")
                                            End If
                                    End Select
                                    ' Type 1 is a regular outgoing invoice and type 2 a retail
                                    ' one, marked with a suffix; type 0 does not reach this
                                    ' branch.
                                    Select Case Reader.GetInt32(5)
                                        Case 1
                                            DRow.Item(c + 1) = "Izlazni račun br." + BrojRacuna 'vrsta
                                        Case 2
                                            DRow.Item(c + 1) = "Izlazni račun br." + BrojRacuna + " (maloprodaja)" 'vrsta
                                    End Select
                                Else
                                    ' Incoming invoices use the raw Broj (reader column 1) after
                                    ' the prefix, without any numbering format.
                                    DRow.Item(c + 1) = "Ulazni račun br." + Reader.Item(c).ToString
                                End If
                            Else
                                ' Date, amounts and the type tag are copied as they are.
                                DRow.Item(c + 1) = Reader.Item(c)
                            End If

                        Next

                        ' Placeno is set by column name, so mTablicaArtikli must have a column
                        ' called "Placeno" in addition to the positional ones.
                        DRow("Placeno") = Reader.Item(7)
                        mTablicaArtikli.Rows.Add(DRow)
                    Loop
                    Reader.Close()
                    Reader = Nothing
                Next

            Catch ex As Exception
                ' Any failure is only shown to the user. Rows added to the tables before the error
                ' stay in place.
                MsgBox(ex.Message)
            Finally
                ' The connection is closed here whether or not an exception occurred.
                N.Close()
            End Try
        End Using
    End Function

#Region "Properties"
#End Region

End Class
