' Loads work-order and inventory data from the local SQLite database into in-memory DataTables
' held in class fields, for printing. Each loader opens its own connection and runs several
' semicolon-separated SELECTs as one batch. Every result set is copied row by row into its own
' table by column position, so the table schemas must already exist with the same column order.
' InventuraIspis is the entry point for inventories: it rebuilds both table schemas, including the
' computed value and difference columns, and then fills them. Errors are shown to the user in a
' message box instead of being thrown.
Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.Rendering
Imports MigraDoc.DocumentObjectModel.Tables
Imports MigraDoc.RtfRendering
Imports Tipovi
Imports PdfSharp.Pdf
Imports System.Data.SqlClient
Imports System.Data.SQLite
Imports Coder

Partial Public Class Printanje : Implements IDisposable

    ''' <summary>
    ''' Fills mTablica with order headers, mTablicaArtikli with the products on those orders and
    ''' mTablicaArtikli1 with the goods and services each product uses. The three tables must be
    ''' created elsewhere beforehand with columns in the same order as the SELECTs. mTablicaArtikli
    ''' also needs an ID column and an ImaUtrosak column.
    ''' </summary>
    Private Function PopuniRadniNalog() As Byte

        Using konekcija As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                ' Only the rows are cleared, so each table keeps its column schema and can be
                ' refilled on every call.
                If Not mTablica Is Nothing Then mTablica.Rows.Clear()
                If Not mTablicaArtikli Is Nothing Then mTablicaArtikli.Rows.Clear()
                If Not mTablicaArtikli1 Is Nothing Then mTablicaArtikli1.Rows.Clear()

                konekcija.Open()
                Dim komanda As New SQLiteCommand(String.Empty, konekcija)

                Dim drVrati As SQLiteDataReader = Nothing
                Dim drIme As DataRow = Nothing
                ' The ID list text is built once and spliced after every IN in the batch, so all
                ' three result sets cover the same orders.
                Dim uvjet_kupci As String = DajIndexiSqlIn(mIndexi)

                ' First result set: one header row per order. The left joins keep orders that have
                ' no partner or operator, and those columns come back null.
                Dim sSql As String = "SELECT 
                                            T1.ID, 
                                            T1.Broj, 
                                            T1.Datum, 
                                            Naziv, 
                                            Adresa, 
                                            Mjesto, 
                                            MB, 
                                            T2.OIB, 
                                            Dodatno, 
                                            Drzava, 
                                            Telefon, 
                                            T2.Mail, 
                                            T6.Ime,
                                            T1.Komentar,
                                            T1.Napomena 
                                        FROM RadniNalog T1 
                                        LEFT OUTER JOIN Partneri T2 ON T1.IDPartner = T2.ID 
                                        LEFT OUTER JOIN Operateri T6 ON T1.IDOperater = T6.ID 
                                        WHERE T1.ID IN " & uvjet_kupci & ";
                                        SELECT 
                                            T1.ID,
                                            IDRadniNalog, 
                                            IDProizvod, 
                                            Sifra,
                                            T1.Naziv,
                                            Komentar,
                                            Napomena"
                ' Appends Dodatni1 to Dodatni6 in order, so the second result set has 16 columns:
                ' the seven before this loop, these six, then Kolicina, the measure name and Rbr.
                For i As Integer = 1 To 6
                    sSql &= ",Dodatni" & i.ToString & vbNewLine
                Next
                ' The third result set is a UNION of goods (artikal = 1) and services (artikal =
                ' 0). Services have no purchase price, so NabCijena is NULL for them, and a
                ' missing measure defaults to 'kom'. UNION also drops rows that are exact
                ' duplicates.
                sSql &= " ,Kolicina,
                                            T2.Naziv,
                                            Rbr
                                         FROM RadniNalogProizvodi T1
                                         LEFT OUTER JOIN Mjere T2 ON T1.IDMjera = T2.ID 
                                         WHERE IDRadniNalog IN " & uvjet_kupci & ";
                                        SELECT IDRadniNalog,
                                               IDNalogProizvod,
                                               IDArtikal,
                                               a.Sifra,
                                               a.Naziv,
                                               RNB.Kolicina,
                                               RNB.Cijena,
                                               RNB.NabCijena,
                                               ifnull(m.Naziv, 'kom'),
                                               RNB.Rbr,
                                               1 AS artikal
                                          FROM RadniNalogRoba RNB
                                               JOIN
                                               Artikli a ON RNB.IDArtikal = a.ID
                                               JOIN
                                               RadniNalogProizvodi RN ON RNB.IDNalogProizvod = RN.ID
                                               LEFT JOIN
                                               mjere m ON a.Mjera = m.ID
                                              WHERE IDNalogProizvod IN (SELECT ID FROM RadniNalogProizvodi WHERE IDRadniNalog IN " & uvjet_kupci & " )
                                            union
                                              SELECT IDRadniNalog,
                                                   IDNalogProizvod,
                                                   IDUsluga AS IDArtikal,
                                                   u.Sifra,
                                                   u.Naziv,
                                                   RNU.Kolicina,
                                                   RNU.Cijena,
                                                   NULL AS NabCijena,
                                                   ifnull(m.Naziv, 'kom'),
                                                   RNU.Rbr,
                                                   0 AS artikal
                                              FROM RadniNalogUsluge RNU
                                                   JOIN
                                                   Usluge u ON RNU.IDUsluga = u.ID
                                                   JOIN
                                                   RadniNalogProizvodi RN ON RNU.IDNalogProizvod = RN.ID
                                                   LEFT JOIN
                                                   mjere m ON u.Mjera = m.ID
                                              WHERE IDNalogProizvod IN (SELECT ID FROM RadniNalogProizvodi WHERE IDRadniNalog IN " & uvjet_kupci & " );"

                komanda.CommandText = sSql
                ' With CloseConnection, closing the reader also closes the connection; the Finally
                ' block and Using close it again.
                drVrati = komanda.ExecuteReader(CommandBehavior.CloseConnection)

                With drVrati
                    Do While .Read
                        drIme = mTablica.NewRow
                        ' Values are copied by index, not by name, so column i of the result set
                        ' lands in column i of the table.
                        For i As Integer = 0 To drVrati.FieldCount - 1
                            drIme(i) = drVrati(i)
                        Next
                        mTablica.Rows.Add(drIme)
                    Loop
                    ' Moves to the next SELECT of the batch; the following block reads from the
                    ' same reader.
                    .NextResult()
                End With


                With drVrati
                    Do While .Read
                        drIme = mTablicaArtikli.NewRow
                        For i As Integer = 0 To drVrati.FieldCount - 1
                            drIme(i) = drVrati(i)
                        Next
                        mTablicaArtikli.Rows.Add(drIme)
                    Loop
                    .NextResult()
                End With


                With drVrati
                    Do While .Read
                        drIme = mTablicaArtikli1.NewRow
                        For i As Integer = 0 To drVrati.FieldCount - 1
                            drIme(i) = drVrati(i)
                        Next
                        mTablicaArtikli1.Rows.Add(drIme)
                    Loop

                End With

                drVrati.Close()

                drVrati = Nothing


                ' Sets ImaUtrosak on every product that has at least one consumption row, so the
                ' printout can tell which products have consumption.
                If mTablicaArtikli1.Rows.Count > 0 Then
                    For i As Integer = 0 To mTablicaArtikli1.Rows.Count - 1
                        Try
                            ' For example, a consumption row with IDNalogProizvod 42 selects the
                            ' product row with ID = 42. If no product matches, res is empty, and
                            ' the exception from res(0) is caught, so the loop moves on to the
                            ' next row.
                            Dim res = mTablicaArtikli.Select("ID =" & mTablicaArtikli1.Rows(i).Item("IDNalogProizvod").ToString)

                            res(0).Item("ImaUtrosak") = 1

                        Catch ex As Exception

                        End Try

                    Next
                End If

            Catch ex As Exception
                ' Any failure during the query or the copying is shown to the user. The tables
                ' keep whatever rows were added before the error.
                MsgBox(ex.Message)
            Finally
                konekcija.Close()
            End Try
        End Using 'KONEKCIJA

    End Function

    ''' <summary>
    ''' Rebuilds the inventory tables and fills them for the given inventory IDs. Returns True only
    ''' if the fill finished without an exception.
    ''' </summary>
    Public Function InventuraIspis(indexi_inventura() As Integer) As Boolean

        InicijalizirajInventureIspis()

        Return PopuniInventureIspis(indexi_inventura)

    End Function

    ''' <summary>
    ''' Creates new mTablica and mTablicaArtikli tables with fresh schemas. The first ten columns of
    ''' mTablicaArtikli match the second SELECT of PopuniInventureIspis by position; the rest are
    ''' expression columns that the DataTable computes itself.
    ''' </summary>
    Private Function InicijalizirajInventureIspis() As Byte

        mTablica = New DataTable
        With mTablica.Columns
            .Clear()
            .Add("ID", GetType(Integer))
            .Add("Broj", GetType(Integer))
            .Add("Datum", GetType(Date))
        End With

        mTablicaArtikli = New DataTable
        With mTablicaArtikli.Columns
            .Clear()
            .Add("IDInventure", GetType(Integer))
            .Add("Sifra", GetType(String))
            .Add("Naziv", GetType(String))
            .Add("Mjera", GetType(String))
            .Add("KolicinaStara", GetType(Decimal))
            .Add("KolicinaNova", GetType(Decimal))
            .Add("Cijena", GetType(Decimal))
            .Add("NabCijena", GetType(Decimal))
            .Add("NabCijenaAVG", GetType(Decimal))
            .Add("rbr", GetType(Integer))

            ' Expression columns are computed from the row and are never written by the positional
            ' copy, because the reader returns only ten fields. For example, KolicinaStara 10,
            ' KolicinaNova 8 and NabCijena 2.5 give KolicinaRazlika 2 and NabVrijednost 20.
            .Add("KolicinaRazlika", GetType(Decimal), "KolicinaStara - KolicinaNova")
            .Add("NabVrijednost", GetType(Decimal), "KolicinaNova * NabCijena")
            .Add("NabVrijednostAVG", GetType(Decimal), "KolicinaNova * NabCijenaAVG")
            .Add("ProdVrijednost", GetType(Decimal), "KolicinaNova * Cijena")

            ' The same values, taken at the old quantity. With the numbers above,
            ' NabVrijednostStara = 10 * 2.5 = 25.
            .Add("NabVrijednostStara", GetType(Decimal), "KolicinaStara * NabCijena")
            .Add("NabVrijednostAVGStara", GetType(Decimal), "KolicinaStara * NabCijenaAVG")
            .Add("ProdVrijednostStara", GetType(Decimal), "KolicinaStara * Cijena")

            ' Differences are old minus new, so stock that decreased gives a positive value. With
            ' the numbers above, NabVrijednostRazlika = 25 - 20 = 5.
            .Add("NabVrijednostRazlika", GetType(Decimal), "NabVrijednostStara - NabVrijednost")
            .Add("NabVrijednostAVGRazlika", GetType(Decimal), "NabVrijednostAVGStara - NabVrijednostAVG")
            .Add("ProdVrijednostRazlika", GetType(Decimal), "ProdVrijednostStara - ProdVrijednost")

        End With

    End Function

    ''' <summary>
    ''' Loads inventory headers and item lines into the tables made by InicijalizirajInventureIspis.
    ''' Returns False if any step throws.
    ''' </summary>
    Private Function PopuniInventureIspis(indexi_inventura() As Integer) As Boolean

        ' Stays False unless the code reaches the end of the Try block.
        PopuniInventureIspis = False

        Using konekcija As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try

                Dim dr As DataRow = Nothing
                If Not mTablica Is Nothing Then mTablica.Rows.Clear()
                If Not mTablicaArtikli Is Nothing Then mTablicaArtikli.Rows.Clear()

                konekcija.Open()

                ' The batch has two SELECTs: headers into mTablica (ID, Broj, Datum) and item
                ' lines into mTablicaArtikli in the order IDInventure, Sifra, item name, measure,
                ' the two quantities, sale price, purchase price, average purchase price, rbr.
                Dim sSql As String

                ' The average purchase price averages the non-cancelled purchase-invoice lines for
                ' the same item dated before the inventory date. Prices on invoices from years
                ' before 2023 are first divided by the fixed factor in the query; for example,
                ' lines of 75.345 (from 2022) and 12 (from 2023) average to 11. An item with no
                ' such invoices gets 0.
                sSql = "SELECT ID, Broj, Datum FROM Inventure 
                                        WHERE ID IN " & DajIndexiSqlIn(indexi_inventura) & ";
                                        SELECT IDInventure,
                                            Sifra,
                                            A.Naziv,
                                            M.Naziv,
                                            IA.KolicinaStara,
                                            IA.KolicinaNova,
                                            IA.ProdCijena,
                                            IA.NabCijena,
                                                    ifnull( (
                                                        SELECT AVG(CASE WHEN strftime('%Y', UFakture.Datum) < '2023' THEN NabCijena / 7.5345 ELSE NabCijena END) 
                                                            FROM UFaktureArtikli
                                                                LEFT OUTER JOIN
                                                                UFakture ON IDUFaktura = UFakture.ID
                                                        WHERE artikal = 1 AND 
                                                                UFaktureArtikli.IDArtikal = IA.IDArtikal AND 
                                                                storno = 0 AND 
                                                                UFakture.Datum < I.Datum
                                                    ), 0),
                                            rbr
                                        FROM InventureArtikli IA
                                            JOIN
                                            Artikli A ON IA.IDArtikal = A.ID
                                            JOIN Inventure I ON IA.IDInventure = I.ID
                                            LEFT JOIN
                                            Mjere M ON A.Mjera = M.ID
                                        WHERE IA.IDInventure IN " & DajIndexiSqlIn(indexi_inventura)

                Dim komanda As New SQLiteCommand(sSql, konekcija)
                ' Reading with CloseConnection means that closing drCiklus also releases the
                ' connection.
                Dim drCiklus As SQLiteDataReader = komanda.ExecuteReader(CommandBehavior.CloseConnection)

                With drCiklus
                    Do While .Read
                        dr = mTablica.NewRow
                        For i As Integer = 0 To drCiklus.FieldCount - 1
                            dr(i) = drCiklus(i)
                        Next
                        mTablica.Rows.Add(dr)
                    Loop
                    .NextResult()
                End With

                With drCiklus
                    Do While .Read
                        dr = mTablicaArtikli.NewRow
                        ' The header copy above fills all three columns of mTablica; here the ten
                        ' fields fill the first ten columns of mTablicaArtikli, and the computed
                        ' columns update from them.
                        For i As Integer = 0 To drCiklus.FieldCount - 1
                            dr(i) = drCiklus(i)
                        Next
                        mTablicaArtikli.Rows.Add(dr)
                    Loop
                    .NextResult()
                End With


                drCiklus.Close()
                drCiklus = Nothing

                ' Reached only when both result sets were read completely.
                PopuniInventureIspis = True

            Catch ex As Exception
                ' The error is reported, and the function still returns False to InventuraIspis.
                MsgBox(ex.Message)
            Finally
                konekcija.Close()
            End Try
        End Using
    End Function


End Class
