' Builds the data behind two printable reports of Printanje: an earnings summary split into goods
' and services, and the table that holds sold goods. The summary runs two single-row SQLite
' aggregate queries over invoices and retail invoices. When _fifo is set, it also reads delivery
' notes. It copies each result row into the shared mTablica by column position. The sold-goods
' entry point stores the period and the wholesale flag in the class fields _DatumOd, _datumDo and
' _fifo, rebuilds mTablica with its own columns, and then calls its fill step.
Imports Baza.Module1
Imports Baza.Printanje.eTipUplate
Imports Jezici.Jezik
Imports System.Data.OleDb
Imports System.Data.SQLite
Imports Tipovi
Imports PdfSharp
Imports PdfSharp.Drawing
Imports PdfSharp.Fonts
Imports PdfSharp.Pdf
Imports MigraDoc.RtfRendering
Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.Rendering
Imports MigraDoc.DocumentObjectModel.Tables
Imports Baza.Enumi
Imports MigraDoc.DocumentObjectModel.Styles

Partial Public Class Printanje
    Implements IDisposable

    ''' <summary>
    ''' Adds at most two rows to mTablica: 'ARTIKLI' for goods (artikal = 1) and 'USLUGE' for
    ''' services (artikal = 0). Each row holds purchase value, sales value, discount and tax for the
    ''' period from _DatumOd to _datumDo. Values are copied by position, so mTablica must already
    ''' exist with its first five columns in that order. It must also have columns named
    ''' ProdajnaVrijednost and Popust. Any error is shown in a message box and the function ends.
    ''' </summary>
    Private Function PopuniPregledZarade() As Byte
        Using SQLcon As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                ' Rows left from an earlier report are removed from each table that exists. A
                ' table that is still Nothing is skipped rather than created.
                If mTablica IsNot Nothing Then
                    mTablica.Rows.Clear()
                End If
                If mTablicaArtikli IsNot Nothing Then
                    mTablicaArtikli.Rows.Clear()
                End If
                If mTablicaArtikli1 IsNot Nothing Then
                    mTablicaArtikli1.Rows.Clear()
                End If

                SQLcon.Open()
                ' One command object serves both queries. Only its CommandText changes between
                ' them, so the date parameters added below stay attached for the services query.
                Dim SqlCmd As New SQLiteCommand(String.Empty, SQLcon)

                Dim SQLReader As SQLiteDataReader = Nothing
                Dim Red As DataRow = Nothing


                ' The first column is a constant label, and every later column is a sum of scalar
                ' subqueries. Because the SELECT has no FROM, it always yields exactly one row.
                ' IFNULL turns the NULL of a SUM over no lines into 0, so an empty period gives
                ' zeros. CDec below never receives DBNull.
                Dim tekst As String = "SELECT  'ARTIKLI' ,"
                ' When _fifo is set, delivery-note lines (wholesale and retail) whose IDFaktura is
                ' NULL are added to the invoice sums. Each fragment ends with "+", so the invoice
                ' terms appended next continue the same expression.
                If _fifo Then
                    tekst &= vbNewLine
                    ' Purchase value of a direct line is CijenaNabava times Kolicina. The LEFT
                    ' OUTER JOIN is filtered on header columns such as storno and Datum, so a line
                    ' without a matching header gets NULLs there and drops out.
                    tekst &= "IFNULL((SELECT SUM(CijenaNabava * Kolicina) FROM DostavnicaArtikli LEFT OUTER JOIN Dostavnice ON IDDostavnica= Dostavnice.ID WHERE  artikal = 1 AND storno = 0 AND IDFaktura IS NULL AND Datum BETWEEN @DatumOd AND @DatumDo),0) +" & vbNewLine
                    ' Normative rows are components of a line. Their cost is component quantity
                    ' times the parent line's Kolicina times the component's NabCijena, read from
                    ' Artikli at query time. Example: 0.5 per unit, a parent quantity of 4 and a
                    ' NabCijena of 10 give 20.
                    tekst &= "IFNULL((SELECT SUM(Kolicina * (SELECT Kolicina FROM DostavnicaArtikli WHERE ID = DostavnicaNormativ.IDDostavnicaArtikli) * (SELECT NabCijena FROM Artikli WHERE ID = DostavnicaNormativ.IDArtikal)  ) FROM DostavnicaNormativ LEFT OUTER JOIN Dostavnice ON IDDostavnica= Dostavnice.ID  WHERE Artikal= 1 AND storno = 0 AND IDFaktura IS NULL AND Datum BETWEEN @DatumOd AND @DatumDo),0) + " & vbNewLine
                    tekst &= "IFNULL((SELECT SUM(CijenaNabava * Kolicina) FROM DostavnicaMaloArtikli LEFT OUTER JOIN DostavniceMalo ON IDDostavnica= DostavniceMalo.ID WHERE artikal = 1 AND storno = 0 AND IDFaktura IS NULL  AND Datum BETWEEN @DatumOd AND @DatumDo),0) +" & vbNewLine
                    tekst &= "IFNULL((SELECT SUM(Kolicina * (SELECT Kolicina FROM DostavnicaMaloArtikli WHERE ID = DostavnicaMaloNormativ.IDDostavnicaArtikli) *(SELECT NabCijena FROM Artikli WHERE ID = DostavnicaMaloNormativ.IDArtikal) ) FROM DostavnicaMaloNormativ LEFT OUTER JOIN DostavniceMalo ON IDDostavnica= DostavniceMalo.ID  WHERE Artikal= 1 AND storno = 0 AND IDFaktura IS NULL AND Datum BETWEEN @DatumOd AND @DatumDo),0)  +"
                End If
                tekst &= vbNewLine
                ' Invoice and retail-invoice lines, with their normative components, always form
                ' the base of NabavnaVrijednost. A line counts only with storno = 0 and a header
                ' Datum inside the range.
                tekst &= "IFNULL((SELECT SUM(CijenaNabava * Kolicina) FROM FakturaArtikli LEFT OUTER JOIN Fakture ON IDFaktura = Fakture.ID WHERE Datum BETWEEN @DatumOd AND @DatumDo AND artikal = 1 AND storno = 0 )," &
                          "0) + " & vbNewLine &
                          " IFNULL((SELECT SUM(( FakturaNormativ.Kolicina * (SELECT Kolicina FROM FakturaArtikli WHERE ID = FakturaNormativ.IDFakturaArtikli)) * (SELECT NabCijena FROM Artikli WHERE ID = FakturaNormativ .IDArtikal)) FROM FakturaNormativ LEFT OUTER JOIN Fakture ON IDFaktura = Fakture.ID WHERE Artikal= 1 AND storno = 0 AND Datum BETWEEN @DatumOd AND @DatumDo)  ,0) +" & vbNewLine &
                          "IFNULL((SELECT SUM(CijenaNabava * Kolicina) FROM FakturaArtikliMalo LEFT OUTER JOIN FaktureMalo ON IDFaktura = FaktureMalo .ID WHERE Datum BETWEEN @DatumOd AND @DatumDo AND artikal = 1 AND storno = 0 )," &
                          "0) +" & vbNewLine &
                          " IFNULL((SELECT SUM((FakturaMaloNormativ.Kolicina * (SELECT Kolicina FROM FakturaArtikliMalo WHERE ID = FakturaMaloNormativ.IDFakturaArtikli)) * (SELECT NabCijena FROM Artikli WHERE ID = FakturaMaloNormativ.IDArtikal)) FROM FakturaMaloNormativ LEFT OUTER JOIN FaktureMalo ON IDFaktura = FaktureMalo .ID WHERE Artikal= 1 AND storno = 0 AND Datum BETWEEN @DatumOd AND @DatumDo)  ,0) AS NabavnaVrijednost, "
                ' Sales value follows the same rule: delivery-note terms come first, and only in
                ' _fifo mode.
                If _fifo Then
                    tekst &= vbNewLine
                    ' Direct lines contribute their stored Ukupno. Normative components are priced
                    ' at the current Artikli.Cijena times component quantity and parent quantity,
                    ' in the same way as their cost above.
                    tekst &= "IFNULL((SELECT SUM(DostavnicaArtikli.Ukupno) FROM DostavnicaArtikli LEFT OUTER JOIN Dostavnice ON IDDostavnica= Dostavnice.ID WHERE  artikal = 1 AND storno = 0 AND IDFaktura IS NULL AND Datum BETWEEN @DatumOd AND @DatumDo" &
                              "),0) + " & vbNewLine &
                              "IFNULL((SELECT SUM(DostavnicaMaloArtikli.Ukupno) FROM DostavnicaMaloArtikli LEFT OUTER JOIN DostavniceMalo ON IDDostavnica= DostavniceMalo.ID WHERE artikal = 1 AND storno = 0 AND IDFaktura IS NULL  AND Datum BETWEEN @DatumOd AND @DatumDo),0) + " & vbNewLine &
                              "IFNULL((SELECT SUM(Kolicina * (SELECT Kolicina FROM DostavnicaArtikli WHERE ID = DostavnicaNormativ.IDDostavnicaArtikli) *(SELECT Cijena FROM Artikli WHERE ID = DostavnicaNormativ.IDArtikal)  ) FROM DostavnicaNormativ LEFT OUTER JOIN Dostavnice ON IDDostavnica= Dostavnice.ID  WHERE Artikal= 1 AND storno = 0 AND IDFaktura IS NULL AND Datum BETWEEN @DatumOd AND @DatumDo),0) + " & vbNewLine &
                              "IFNULL((SELECT SUM(Kolicina * (SELECT Kolicina FROM DostavnicaMaloArtikli WHERE ID = DostavnicaMaloNormativ.IDDostavnicaArtikli) *(SELECT Cijena FROM Artikli WHERE ID = DostavnicaMaloNormativ.IDArtikal) ) FROM DostavnicaMaloNormativ LEFT OUTER JOIN DostavniceMalo ON IDDostavnica= DostavniceMalo.ID  WHERE Artikal= 1 AND storno = 0 AND IDFaktura IS NULL AND Datum BETWEEN @DatumOd AND @DatumDo),0) + "
                End If
                tekst &= vbNewLine
                ' These invoice terms close the ProdajnaVrijednost expression in both modes. The
                ' trailing comma lets the Popust column follow.
                tekst &= "IFNULL((SELECT SUM(FakturaArtikli.Ukupno) FROM FakturaArtikli LEFT OUTER JOIN Fakture ON IDFaktura = Fakture.ID WHERE Datum BETWEEN @DatumOd AND @DatumDo AND artikal = 1 AND storno = 0 )," &
                          "0) +" & vbNewLine &
                          " IFNULL((SELECT SUM(FakturaArtikliMalo.Ukupno) FROM FakturaArtikliMalo LEFT OUTER JOIN FaktureMalo ON IDFaktura = FaktureMalo .ID WHERE Datum BETWEEN @DatumOd AND @DatumDo " &
                          "AND artikal = 1 AND storno = 0 ),0) +" & vbNewLine &
                          "IFNULL((SELECT SUM(( FakturaNormativ.Kolicina * (SELECT Kolicina FROM FakturaArtikli WHERE ID = FakturaNormativ.IDFakturaArtikli)) * (SELECT Cijena FROM Artikli WHERE ID = FakturaNormativ .IDArtikal)) FROM FakturaNormativ LEFT OUTER JOIN Fakture ON IDFaktura = Fakture.ID WHERE Artikal= 1 AND storno = 0 AND Datum BETWEEN @DatumOd AND @DatumDo)  ,0) +" & vbNewLine &
                          " IFNULL((SELECT SUM((FakturaMaloNormativ.Kolicina * (SELECT Kolicina FROM FakturaArtikliMalo WHERE ID = FakturaMaloNormativ.IDFakturaArtikli)) * (SELECT Cijena FROM Artikli WHERE ID = FakturaMaloNormativ.IDArtikal)) FROM FakturaMaloNormativ LEFT OUTER JOIN FaktureMalo ON IDFaktura = FaktureMalo .ID WHERE Artikal= 1 " &
                          "AND storno = 0 AND Datum BETWEEN @DatumOd AND @DatumDo)  ,0)  AS ProdajnaVrijednost, "

                ' Discount is built in the same order: optional delivery-note terms first, then
                ' invoice terms.
                If _fifo Then
                    tekst &= vbNewLine
                    ' A normative component's discount is component quantity × parent Kolicina ×
                    ' (Cijena / 100) × the parent line's RabatPosto. Example: 2 per unit, parent
                    ' quantity 3, Cijena 10 and RabatPosto 20 give 2 × 3 × 0.1 × 20 = 12.
                    tekst &= "IFNULL((SELECT SUM(Kolicina * (SELECT Kolicina FROM DostavnicaArtikli WHERE ID = DostavnicaNormativ.IDDostavnicaArtikli) * (((SELECT Cijena FROM Artikli WHERE ID = DostavnicaNormativ.IDArtikal)/100) * (SELECT RabatPosto FROM DostavnicaArtikli WHERE ID = DostavnicaNormativ.IDDostavnicaArtikli))) FROM DostavnicaNormativ LEFT OUTER JOIN Dostavnice ON IDDostavnica= Dostavnice.ID  WHERE Artikal= 1 AND storno = 0 AND IDFaktura IS NULL AND Datum BETWEEN @DatumOd AND @DatumDo),0) + " & vbNewLine &
                              "IFNULL((SELECT SUM(Kolicina * (SELECT Kolicina FROM DostavnicaMaloArtikli WHERE ID = DostavnicaMaloNormativ.IDDostavnicaArtikli) * (((SELECT Cijena FROM Artikli WHERE ID = DostavnicaMaloNormativ.IDArtikal)/100) * (SELECT RabatPosto FROM DostavnicaMaloArtikli WHERE ID = DostavnicaMaloNormativ.IDDostavnicaArtikli))) FROM DostavnicaMaloNormativ LEFT OUTER JOIN DostavniceMalo ON IDDostavnica= DostavniceMalo.ID  WHERE Artikal= 1 AND storno = 0 AND IDFaktura IS NULL AND Datum BETWEEN @DatumOd AND @DatumDo),0) + " & vbNewLine &
                              "IFNULL((SELECT SUM((DostavnicaArtikli.Rabat * Kolicina) + DostavnicaArtikli.Skonto) FROM DostavnicaArtikli LEFT OUTER JOIN Dostavnice ON IDDostavnica= Dostavnice.ID WHERE  artikal = 1 AND storno = 0 AND IDFaktura IS NULL   AND Datum BETWEEN @DatumOd AND @DatumDo),0) + " & vbNewLine &
                              "IFNULL((SELECT SUM((DostavnicaMaloArtikli.Rabat* Kolicina) + DostavnicaMaloArtikli.Skonto) FROM DostavnicaMaloArtikli LEFT OUTER JOIN DostavniceMalo ON IDDostavnica= DostavniceMalo.ID WHERE artikal = 1 AND storno = 0 AND IDFaktura IS NULL  AND Datum BETWEEN @DatumOd AND @DatumDo),0) + "
                End If
                tekst &= vbNewLine
                ' The same two discount rules are applied to invoice and retail-invoice lines in
                ' every mode.
                tekst &= "IFNULL((SELECT SUM(Kolicina * (SELECT Kolicina FROM FakturaArtikli WHERE ID = FakturaNormativ.IDFakturaArtikli) * (((SELECT Cijena FROM Artikli WHERE ID = FakturaNormativ.IDArtikal)/100) * (SELECT RabatPosto FROM FakturaArtikli WHERE ID = FakturaNormativ.IDFakturaArtikli))) FROM FakturaNormativ LEFT OUTER JOIN Fakture ON IDFaktura = Fakture.ID  WHERE Artikal= 1 AND storno = 0 AND Datum BETWEEN @DatumOd AND @DatumDo),0) + " & vbNewLine &
                          "IFNULL((SELECT SUM(Kolicina * (SELECT Kolicina FROM FakturaArtikliMalo WHERE ID = FakturaMaloNormativ.IDFakturaArtikli) * (((SELECT Cijena FROM Artikli WHERE ID = FakturaMaloNormativ.IDArtikal)/100) * (SELECT RabatPosto FROM FakturaArtikliMalo WHERE ID = FakturaMaloNormativ.IDFakturaArtikli))) FROM FakturaMaloNormativ LEFT OUTER JOIN FaktureMalo ON IDFaktura = FaktureMalo.ID  WHERE Artikal= 1 AND storno = 0 AND Datum BETWEEN @DatumOd AND @DatumDo),0) +" & vbNewLine &
                          " IFNULL((SELECT SUM((FakturaArtikli.Rabat * Kolicina) + FakturaArtikli.Skonto) FROM FakturaArtikli LEFT OUTER JOIN Fakture ON IDFaktura= Fakture.ID WHERE  artikal = 1 AND storno = 0 AND Datum BETWEEN @DatumOd AND @DatumDo),0) +" & vbNewLine &
                          " IFNULL((SELECT SUM((FakturaArtikliMalo.Rabat * Kolicina) + FakturaArtikliMalo.Skonto) FROM FakturaArtikliMalo LEFT OUTER JOIN FaktureMalo ON IDFaktura= FaktureMalo.ID WHERE  artikal = 1 AND storno = 0 AND Datum BETWEEN @DatumOd AND @DatumDo),0) AS Popust,"

                ' Tax is the plain sum of the stored PorezIznos on direct lines. Normative
                ' components add no tax of their own.
                If _fifo Then
                    tekst &= vbNewLine
                    tekst &= "IFNULL((SELECT SUM(PorezIznos) FROM DostavnicaArtikli LEFT OUTER JOIN Dostavnice ON IDDostavnica= Dostavnice.ID WHERE  artikal = 1 AND storno = 0 AND IDFaktura IS NULL   AND Datum BETWEEN @DatumOd AND @DatumDo),0) +" & vbNewLine &
                              "IFNULL((SELECT SUM(PorezIznos) FROM DostavnicaMaloArtikli LEFT OUTER JOIN DostavniceMalo ON IDDostavnica= DostavniceMalo.ID WHERE artikal = 1 AND storno = 0 AND IDFaktura IS NULL  AND Datum BETWEEN @DatumOd AND @DatumDo),0) +"
                End If
                tekst &= vbNewLine
                tekst &= "IFNULL((SELECT SUM(PorezIznos) FROM FakturaArtikli LEFT OUTER JOIN Fakture ON IDFaktura= Fakture.ID WHERE  artikal = 1 AND storno = 0 AND Datum BETWEEN @DatumOd AND @DatumDo),0) +" & vbNewLine &
                          " IFNULL((SELECT SUM(PorezIznos) FROM FakturaArtikliMalo LEFT OUTER JOIN FaktureMalo ON IDFaktura= FaktureMalo.ID WHERE  artikal = 1 AND storno = 0 AND Datum BETWEEN @DatumOd AND @DatumDo),0) AS Porez"

                ' The finished text is one SELECT whose columns are label, NabavnaVrijednost,
                ' ProdajnaVrijednost, Popust and Porez, in that order.
                SqlCmd.CommandText = tekst
                With SqlCmd.Parameters
                    .Clear()
                    ' The start bound is midnight of the first day, so any time stored on that day
                    ' is not cut off.
                    .AddWithValue("@DatumOd", New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0))
                    ' The end bound is 23:59:59 of the last day, and BETWEEN is inclusive. So the
                    ' whole last day counts, and a range whose two dates fall on the same day
                    ' covers that entire day.
                    .AddWithValue("@DatumDo", New Date(_datumDo.Year, _datumDo.Month, _datumDo.Day, 23, 59, 59))
                End With

                ' SingleRow only confirms what the query already guarantees: one result row.
                SQLReader = SqlCmd.ExecuteReader(CommandBehavior.SingleRow)
                If SQLReader.Read Then
                    Red = mTablica.NewRow
                    ' Reader field i is written to column i of mTablica. Columns beyond the fifth
                    ' stay empty. A table with fewer than five columns raises an index error,
                    ' which the Catch reports.
                    For i As Integer = 0 To SQLReader.FieldCount - 1
                        Red(i) = SQLReader(i)
                    Next
                    ' The discount is added back so that the sales value shows the amount before
                    ' discount. Example: Ukupno 80 and Popust 20 give 100, while Popust itself
                    ' stays 20.
                    Red("ProdajnaVrijednost") = CDec(Red("ProdajnaVrijednost")) + CDec(Red("Popust"))
                    mTablica.Rows.Add(Red)
                    ' The reader is closed before the next ExecuteReader so the command and
                    ' connection are free for the services query.
                    SQLReader.Close()
                End If


                ' The services query mirrors the goods query, with artikal = 0 in every subquery.
                tekst = "SELECT  'USLUGE' ," & vbNewLine
                ' Services carry no purchase cost here, so the column is a constant 0 and no cost
                ' subqueries run.
                tekst &= "0 AS NabavnaVrijednost, "
                ' In _fifo mode, delivery notes without IDFaktura are added to sales value, just
                ' as for goods.
                If _fifo Then
                    tekst &= vbNewLine
                    tekst &= "IFNULL((SELECT SUM(DostavnicaArtikli.Ukupno) FROM DostavnicaArtikli LEFT OUTER JOIN Dostavnice ON IDDostavnica= Dostavnice.ID WHERE  artikal = 0 AND storno = 0 AND IDFaktura IS NULL AND Datum BETWEEN @DatumOd AND @DatumDo" &
                              "),0) + " & vbNewLine &
                              "IFNULL((SELECT SUM(DostavnicaMaloArtikli.Ukupno) FROM DostavnicaMaloArtikli LEFT OUTER JOIN DostavniceMalo ON IDDostavnica= DostavniceMalo.ID WHERE artikal = 0 AND storno = 0 AND IDFaktura IS NULL  AND Datum BETWEEN @DatumOd AND @DatumDo),0) + " & vbNewLine &
                              "IFNULL((SELECT SUM(Kolicina * (SELECT Kolicina FROM DostavnicaArtikli WHERE ID = DostavnicaNormativ.IDDostavnicaArtikli) *(SELECT Cijena FROM Artikli WHERE ID = DostavnicaNormativ.IDArtikal)  ) FROM DostavnicaNormativ LEFT OUTER JOIN Dostavnice ON IDDostavnica= Dostavnice.ID  WHERE Artikal = 0 AND storno = 0 AND IDFaktura IS NULL AND Datum BETWEEN @DatumOd AND @DatumDo),0) + " & vbNewLine &
                              "IFNULL((SELECT SUM(Kolicina * (SELECT Kolicina FROM DostavnicaMaloArtikli WHERE ID = DostavnicaMaloNormativ.IDDostavnicaArtikli) *(SELECT Cijena FROM Artikli WHERE ID = DostavnicaMaloNormativ.IDArtikal) ) FROM DostavnicaMaloNormativ LEFT OUTER JOIN DostavniceMalo ON IDDostavnica= DostavniceMalo.ID  WHERE Artikal = 0 AND storno = 0 AND IDFaktura IS NULL AND Datum BETWEEN @DatumOd AND @DatumDo),0) + "
                End If
                tekst &= vbNewLine
                tekst &= "IFNULL((SELECT SUM(FakturaArtikli.Ukupno) FROM FakturaArtikli LEFT OUTER JOIN Fakture ON IDFaktura = Fakture.ID WHERE Datum BETWEEN @DatumOd AND @DatumDo AND artikal = 0 AND storno = 0 )," &
                          "0) +" & vbNewLine &
                          " IFNULL((SELECT SUM(FakturaArtikliMalo.Ukupno) FROM FakturaArtikliMalo LEFT OUTER JOIN FaktureMalo ON IDFaktura = FaktureMalo .ID WHERE Datum BETWEEN @DatumOd AND @DatumDo " &
                          "AND artikal = 0 AND storno = 0 ),0) +" & vbNewLine &
                          "IFNULL((SELECT SUM(( FakturaNormativ.Kolicina * (SELECT Kolicina FROM FakturaArtikli WHERE ID = FakturaNormativ.IDFakturaArtikli)) * (SELECT Cijena FROM Artikli WHERE ID = FakturaNormativ .IDArtikal)) FROM FakturaNormativ LEFT OUTER JOIN Fakture ON IDFaktura = Fakture.ID WHERE Artikal = 0 AND storno = 0 AND Datum BETWEEN @DatumOd AND @DatumDo)  ,0) +" & vbNewLine &
                          " IFNULL((SELECT SUM((FakturaMaloNormativ.Kolicina * (SELECT Kolicina FROM FakturaArtikliMalo WHERE ID = FakturaMaloNormativ.IDFakturaArtikli)) * (SELECT Cijena FROM Artikli WHERE ID = FakturaMaloNormativ.IDArtikal)) FROM FakturaMaloNormativ LEFT OUTER JOIN FaktureMalo ON IDFaktura = FaktureMalo .ID WHERE Artikal = 0 AND storno = 0 AND Datum BETWEEN @DatumOd AND @DatumDo)  ,0)  AS ProdajnaVrijednost, "

                ' Services discount uses the same normative and direct-line rules as goods.
                If _fifo Then
                    tekst &= vbNewLine
                    tekst &= "IFNULL((SELECT SUM(Kolicina * (SELECT Kolicina FROM DostavnicaArtikli WHERE ID = DostavnicaNormativ.IDDostavnicaArtikli) * (((SELECT Cijena FROM Artikli WHERE ID = DostavnicaNormativ.IDArtikal)/100) * (SELECT RabatPosto FROM DostavnicaArtikli WHERE ID = DostavnicaNormativ.IDDostavnicaArtikli))) FROM DostavnicaNormativ LEFT OUTER JOIN Dostavnice ON IDDostavnica= Dostavnice.ID  WHERE Artikal = 0 AND storno = 0 AND IDFaktura IS NULL AND Datum BETWEEN @DatumOd AND @DatumDo),0) + " & vbNewLine &
                              "IFNULL((SELECT SUM(Kolicina * (SELECT Kolicina FROM DostavnicaMaloArtikli WHERE ID = DostavnicaMaloNormativ.IDDostavnicaArtikli) * (((SELECT Cijena FROM Artikli WHERE ID = DostavnicaMaloNormativ.IDArtikal)/100) * (SELECT RabatPosto FROM DostavnicaMaloArtikli WHERE ID = DostavnicaMaloNormativ.IDDostavnicaArtikli))) FROM DostavnicaMaloNormativ LEFT OUTER JOIN DostavniceMalo ON IDDostavnica= DostavniceMalo.ID  WHERE Artikal = 0 AND storno = 0 AND IDFaktura IS NULL AND Datum BETWEEN @DatumOd AND @DatumDo),0) + " & vbNewLine &
                              "IFNULL((SELECT SUM((DostavnicaArtikli.Rabat * Kolicina) + DostavnicaArtikli.Skonto)  FROM DostavnicaArtikli LEFT OUTER JOIN Dostavnice ON IDDostavnica= Dostavnice.ID WHERE  artikal = 0 AND storno = 0 AND IDFaktura IS NULL   AND Datum BETWEEN @DatumOd AND @DatumDo),0) + " & vbNewLine &
                              "IFNULL((SELECT SUM((DostavnicaMaloArtikli.Rabat* Kolicina)+DostavnicaMaloArtikli.Skonto) FROM DostavnicaMaloArtikli LEFT OUTER JOIN DostavniceMalo ON IDDostavnica= DostavniceMalo.ID WHERE artikal = 0 AND storno = 0 AND IDFaktura IS NULL  AND Datum BETWEEN @DatumOd AND @DatumDo),0) + "
                End If
                tekst &= vbNewLine
                tekst &= "IFNULL((SELECT SUM(Kolicina * (SELECT Kolicina FROM FakturaArtikli WHERE ID = FakturaNormativ.IDFakturaArtikli) * (((SELECT Cijena FROM Artikli WHERE ID = FakturaNormativ.IDArtikal)/100) * (SELECT RabatPosto FROM FakturaArtikli WHERE ID = FakturaNormativ.IDFakturaArtikli))) FROM FakturaNormativ LEFT OUTER JOIN Fakture ON IDFaktura = Fakture.ID  WHERE Artikal = 0 AND storno = 0 AND Datum BETWEEN @DatumOd AND @DatumDo),0) + " & vbNewLine &
                          "IFNULL((SELECT SUM(Kolicina * (SELECT Kolicina FROM FakturaArtikliMalo WHERE ID = FakturaMaloNormativ.IDFakturaArtikli) * (((SELECT Cijena FROM Artikli WHERE ID = FakturaMaloNormativ.IDArtikal)/100) * (SELECT RabatPosto FROM FakturaArtikliMalo WHERE ID = FakturaMaloNormativ.IDFakturaArtikli))) FROM FakturaMaloNormativ LEFT OUTER JOIN FaktureMalo ON IDFaktura = FaktureMalo.ID  WHERE Artikal = 0 AND storno = 0 AND Datum BETWEEN @DatumOd AND @DatumDo),0) +" & vbNewLine &
                          " IFNULL((SELECT SUM((FakturaArtikli.Rabat * Kolicina) + FakturaArtikli.Skonto) FROM FakturaArtikli LEFT OUTER JOIN Fakture ON IDFaktura= Fakture.ID WHERE  artikal = 0 AND storno = 0 AND Datum BETWEEN @DatumOd AND @DatumDo),0) +" & vbNewLine &
                          " IFNULL((SELECT SUM((FakturaArtikliMalo.Rabat * Kolicina) + FakturaArtikliMalo.Skonto) FROM FakturaArtikliMalo LEFT OUTER JOIN FaktureMalo ON IDFaktura= FaktureMalo.ID WHERE  artikal = 0 AND storno = 0 AND Datum BETWEEN @DatumOd AND @DatumDo),0) AS Popust,"

                ' Services tax sums PorezIznos over the same set of lines.
                If _fifo Then
                    tekst &= vbNewLine
                    tekst &= "IFNULL((SELECT SUM(PorezIznos) FROM DostavnicaArtikli LEFT OUTER JOIN Dostavnice ON IDDostavnica= Dostavnice.ID WHERE  artikal = 0 AND storno = 0 AND IDFaktura IS NULL   AND Datum BETWEEN @DatumOd AND @DatumDo),0) +" & vbNewLine &
                              "IFNULL((SELECT SUM(PorezIznos) FROM DostavnicaMaloArtikli LEFT OUTER JOIN DostavniceMalo ON IDDostavnica= DostavniceMalo.ID WHERE artikal = 0 AND storno = 0 AND IDFaktura IS NULL  AND Datum BETWEEN @DatumOd AND @DatumDo),0) +"
                End If
                tekst &= vbNewLine
                tekst &= "IFNULL((SELECT SUM(PorezIznos) FROM FakturaArtikli LEFT OUTER JOIN Fakture ON IDFaktura= Fakture.ID WHERE  artikal = 0 AND storno = 0 AND Datum BETWEEN @DatumOd AND @DatumDo),0) +" & vbNewLine &
                          " IFNULL((SELECT SUM(PorezIznos) FROM FakturaArtikliMalo LEFT OUTER JOIN FaktureMalo ON IDFaktura= FaktureMalo.ID WHERE  artikal = 0 AND storno = 0 AND Datum BETWEEN @DatumOd AND @DatumDo),0) AS Porez"

                ' Only the text changes. @DatumOd and @DatumDo from the goods query are reused
                ' unchanged.
                SqlCmd.CommandText = tekst

                ' This runs only on the connection opened above. It reads the same period as the
                ' goods row, so both rows describe one report.
                SQLReader = SqlCmd.ExecuteReader(CommandBehavior.SingleRow)
                If SQLReader.Read Then
                    Red = mTablica.NewRow
                    For i As Integer = 0 To SQLReader.FieldCount - 1
                        Red(i) = SQLReader(i)
                    Next
                    ' The services row gets the same before-discount adjustment: its own Popust is
                    ' added to its sales value.
                    Red("ProdajnaVrijednost") = CDec(Red("ProdajnaVrijednost")) + CDec(Red("Popust"))
                    mTablica.Rows.Add(Red)
                    SQLReader.Close()
                End If

            Catch ex As Exception
                ' Any failure in building the query, executing it or copying values ends up here.
                ' The message is shown and swallowed, and rows already added stay in mTablica.
                MsgBox(ex.Message)
            Finally
                ' The connection is closed even after an error, and the Using block disposes it
                ' afterwards.
                SQLcon.Close()
            End Try
        End Using
    End Function
#Region "ProdanaRoba"

    ''' <summary>
    ''' Entry point for the sold-goods report. It stores the period and mode in class fields, then
    ''' rebuilds mTablica before the fill call, so each call starts from a new, empty table.
    ''' </summary>
    Public Function ProdanaRoba(ByVal DatumOd As Date, ByVal datumDo As Date, ByVal _Veleprodaja As Boolean) As Byte
        _datumDo = datumDo
        _DatumOd = DatumOd
        ' The wholesale flag becomes _fifo. Because _fifo is a class field, this value also stays
        ' in effect for later calls of PopuniPregledZarade on the same instance.
        _fifo = _Veleprodaja
        ' The table must be rebuilt first. The fill call that follows works on the new table and
        ' reads the period fields set above.
        InicijalizirajProdanaRoba()
        PopuniProdanaRoba()
    End Function
    ''' <summary>
    ''' Replaces mTablica with a new DataTable, discarding the old one with its rows. It then
    ''' defines the sold-goods columns: article identity and text fields, followed by decimal
    ''' amounts.
    ''' </summary>
    Private Function InicijalizirajProdanaRoba() As Byte
        mTablica = New DataTable
        With mTablica.Columns
            .Clear()
            .Add("IDArtikal", GetType(Integer))
            .Add("Sifra", GetType(String))
            .Add("Naziv", GetType(String))
            .Add("Dodatno", GetType(String))
            .Add("Kataloski", GetType(String))
            .Add("Kolicina", GetType(Decimal))
            .Add("Cijena", GetType(Decimal))
            .Add("Ukupno", GetType(Decimal))
            .Add("Porez", GetType(Decimal))
            ' Sveukupno is an expression column that the DataTable computes itself, so it is never
            ' written directly. Example: Ukupno 100 and Porez 25 give 125. If either value is
            ' DBNull, the result is DBNull as well.
            .Add("Sveukupno", GetType(Decimal), "Ukupno + Porez")
        End With
    End Function


#End Region


End Class
