' Builds the data for an item stock-card report from a local SQLite database. For each item ID in
' mIndexi it reads one header row into mTablica and every non-cancelled stock movement into
' mTablicaArtikli. Receipts and closed stocktakes also become cost layers in mTablicaArtikli1. A
' second pass prices each outgoing movement from those layers, oldest first when _fifo is set and
' newest first otherwise, and splits a movement into extra rows when it spans several layers. It
' then rolls the movements before _DatumOd into each item's opening quantity and value, and flags
' items that have movements inside the reporting period.
Imports System.Data.SQLite
Imports ExcelExportLib
Imports Jezici
Imports Tipovi
Imports Microsoft.VisualBasic.FileIO

Partial Public Class Printanje : Implements IDisposable

#Region "Izvjestaji"
    ''' <summary>
    ''' Clears and refills mTablica, mTablicaArtikli and mTablicaArtikli1 for the items in mIndexi,
    ''' and callers read the tables afterwards. Any exception goes to the outer Catch, which shows
    ''' it in a message box and skips the remaining items, so the tables can be left partly filled.
    ''' That includes an item ID that is not in the item table and a Nothing mIndexi.
    ''' </summary>
    Private Function PopuniIzvjestajiKarticeArtikala() As Byte
        ' The connection serves only phase one's queries; phase two works purely on the in-memory
        ' tables.
        Using cm As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                ' The IsNot Nothing checks guard only the clearing. NewRow further down is called
                ' on each table unconditionally, so all three tables must be created, with their
                ' columns, before this runs.
                If mTablica IsNot Nothing Then
                    mTablica.Rows.Clear()
                End If
                If mTablicaArtikli IsNot Nothing Then
                    mTablicaArtikli.Rows.Clear()
                End If
                If mTablicaArtikli1 IsNot Nothing Then
                    mTablicaArtikli1.Rows.Clear()
                End If
                ' Opened inside the Try so that a failed open is also reported by the outer Catch.
                cm.Open()

                ' One command is reused for both queries of every item, with CommandText and
                ' parameters replaced each time, and the inner Finally disposes it.
                Dim cms As New SQLiteCommand(String.Empty, cm)

                Dim dr As SQLiteDataReader = Nothing
                Dim r As DataRow = Nothing
                Dim r1 As DataRow = Nothing, r1a() As DataRow
                Try
                ' Phase one walks mIndexi in order and loads the header row and the movements of
                ' one item per pass.
                For i As Integer = 0 To mIndexi.Length - 1
                    ' Looks up the item's code in the in-memory item table. Indexing with (0)
                    ' throws when the ID is absent there, which ends the whole fill through the
                    ' outer Catch. Because the code is passed as well, the header query returns a
                    ' row only when ID and code also agree in the database.
                    Dim sSifra As String = kGlavna.TablaArtikli.Select("ID = " & mIndexi(i).ToString)(0).Item("Sifra").ToString
#Disable Warning SC1000 ' U nizu opcija nema više od jedne izjave.
#Disable Warning SC1000 ' U nizu opcija nema više od jedne izjave.
                    ' Columns 4 and 5 are the opening quantity and the opening quantity times the
                    ' opening purchase price. The LEFT OUTER JOIN keeps items that have no unit of
                    ' measure and leaves Mjera NULL for them.
                    cms.CommandText = "SELECT Artikli.ID, Sifra, Artikli.Naziv, Mjere.Naziv as Mjera, PocetnoStanje, PocetnoStanje * PocetnaNabavna " _
                            & " FROM Artikli LEFT OUTER JOIN Mjere ON Mjera = Mjere.ID" _
                            & " WHERE Artikli.ID = @IDArtikal AND Sifra = @Sifra"
#Enable Warning SC1000 ' U nizu opcija nema više od jedne izjave.
#Enable Warning SC1000 ' U nizu opcija nema više od jedne izjave.

                    ' Clearing first drops the previous item's parameters before the current
                    ' item's ID and code are bound.
                    With cms.Parameters
                        .Clear()
                        .AddWithValue("@IDArtikal", mIndexi(i))
                        .AddWithValue("@Sifra", sSifra)
                    End With
                    ' SingleRow asks for at most one row, since the ID identifies the item.
                    dr = cms.ExecuteReader(CommandBehavior.SingleRow)
                    ' With no header row the item gets no movements and no mTablica row, so phase
                    ' two never sees it. The reader left open in that case is closed at the
                    ' IsClosed check below.
                    If dr.Read Then
                        Dim rNovi As DataRow = mTablica.NewRow()
                        ' Copies by position, so the first six columns of mTablica must follow the
                        ' SELECT order above.
                        For col As Integer = 0 To 5
                            rNovi.Item(col) = dr(col)
                        Next
                        mTablica.Rows.Add(rNovi)
                        ' Closed before the command is given its next query, because the command
                        ' cannot run again while its reader is open.
                        dr.Close()
#Disable Warning SC1000 ' U nizu opcija nema više od jedne izjave.
                        ' Fetches every movement of the item as seven columns: date, a description
                        ' built from document type, number and partner name, price, quantity,
                        ' direction, document ID and a document type code. Direction 0 raises
                        ' stock, 1 lowers it and -1 is a stocktake that sets it. Cancelled
                        ' documents (storno) are left out, as are documents with a Rate row whose
                        ' Rata exceeds 1. Invoices that a dispatch row points to through
                        ' IDFaktura, and incoming invoices tied to a supplier delivery note, are
                        ' also skipped, leaving those movements to the dispatch and delivery-note
                        ' rows.
                        cms.CommandText = "SELECT Datum, 'DOST.DOBAV. br.' || Broj || ' - ' || (SELECT Naziv FROM Partneri WHERE ID = Partner) AS NAZIV, NabCijena, Kolicina, 0, DostavniceDobavljaca.ID, -2 " _
                            & " FROM DostavniceDobavljacaArtikli LEFT OUTER JOIN DostavniceDobavljaca ON IDDostavnica = DOstavniceDobavljaca.ID" _
                            & " WHERE DostavniceDobavljacaArtikli.IDArtikal = @IDArtikal AND storno = 0" _
                            & " UNION ALL" _
                            & " SELECT Datum, 'UL.RN. br.' || Broj || ' - ' || (SELECT Naziv FROM Partneri WHERE ID = Partner) AS NAZIV, NabCijena, Kolicina, 0, UFakture.ID, -1" _
                            & " FROM UFaktureArtikli LEFT OUTER JOIN UFakture ON IDUFaktura = UFakture.ID" _
                            & " WHERE UFaktureArtikli.IDArtikal = @IDArtikal AND artikal = 1 AND storno = 0 AND IDDostavnicaDobavljaca IS NULL" _
                            & " UNION ALL" _
                            & " SELECT Datum, 'OTPREMNICA br.' || Broj || ' - ' || (SELECT Naziv FROM Partneri WHERE ID = Partner) || ' - NORMATIV " & ControlChars.Quote & " ' || (SELECT  " &
                            " Naziv FROM NormativPravi WHERE ID = (SELECT IDArtikal FROM DostavnicaArtikli WHERE ID = DostavnicaNormativ.IDDostavnicaArtikli)) || '" & ControlChars.Quote & "' AS NAZIV, " _
                        & "CASE WHEN NormativNabCijena IS NULL THEN CASE WHEN " _
                            & "(SELECT COUNT(*) FROM UFakture INNER JOIN UFaktureArtikli ON UFakture.ID=UFaktureArtikli.IDUFaktura " _
                            & "WHERE Datum < Dostavnice.Datum AND storno = 0 AND Artikal = 1 AND IDArtikal = DostavnicaNormativ.IDArtikal) > 0 " _
                            & "  THEN (SELECT NabCijena FROM UFakture INNER JOIN UFaktureArtikli ON UFakture.ID=UFaktureArtikli.IDUFaktura " _
                            & "WHERE Datum < Dostavnice.Datum AND storno = 0 AND Artikal = 1 AND IDArtikal = DostavnicaNormativ.IDArtikal ORDER BY Datum DESC LIMIT 1) " _
                            & "else (SELECT NabCijena FROM Artikli WHERE ID = DostavnicaNormativ.IDArtikal) " _
                            & " end " _
                            & "ELSE NormativNabCijena END, " _
                            & "(Kolicina * (SELECT Kolicina FROM DostavnicaArtikli WHERE ID = DostavnicaNormativ.IDDostavnicaArtikli)), 1, Dostavnice.ID, 2" _
                            & " FROM DostavnicaNormativ LEFT OUTER JOIN Dostavnice ON IDDostavnica= Dostavnice.ID" _
                            & " WHERE DostavnicaNormativ.IDArtikal = @IDArtikal AND Artikal= 1 AND storno = 0 AND (SELECT COUNT(*) FROM Rate WHERE Rata > 1 AND VrstaDokumenta = 1 AND IDDokument=Dostavnice.ID) = 0" _
                            & " UNION ALL" _
                            & " SELECT Datum, 'OTPREMNICA (maloprodaja) br.' || Broj || ' - ' || (SELECT Naziv FROM Partneri WHERE ID = Partner) || ' - NORMATIV " & ControlChars.Quote & "' || (SELECT  " &
                            " Naziv FROM NormativPravi WHERE ID = (SELECT IDArtikal FROM DostavnicaMaloArtikli WHERE ID = DostavnicaMaloNormativ.IDDostavnicaArtikli))|| '" & ControlChars.Quote & " ' AS NAZIV, CASE WHEN NormativNabCijena IS NULL THEN CASE WHEN " _
                            & "(SELECT COUNT(*) FROM UFakture INNER JOIN UFaktureArtikli ON UFakture.ID=UFaktureArtikli.IDUFaktura " _
                            & "WHERE Datum < DostavniceMalo.Datum AND storno = 0 AND Artikal = 1 AND IDArtikal = DostavnicaMaloNormativ.IDArtikal) > 0  " _
                            & " THEN (SELECT NabCijena FROM UFakture INNER JOIN UFaktureArtikli ON UFakture.ID=UFaktureArtikli.IDUFaktura " _
                            & "WHERE Datum < DostavniceMalo.Datum AND storno = 0 AND Artikal = 1 AND IDArtikal = DostavnicaMaloNormativ.IDArtikal ORDER BY Datum DESC LIMIT 1) " _
                            & "else (SELECT NabCijena FROM Artikli WHERE ID = DostavnicaMaloNormativ.IDArtikal) " _
                            & " end " _
                            & " ELSE NormativNabCijena END, " _
                            & "(Kolicina * (SELECT Kolicina FROM DostavnicaMaloArtikli WHERE ID = DostavnicaMaloNormativ.IDDostavnicaArtikli)), 1, DostavniceMalo.ID, 3" _
                            & " FROM DostavnicaMaloNormativ LEFT OUTER JOIN DostavniceMalo ON IDDostavnica= DostavniceMalo.ID" _
                            & " WHERE DostavnicaMaloNormativ.IDArtikal = @IDArtikal AND Artikal= 1 AND storno = 0 AND (SELECT COUNT(*) FROM Rate WHERE Rata > 1 AND VrstaDokumenta = 2 AND IDDokument=DostavniceMalo.ID) = 0 " _
                            & " UNION ALL" _
                            & " SELECT Datum, 'OTPREMNICA br.' || Broj || ' - ' || (SELECT Naziv FROM Partneri WHERE ID = Partner) AS NAZIV, CijenaNabava, Kolicina, 1, Dostavnice.ID, 2" _
                            & " FROM DostavnicaArtikli LEFT OUTER JOIN Dostavnice ON IDDostavnica= Dostavnice.ID" _
                            & " WHERE DostavnicaArtikli.IDArtikal = @IDArtikal AND artikal = 1 AND storno = 0 AND (SELECT COUNT(*) FROM Rate WHERE Rata > 1 AND VrstaDokumenta = 1 AND IDDokument=Dostavnice.ID) = 0 " _
                            & " UNION ALL" _
                            & " SELECT Datum,'OTPREMNICA (maloprodaja) br.' || Broj || ' - ' || (SELECT Naziv FROM Partneri WHERE ID = Partner) AS NAZIV, CijenaNabava, Kolicina, 1, DostavniceMalo.ID, 3" _
                            & " FROM DostavnicaMaloArtikli LEFT OUTER JOIN DostavniceMalo ON IDDostavnica= DostavniceMalo.ID" _
                            & " WHERE DostavnicaMaloArtikli.IDArtikal = @IDArtikal AND artikal = 1 AND storno = 0 AND (SELECT COUNT(*) FROM Rate WHERE Rata > 1 AND VrstaDokumenta = 2 AND IDDokument=DostavniceMalo.ID) = 0 " _
                            & " UNION ALL" _
                            & " SELECT Datum, 'RACUN br.' || Broj || ' - ' || (SELECT Naziv FROM Partneri WHERE ID = Partner) || ' - NORMATIV " & ControlChars.Quote & " ' || (SELECT  " &
                            " Naziv FROM NormativPravi WHERE ID = (SELECT IDArtikal FROM FakturaArtikli WHERE ID = FakturaNormativ.IDFakturaArtikli)) || '" & ControlChars.Quote & "' AS NAZIV, CASE WHEN NormativNabCijena IS NULL THEN CASE WHEN" _
                            & " (SELECT COUNT(*) FROM UFakture INNER JOIN UFaktureArtikli ON UFakture.ID=UFaktureArtikli.IDUFaktura " _
                            & "WHERE Datum < Fakture.Datum AND storno = 0 AND Artikal = 1 AND IDArtikal = FakturaNormativ.IDArtikal) > 0  " _
                            & " THEN (SELECT NabCijena FROM UFakture INNER JOIN UFaktureArtikli ON UFakture.ID=UFaktureArtikli.IDUFaktura " _
                            & "WHERE Datum < Fakture.Datum AND storno = 0 AND Artikal = 1 AND IDArtikal = FakturaNormativ.IDArtikal ORDER BY Datum DESC LIMIT 1) " _
                            & "else (SELECT NabCijena FROM Artikli WHERE ID = FakturaNormativ.IDArtikal) " _
                            & " end " _
                            & "  ELSE NormativNabCijena END, " _
                            & "( FakturaNormativ.Kolicina * (SELECT Kolicina FROM FakturaArtikli WHERE ID = FakturaNormativ.IDFakturaArtikli)), 1, Fakture.ID, 0" _
                            & " FROM FakturaNormativ LEFT OUTER JOIN Fakture ON IDFaktura = Fakture.ID" _
                            & " WHERE FakturaNormativ.IDArtikal = @IDArtikal AND Artikal= 1 AND storno = 0 AND (SELECT COUNT(*) FROM Rate WHERE Rata > 1 AND VrstaDokumenta = 1 AND IDDokument=Fakture.ID) = 0" _
                            & " AND (SELECT COUNT(*) FROM Dostavnice WHERE IDFaktura = Fakture.ID) = 0 " _
                            & " UNION ALL" _
                            & " SELECT Datum, 'RACUN (maloprodaja) br.' || Broj || ' - ' || (SELECT Naziv FROM Partneri WHERE ID = Partner) || ' - NORMATIV " & ControlChars.Quote & "' || (SELECT  " &
                            " Naziv FROM NormativPravi WHERE ID = (SELECT IDArtikal FROM FakturaArtikliMalo WHERE ID = FakturaMaloNormativ.IDFakturaArtikli))|| '" & ControlChars.Quote & "' AS NAZIV, CASE WHEN NormativNabCijena IS NULL THEN CASE WHEN " _
                            & "(SELECT COUNT(*) FROM UFakture INNER JOIN UFaktureArtikli ON UFakture.ID=UFaktureArtikli.IDUFaktura " _
                            & "WHERE Datum < FaktureMalo.Datum AND storno = 0 AND Artikal = 1 AND IDArtikal = FakturaMaloNormativ.IDArtikal) > 0  " _
                            & " THEN (SELECT NabCijena FROM UFakture INNER JOIN UFaktureArtikli ON UFakture.ID=UFaktureArtikli.IDUFaktura " _
                            & "WHERE Datum < FaktureMalo.Datum AND storno = 0 AND Artikal = 1 AND IDArtikal = FakturaMaloNormativ.IDArtikal ORDER BY Datum DESC LIMIT 1) " _
                            & "else (SELECT NabCijena FROM Artikli WHERE ID = FakturaMaloNormativ.IDArtikal) " _
                            & " end " _
                            & " ELSE NormativNabCijena END, " _
                            & "(Kolicina * (SELECT Kolicina FROM FakturaArtikliMalo WHERE ID = FakturaMaloNormativ.IDFakturaArtikli)), 1, FaktureMalo.ID, 1" _
                            & " FROM FakturaMaloNormativ LEFT OUTER JOIN FaktureMalo ON IDFaktura = FaktureMalo.ID" _
                            & " WHERE FakturaMaloNormativ.IDArtikal = @IDArtikal AND Artikal= 1 AND storno = 0 AND (SELECT COUNT(*) FROM Rate WHERE Rata > 1 AND VrstaDokumenta = 2 AND IDDokument=FaktureMalo.ID) = 0" _
                            & " AND (SELECT COUNT(*) FROM DostavniceMalo WHERE IDFaktura = FaktureMalo.ID) = 0 " _
                            & " UNION ALL" _
                            & " SELECT Datum, 'RACUN br.' || Broj || ' - ' || (SELECT Naziv FROM Partneri WHERE ID = Partner) AS NAZIV, CijenaNabava, Kolicina, 1, Fakture.ID, 0" _
                            & " FROM FakturaArtikli LEFT OUTER JOIN Fakture ON IDFaktura = Fakture.ID" _
                            & " WHERE FakturaArtikli.IDArtikal = @IDArtikal AND artikal = 1 AND storno = 0 AND (SELECT COUNT(*) FROM Rate WHERE Rata > 1 AND VrstaDokumenta = 1 AND IDDokument=Fakture.ID) = 0" _
                            & " AND (SELECT COUNT(*) FROM Dostavnice WHERE IDFaktura = Fakture.ID) = 0 " _
                            & " UNION ALL" _
                            & " SELECT Datum,'RACUN (maloprodaja) br.' || Broj || ' - ' || (SELECT Naziv FROM Partneri WHERE ID = Partner) AS NAZIV, CijenaNabava, Kolicina, 1, FaktureMalo.ID, 1" _
                            & " FROM FakturaArtikliMalo LEFT OUTER JOIN FaktureMalo ON IDFaktura = FaktureMalo.ID" _
                            & " WHERE FakturaArtikliMalo.IDArtikal = @IDArtikal AND artikal = 1 AND storno = 0 AND (SELECT COUNT(*) FROM Rate WHERE Rata > 1 AND VrstaDokumenta = 2 AND IDDokument=FaktureMalo.ID) = 0" _
                            & " AND (SELECT COUNT(*) FROM DostavniceMalo WHERE IDFaktura = FaktureMalo.ID) = 0 " _
                            & " UNION ALL" _
                            & " SELECT Datum,'POVR. KUPCA br.' || Broj || ' - ' || (SELECT Naziv FROM Partneri WHERE ID = Partner) AS NAZIV, NabCijena, Kolicina, 0, NULL, NULL" _
                            & " FROM PovratKupciArtikli LEFT OUTER JOIN PovratKupcima ON IDPovrat = PovratKupcima.ID" _
                            & " WHERE PovratKupciArtikli.IDArtikal = @IDArtikal AND storno = 0 " _
                            & " UNION ALL" _
                            & " SELECT Datum,'POVR. DOBAV. br.' || Broj || ' - ' || (SELECT Naziv FROM Partneri WHERE ID = Partner) AS NAZIV, NabCijena, Kolicina, 1, NULL, NULL" _
                            & " FROM PovratDobavljaciArtikli LEFT OUTER JOIN PovratDobavljacima ON IDPovrat = PovratDobavljacima.ID" _
                            & " WHERE PovratDobavljaciArtikli.IDArtikal = @IDArtikal AND storno = 0" _
                            & " UNION ALL" _
                            & " SELECT Datum,'POPIS ROBE (INVENTURA) br.' || Broj AS NAZIV, NabCijena, KolicinaNova, -1, NULL, NULL" _
                            & " FROM InventureArtikli LEFT OUTER JOIN Inventure ON IDInventure = Inventure.ID" _
                            & " WHERE InventureArtikli.IDArtikal = @IDArtikal AND zakljucena > 0 " _
                            & " ORDER BY Datum"
#Enable Warning SC1000 ' U nizu opcija nema više od jedne izjave.

                        ' Cleared and re-added so that this movement query binds the current
                        ' item's ID.
                        With cms.Parameters
                            .Clear()
                            .AddWithValue("@IDArtikal", mIndexi(i))
                            .AddWithValue("@Sifra", sSifra)
                        End With
                        ' For normative rows with a NULL NormativNabCijena, the price falls back
                        ' to the NabCijena of the latest non-cancelled incoming invoice for that
                        ' component dated strictly before the document, and then to the
                        ' component's own NabCijena. Normative quantities are the component
                        ' quantity times the line quantity. ORDER BY Datum returns the rows in
                        ' date order, and the layer merging below depends on that.
                        dr = cms.ExecuteReader()

                        With dr
                            While .Read
                                ' Each movement becomes one mTablicaArtikli row tagged with the
                                ' item ID.
                                r = mTablicaArtikli.NewRow()
                                r.Item("IDArtikal") = mIndexi(i)
                                r.Item("Datum") = dr(0)
                                r.Item("Naziv") = dr(1)
                                r.Item("Cijena") = dr(2)
                                r.Item("Kolicina") = dr(3)
                                r.Item("Vrsta") = dr(4)
                                r.Item("IDDokument") = dr(5)
                                r.Item("VrstaDokument") = dr(6)
                                ' PravaNabCijena keeps the price as fetched. The pricing pass
                                ' later overwrites Cijena with the price of the layer a sale is
                                ' charged to, and it copies PravaNabCijena into the split rows it
                                ' adds.
                                r.Item("PravaNabCijena") = r.Item("Cijena")
                                mTablicaArtikli.Rows.Add(r)
                                ' Only stocktakes and receipts build layers here. Outgoing rows
                                ' (Vrsta 1) are left for phase two.
                                Select Case CInt(r.Item("Vrsta"))
                                    ' A stocktake always opens a new layer holding the counted
                                    ' quantity at the stocktake price.
                                    Case -1
                                        r1 = mTablicaArtikli1.NewRow()
                                        r1.Item(0) = mIndexi(i)
                                        r1.Item("Datum") = r.Item("Datum")
                                        r1.Item("NabCijena") = r.Item("Cijena")
                                        r1.Item("Kolicina") = r.Item("Kolicina")
                                        r1.Item("Vrsta") = r.Item("Vrsta")
                                        mTablicaArtikli1.Rows.Add(r1)
                                    Case 0
                                        ' Sorting newest first makes r1a(0) the most recent layer
                                        ' of this item, whether it came from a receipt or a
                                        ' stocktake.
                                        r1a = mTablicaArtikli1.Select("IDArtikal = " & r.Item("IDArtikal").ToString, "Datum DESC")

                                        ' A receipt at the same price as the latest layer is
                                        ' merged into it; otherwise the receipt opens a new layer.
                                        ' Example: 10 at 5.00 followed by 4 at 5.00 gives one
                                        ' layer of 14 at 5.00, and a later 3 at 6.00 opens a
                                        ' second layer.
                                        If r1a.Length = 0 OrElse CDec(r1a(0).Item("NabCijena")) <> CDec(r.Item("Cijena")) Then
                                            r1 = mTablicaArtikli1.NewRow()
                                            r1.Item(0) = mIndexi(i)
                                            r1.Item("Datum") = r.Item("Datum")
                                            r1.Item("NabCijena") = r.Item("Cijena")
                                            r1.Item("Kolicina") = r.Item("Kolicina")
                                            r1.Item("Vrsta") = r.Item("Vrsta")
                                            mTablicaArtikli1.Rows.Add(r1)
                                        Else
                                            ' The merged receipt adds only quantity, and the layer
                                            ' keeps its original date.
                                            r1a(0).Item("Kolicina") = CDec(r1a(0).Item("Kolicina")) + CDec(r.Item("Kolicina"))
                                        End If
                                End Select
                            End While
                            ' Closed inside the loop so that the command can be reused for the
                            ' next item.
                            .Close()
                        End With
                    End If
                    ' Also reached when no header row was read, in which case the header reader is
                    ' still open here.
                    If dr.IsClosed = False Then
                        dr.Close()
                    End If
                Next
                Finally
                    ' Closes a reader that an exception left open, then disposes the command,
                    ' whether the loop finished or not.
                    If dr IsNot Nothing AndAlso dr.IsClosed = False Then
                        dr.Close()
                    End If
                    cms.Dispose()
                End Try

                ' Phase two processes one mTablica row, and so one item, per iteration.
                Dim ra As DataRow, datum As Date, bVecImaDatum As Boolean
                Dim r0() As DataRow
                Dim ra0 As DataRow

                ' decRasp holds the part of an outgoing quantity not yet placed on a layer. It is
                ' declared outside the loop and assigned again before each use.
                Dim decRasp As Decimal
                For i As Integer = 0 To mTablica.Rows.Count - 1
                    ra = mTablica.Rows(i)
                    ' datum is read only once bVecImaDatum becomes True, where it marks the
                    ' stocktake date that bounds the opening sums.
                    datum = _DatumOd
                    bVecImaDatum = False

                    ' A closed stocktake dated strictly before _DatumOd less one second replaces
                    ' the opening figures. Its quantity becomes Pocetno and quantity times price
                    ' becomes Saldo, and the sums further down then count only movements after its
                    ' date. When several stocktakes match, only the latest, r0(0), is used.
                    r0 = mTablicaArtikli.Select("IDArtikal = " & ra.Item("ID").ToString & " AND Datum < " & Module1.Vratidatum(_DatumOd.AddSeconds(-1), True, True) & " AND Vrsta = -1", "Datum DESC")
                    If r0.Length > 0 Then
                        datum = CDate(r0(0).Item("Datum"))
                        ' Example: a stocktake counting 12 at 3.50 sets Pocetno to 12 and Saldo to
                        ' 42.00.
                        ra.Item("Saldo") = CDec(r0(0).Item("Kolicina")) * CDec(r0(0).Item("Cijena"))
                        ra.Item("Pocetno") = CDec(r0(0).Item("Kolicina"))
                        bVecImaDatum = True
                    End If

                    ' Both branches charge each outgoing movement (Vrsta 1) to layers dated
                    ' strictly before it. The _fifo branch takes the oldest layers first, and the
                    ' other branch takes the newest first.
                    If _fifo Then
                        ' Stocktakes and sales are walked together in date order, so a stocktake
                        ' resets the layers before any later sale consumes them. r0 is a snapshot
                        ' array, so split rows added to mTablicaArtikli during the walk are not
                        ' walked again.
                        r0 = mTablicaArtikli.Select("IDArtikal = " & ra.Item("ID").ToString & " AND (Vrsta = 1 OR Vrsta = -1)", "Datum ASC")
                        For j As Integer = 0 To r0.Length - 1
                            r = r0(j)
                            Select Case CInt(r.Item("Vrsta"))
                                Case 2

                                ' A stocktake marks every earlier layer that still has stock as
                                ' fully used. It sets the used amount of every layer on or after
                                ' its date, its own layer included, back to zero, so later sales
                                ' draw first from the counted quantity.
                                Case -1
                                    r1a = mTablicaArtikli1.Select("IDArtikal = " & ra.Item("ID").ToString & " AND Datum < " & Module1.Vratidatum(CDate(r.Item("Datum")), True, True) & " AND Raspolozivo > 0", "Datum DESC")
                                    For k As Integer = 0 To r1a.Length - 1
                                        r1a(k).Item("Utroseno") = r1a(k).Item("Kolicina")
                                    Next
                                    r1a = mTablicaArtikli1.Select("IDArtikal = " & ra.Item("ID").ToString & " AND Datum >= " & Module1.Vratidatum(CDate(r.Item("Datum")), True, True))
                                    For k As Integer = 0 To r1a.Length - 1
                                        r1a(k).Item("Utroseno") = 0
                                    Next
                                ' Charges one sale to the layers dated before it, splitting it
                                ' across layers when one layer cannot cover it.
                                Case 1
                                    Dim dlNab As Decimal = CDec(r.Item("PravaNabCijena"))
                                    ' Datum ASC gives the oldest-first order. Raspolozivo, which
                                    ' this method reads but never assigns, limits the set to
                                    ' layers that have something left.
                                    r1a = mTablicaArtikli1.Select("IDArtikal = " & ra.Item("ID").ToString & " AND Datum < " & Module1.Vratidatum(CDate(r.Item("Datum")), True, True) & " AND Raspolozivo > 0", "Datum ASC")
                                    ' decKol keeps the sale's full quantity, because r.Kolicina is
                                    ' overwritten below.
                                    Dim decKol As Decimal = CDec(r.Item("Kolicina")), decStanje As Decimal, decUtroseno As Decimal
                                    Dim decR As Decimal
                                    ' The branch for when no earlier layer has stock is the Else
                                    ' further down.
                                    If r1a.Length > 0 Then
                                        For k As Integer = 0 To r1a.Length - 1
                                            If CDec(r1a(k).Item("Raspolozivo")) > 0 Then
                                                decStanje = CDec(r1a(k).Item("Raspolozivo"))
                                                decUtroseno = CDec(r1a(k).Item("Kolicina"))
                                                ' Tests whether the sale fits in this layer by
                                                ' comparing the used amount plus the sale quantity
                                                ' against the layer quantity.
                                                If CDec(r1a(k).Item("Utroseno")) + decKol > decUtroseno Then
                                                    ' decRasp is the part this layer cannot cover. The
                                                    ' sale row keeps decStanje at this layer's price,
                                                    ' and the layer is then marked fully used.
                                                    decRasp = decKol - decStanje
                                                    r.Item("Kolicina") = decKol - decRasp
                                                    r.Item("Cijena") = r1a(k).Item("NabCijena")

                                                    r1a(k).Item("Utroseno") = r1a(k).Item("Kolicina")
                                                    ' When this is the last layer found, the whole sale
                                                    ' stays on this row at this layer's price, even
                                                    ' though the layer held only decStanje. Example: a
                                                    ' sale of 10 against a last layer with 4 left gives
                                                    ' one row of 10 at that layer's price.
                                                    If r1a.Length = k + 1 Then
                                                        r.Item("Kolicina") = decKol
                                                    Else
                                                        ' Spreads the remainder over the later layers in r1a
                                                        ' and adds one split row for each layer touched.
                                                        For l As Integer = k + 1 To r1a.Length - 1
                                                            decStanje = CDec(r1a(l).Item("Raspolozivo"))
                                                            decUtroseno = CDec(r1a(l).Item("Kolicina"))
                                                            decR = CDec(r1a(l).Item("Utroseno"))
                                                            ' A layer smaller than the remainder is used up and
                                                            ' gets a split row for its whole available quantity.
                                                            ' Each split row copies the sale's first three
                                                            ' positional columns and carries the layer price and
                                                            ' the quantity taken.
                                                            If decStanje < decRasp Then
                                                                decRasp = decRasp - decStanje
                                                                r1a(l).Item("Utroseno") = CDec(r1a(l).Item("Utroseno")) + decStanje
                                                                ra0 = mTablicaArtikli.NewRow()
                                                                ra0.Item(0) = r.Item(0)
                                                                ra0.Item(1) = r.Item(1)
                                                                ra0.Item(2) = r.Item(2)
                                                                ra0.Item(3) = r1a(l).Item("NabCijena")
                                                                ra0.Item(4) = decStanje
                                                                ra0.Item(5) = 1
                                                                ra0.Item(6) = r.Item("PravaNabCijena")
                                                                mTablicaArtikli.Rows.Add(ra0)
                                                            Else
                                                                ' The layer that covers the rest gets a split row
                                                                ' for decRasp. Exit Select leaves the whole Case,
                                                                ' skipping the adjustment and Exit For below, so the
                                                                ' sale row keeps decStanje. Example: a sale of 10
                                                                ' against layers of 4 at 5.00, 3 at 6.00 and 5 at
                                                                ' 7.00 gives 4 at 5.00 on the sale row plus split
                                                                ' rows of 3 at 6.00 and 3 at 7.00.
                                                                r.Item("Cijena") = r1a(k).Item("NabCijena")
                                                                r1a(l).Item("Utroseno") = CDec(r1a(l).Item("Utroseno")) + decRasp
                                                                ra0 = mTablicaArtikli.NewRow()
                                                                ra0.Item(0) = r.Item(0)
                                                                ra0.Item(1) = r.Item(1)
                                                                ra0.Item(2) = r.Item(2)
                                                                ra0.Item(3) = r1a(l).Item("NabCijena")
                                                                ra0.Item(4) = decRasp
                                                                ra0.Item(5) = 1
                                                                ra0.Item(6) = r.Item("PravaNabCijena")
                                                                mTablicaArtikli.Rows.Add(ra0)
                                                                Exit Select
                                                            End If
                                                        Next
                                                        ' Reached only when the later layers run out before
                                                        ' the remainder is placed. The leftover decRasp goes
                                                        ' back onto the sale row at the first layer's price,
                                                        ' so the sale row and its split rows still total
                                                        ' decKol.
                                                        r.Item("Kolicina") = CDec(r.Item("Kolicina")) + decRasp
                                                        Exit For
                                                    End If
                                                Else
                                                    ' The sale fits, so it takes this layer's price for
                                                    ' its whole quantity and only this layer's used
                                                    ' amount grows.
                                                    r.Item("Cijena") = r1a(k).Item("NabCijena")
                                                    r1a(k).Item("Utroseno") = CDec(r1a(k).Item("Utroseno")) + decKol
                                                    ' AcceptChanges commits the edit in the row's change
                                                    ' tracking. It does not alter the values that later
                                                    ' Select and Compute calls read.
                                                    r1a(k).AcceptChanges()
                                                    Exit For
                                                End If
                                            End If
                                        Next
                                    Else
                                        ' With no earlier layer, the sale keeps its fetched price
                                        ' and its quantity is booked against the first later layer
                                        ' that has stock left. If no such layer exists, no layer
                                        ' changes.
                                        r1a = mTablicaArtikli1.Select("IDArtikal = " & ra.Item("ID").ToString & " AND Datum > " & Module1.Vratidatum(CDate(r.Item("Datum")), True, True) & " AND Raspolozivo > 0", "Datum ASC")
                                        If r1a.Length > 0 Then
                                            r1a(0).Item("Utroseno") = CDec(r1a(0).Item("Utroseno")) + decKol
                                            r1a(0).AcceptChanges()
                                        End If
                                    End If


                            End Select
                        Next
                    Else
                        ' Without _fifo only sales are walked, so a stocktake does not reset the
                        ' layers in this branch.
                        r0 = mTablicaArtikli.Select("IDArtikal = " & ra.Item("ID").ToString & "AND Vrsta = 1", "Datum ASC")
                        For j As Integer = 0 To r0.Length - 1
                            r = r0(j)
                            Select Case CInt(r.Item("Vrsta"))
                                Case 1
                                    Dim decNab As Decimal = CDec(r.Item("PravaNabCijena"))
                                    ' Datum DESC makes this branch take the newest earlier layer
                                    ' first. The other steps match the _fifo branch, except that a
                                    ' sale with no earlier layer keeps its fetched price and
                                    ' changes no layer.
                                    r1a = mTablicaArtikli1.Select("IDArtikal = " & ra.Item("ID").ToString & " AND Datum < " & Module1.Vratidatum(CDate(r.Item("Datum")), True, True) & " AND Raspolozivo > 0", "Datum DESC")
                                    Dim decKol As Decimal = CDec(r.Item("Kolicina")), decStanje As Decimal, decUtroseno As Decimal
                                    Dim decR As Decimal
                                    For k As Integer = 0 To r1a.Length - 1
                                        If CDec(r1a(k).Item("Raspolozivo")) > 0 Then
                                            decStanje = CDec(r1a(k).Item("Raspolozivo"))
                                            decUtroseno = CDec(r1a(k).Item("Kolicina"))
                                            ' Same fit test as in the _fifo branch: the used
                                            ' amount plus the sale quantity against the layer
                                            ' quantity.
                                            If CDec(r1a(k).Item("Utroseno")) + decKol > decUtroseno Then
                                                decRasp = decKol - decStanje
                                                r.Item("Kolicina") = decKol - decRasp
                                                r.Item("Cijena") = r1a(k).Item("NabCijena")

                                                r1a(k).Item("Utroseno") = r1a(k).Item("Kolicina")
                                                ' As in the _fifo branch, when the last layer cannot
                                                ' cover the sale, the whole quantity is charged at
                                                ' that layer's price.
                                                If r1a.Length = k + 1 Then
                                                    r.Item("Kolicina") = decKol
                                                Else
                                                    For l As Integer = k + 1 To r1a.Length - 1
                                                        decStanje = CDec(r1a(l).Item("Raspolozivo"))
                                                        decUtroseno = CDec(r1a(l).Item("Kolicina"))
                                                        decR = CDec(r1a(l).Item("Utroseno"))
                                                        ' A layer smaller than the remainder is used up and
                                                        ' gets its own split row.
                                                        If decStanje < decRasp Then
                                                            decRasp = decRasp - decStanje
                                                            r1a(l).Item("Utroseno") = CDec(r1a(l).Item("Utroseno")) + decStanje
                                                            ra0 = mTablicaArtikli.NewRow()
                                                            ra0.Item(0) = r.Item(0)
                                                            ra0.Item(1) = r.Item(1)
                                                            ra0.Item(2) = r.Item(2)
                                                            ra0.Item(3) = r1a(l).Item("NabCijena")
                                                            ra0.Item(4) = decStanje
                                                            ra0.Item(5) = 1
                                                            ra0.Item(6) = r.Item("PravaNabCijena")
                                                            mTablicaArtikli.Rows.Add(ra0)
                                                        Else
                                                            r.Item("Cijena") = r1a(k).Item("NabCijena")
                                                            r1a(l).Item("Utroseno") = CDec(r1a(l).Item("Utroseno")) + decRasp
                                                            ra0 = mTablicaArtikli.NewRow()
                                                            ra0.Item(0) = r.Item(0)
                                                            ra0.Item(1) = r.Item(1)
                                                            ra0.Item(2) = r.Item(2)
                                                            ra0.Item(3) = r1a(l).Item("NabCijena")
                                                            ra0.Item(4) = decRasp
                                                            ra0.Item(5) = 1
                                                            ra0.Item(6) = r.Item("PravaNabCijena")
                                                            mTablicaArtikli.Rows.Add(ra0)
                                                            ' Leaves the Case, so the sale row keeps only the
                                                            ' first layer's quantity.
                                                            Exit Select
                                                        End If
                                                    Next
                                                    ' The remainder no layer could cover is added back
                                                    ' onto the sale row at the first layer's price.
                                                    r.Item("Kolicina") = CDec(r.Item("Kolicina")) + decRasp
                                                    Exit For
                                                End If
                                            Else
                                                ' The sale fits in this newest layer, so it takes
                                                ' that layer's price.
                                                r.Item("Cijena") = r1a(k).Item("NabCijena")
                                                r1a(k).Item("Utroseno") = CDec(r1a(k).Item("Utroseno")) + decKol
                                                Exit For
                                            End If
                                        End If
                                    Next
                            End Select
                            ' ReDim to -1 leaves r1a as a zero-length array; the rows themselves
                            ' stay in mTablicaArtikli1.
                            If r1a IsNot Nothing AndAlso r1a.Length > 0 Then
                                ReDim Preserve r1a(-1)
                            End If
                        Next
                    End If

                    ' The same reset for r0, whose rows stay in mTablicaArtikli.
                    If r0 IsNot Nothing AndAlso r0.Length > 0 Then
                        ReDim Preserve r0(-1)
                    End If

                    ' When _SviZapisi is set, the opening figures keep the header or stocktake
                    ' values and the movements before _DatumOd are not added.
                    If Not _SviZapisi Then
#Disable Warning SC1000 ' U nizu opcija nema više od jedne izjave.
                        ' Covers movements strictly before _DatumOd and, when a stocktake was
                        ' applied, only those after its date, so nothing the stocktake already
                        ' counted is added again.
                        Dim sFilter As String = "IDArtikal = " & ra.Item("ID").ToString & " AND Datum < " & Module1.Vratidatum(_DatumOd, True, True)
                        If bVecImaDatum Then
                            sFilter &= " AND Datum > " & Module1.Vratidatum(datum, True, True)
                        End If
#Enable Warning SC1000 ' U nizu opcija nema više od jedne izjave.

                        Dim dec1, dec2 As Decimal
                        ' One filter serves all four sums by swapping the Vrsta clause with
                        ' Replace. The order of the Replace steps keeps exactly one Vrsta clause
                        ' in the filter at a time.
                        sFilter = sFilter & " AND Vrsta = 0"
                        Try
                            ' Compute returns DBNull when no row matches. CDec then throws, and
                            ' the Catch turns that into 0.
                            dec1 = CDec(mTablicaArtikli.Compute("SUM(Kolicina)", sFilter))
                        Catch ex As Exception
                            dec1 = 0
                        End Try
                        sFilter = sFilter.Replace(" AND Vrsta = 0", " AND Vrsta = 1")
                        Try
                            dec2 = CDec(mTablicaArtikli.Compute("SUM(Kolicina)", sFilter))
                        Catch ex As Exception
                            dec2 = 0
                        End Try
                        ' Example: a header opening quantity of 20, with receipts of 15 and sales
                        ' of 8 before _DatumOd, gives Pocetno 27.
                        ra.Item("Pocetno") = (dec1 - dec2) + CDec(ra.Item("Pocetno"))

                        ' The same filter now sums Iznos, a column this method reads but never
                        ' assigns, to get the opening value.
                        sFilter = sFilter.Replace(" AND Vrsta = 1", " AND Vrsta = 0")
                        Try
                            dec1 = CDec(mTablicaArtikli.Compute("SUM(Iznos)", sFilter))
                        Catch ex As Exception
                            dec1 = 0
                        End Try
                        sFilter = sFilter.Replace(" AND Vrsta = 0", " AND Vrsta = 1")
                        Try
                            dec2 = CDec(mTablicaArtikli.Compute("SUM(Iznos)", sFilter))
                        Catch ex As Exception
                            dec2 = 0
                        End Try

                        ' Saldo becomes the stocktake or header value plus the net value of the
                        ' earlier movements.
                        ra.Item("Saldo") = (dec1 - dec2) + CDec(ra.Item("Saldo"))
                    End If


                    ' Widening each bound by one second makes a movement dated exactly at _DatumOd
                    ' or _datumDo count as inside the period.
                    r0 = mTablicaArtikli.Select("IDArtikal = " & ra.Item("ID").ToString & " AND Datum > " & Module1.Vratidatum(_DatumOd.AddSeconds(-1), True, True) & "AND Datum < " & Module1.Vratidatum(_datumDo.AddSeconds(1), True, True))
                    If r0.Length > 0 Then
                        ' Only the value 1 is written here, so an item with no movement in the
                        ' period keeps whatever its ImaZapise column already held.
                        ra.Item("ImaZapise") = 1
                    End If
                Next


            Catch ex As Exception
                ' Errors are shown to the user and not rethrown, so the caller cannot tell a
                ' complete fill from a partial one.
                MsgBox(ex.Message)
            Finally
                ' Closes the connection explicitly before the Using block disposes it.
                cm.Close()
            End Try
        End Using
    End Function
#End Region
End Class
