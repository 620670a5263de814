' Builds in-memory DataTables for printed reports from a local SQLite database: sold-goods totals,
' purchase value of sold items per document or per article, purchase value and margin per outgoing
' invoice, and bank statements with their entries. Most public entry points store their arguments
' in shared fields, call an Inicijaliziraj method that replaces mTablica and mTablicaArtikli (or
' the norm tables) with a fresh schema, then a Popuni method that clears those tables and fills
' them from a reader. Reader fields are copied into table columns by position, so each SELECT list
' must match its table's column order. Retail variants are chosen by renaming tables inside the
' SQL text, and any exception is shown in a message box and swallowed, which can leave a table
' partly filled.
Imports System.Data.SQLite
Imports Tipovi
Partial Public Class Printanje
    Implements IDisposable

    ''' <summary>
    ''' Fills mTablica with one row per article code sold between _DatumOd and _datumDo. It needs
    ''' mTablica to exist already, with columns in the SELECT order that include Kolicina, Cijena
    ''' and Ukupno. The return value is never set, so callers get 0.
    ''' </summary>
    Private Function PopuniProdanaRoba() As Byte
        Using dc As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                If mTablica IsNot Nothing Then
                    mTablica.Rows.Clear()
                End If

                If mTablicaArtikli IsNot Nothing Then
                    mTablicaArtikli.Rows.Clear()
                End If

                If mTablicaArtikli1 IsNot Nothing Then
                    mTablicaArtikli1.Rows.Clear()
                End If

                dc.Open()

                Dim cmd As New SQLiteCommand(String.Empty, dc)
                Dim RowNovi As Data.DataRow = Nothing

                ' Unlike the guarded clear above, this clear has no Nothing check; a missing
                ' mTablica throws here, and the Catch reports it in a message box.
                mTablica.Rows.Clear()

                ' Per article code, the query sums quantity, net amount (Ukupno minus PorezIznos,
                ' rounded per line) and tax. Name, extra text and catalogue number come from
                ' Artikli only for lines with artikal = 1; other lines fall back to their own
                ' Naziv and empty strings. Lines with storno other than 0 are left out.
                Dim cmdText As String = _
                "SELECT T1.IDArtikal," & vbCrLf & _
                "                       T1.Sifra," & vbCrLf & _
                "                       IFNULL(T2.Naziv, T1.Naziv)," & vbCrLf & _
                "                       IFNULL(T2.Dodatno, '')," & vbCrLf & _
                "                       IFNULL(T2.Kataloski, '')," & vbCrLf & _
                "                       SUM(T1.Kolicina) AS Kolicina," & vbCrLf & _
                "                       AVG(ROUND(T1.Cijena, 2)) AS Cijena," & vbCrLf & _
                "                       SUM(ROUND(T1.Ukupno - PorezIznos, 2) ) AS Ukupno," & vbCrLf & _
                "                       ROUND(SUM(PorezIznos), 2) AS Porez" & vbCrLf & _
                "                  FROM [FakturaArtikli] T1" & vbCrLf & _
                "                       LEFT OUTER JOIN" & vbCrLf & _
                "                       [Fakture] T3 ON T1.IDFaktura = T3.ID" & vbCrLf & _
                "                       LEFT OUTER JOIN" & vbCrLf & _
                "                       Artikli T2 ON T1.IDArtikal = T2.ID AND artikal = 1" & vbCrLf & _
                "                 WHERE storno = 0 AND" & vbCrLf & _
                "                       T1.artikal IN (1, 2)  " & vbCrLf & _
                "                   AND  T3.Datum BETWEEN @DatumOd AND @DatumDo  " & vbCrLf & _
                "                 GROUP BY " & vbCrLf & _
                "                       T1.Sifra," & vbCrLf & _
                "                       IFNULL(T2.Naziv, T1.Naziv)," & vbCrLf & _
                "                       IFNULL(T2.Dodatno, '')," & vbCrLf & _
                "                       IFNULL(T2.Kataloski, '')         "

                ' The brackets in the search strings keep "[Fakture]" from matching inside
                ' "[FakturaArtikli]", so each table is renamed exactly once.
                If Not _fifo Then
                    cmdText = cmdText.Replace("[Fakture]", "[FaktureMalo]")
                    cmdText = cmdText.Replace("[FakturaArtikli]", "[FakturaArtikliMalo]")
                    cmdText = cmdText.Replace("FakturaNormativ", "FakturaMaloNormativ")
                End If

                cmd.CommandText = cmdText

                With cmd.Parameters
                    .Clear()
                    ' The bounds are widened to whole days, so BETWEEN includes invoices with a
                    ' time of day on the last date. For example, a _datumDo of 14:00 on some day
                    ' becomes 23:59:59 on that day. The other fill methods pass the dates
                    ' unchanged, so their bounds keep whatever time the caller supplied.
                    .AddWithValue("@DatumOd", New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0))
                    .AddWithValue("@DatumDo", New Date(_datumDo.Year, _datumDo.Month, _datumDo.Day, 23, 59, 59))
                End With

                ' CloseConnection closes dc when the reader is closed; the Finally and the Using
                ' block close and dispose it again.
                Dim reader As SQLiteDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)

                While reader.Read()
                    RowNovi = Me.mTablica.NewRow

                    ' Fields are copied by ordinal, so the nine query columns must line up with
                    ' mTablica's column order and types.
                    For i As Integer = 0 To reader.FieldCount - 1
                        RowNovi(i) = reader.Item(i)
                    Next

                    ' Cijena is recomputed as net total per unit, rounded to 2 decimals. Example:
                    ' Ukupno 30.00 over Kolicina 4 gives 7.50. A zero quantity keeps the averaged
                    ' price read from the query.
                    If CDec(RowNovi("Kolicina")) <> 0 Then
                        RowNovi("Cijena") = Math.Round(CDec(RowNovi("Ukupno")) / CDec(RowNovi("Kolicina")), 2)
                    End If

                    Me.mTablica.Rows.Add(RowNovi)
                End While

                reader.Close()
                reader = Nothing

            Catch ex As System.Exception
                MsgBox(ex.Message)
            Finally
                dc.Close()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Stores the report options in shared fields, rebuilds the "dokumenti" and "artikli" tables,
    ''' then fills them. m_opcija_nabavna_cijena limits which purchase invoices feed the average
    ''' purchase price: 1 uses the report date range, 2 uses the calendar year of m_datum_od, and
    ''' any other value applies no date limit. m_razvrstaj keeps rows per document; otherwise they
    ''' are merged per article code. _Sustav = 1 switches to the retail tables. The return value is
    ''' never set.
    ''' </summary>
    Public Function NabVrijednostProdaje(ByVal m_datum_od As Date, ByVal m_datum_do As Date, ByVal m_sustav As Integer, _
                                         ByVal m_vrsta_dokumenta As Integer, ByVal m_opcija_nabavna_cijena As Integer, _
                                         ByVal m_ukljuci_porez_nabava As Boolean, ByVal m_razvrstaj As Boolean) As Byte
        _DatumOd = m_datum_od
        _datumDo = m_datum_do
        _Sustav = m_sustav
        _VrstaDokumenta = m_vrsta_dokumenta
        _OpcijaNabavnaCijena = m_opcija_nabavna_cijena
        _UkljuciPorez = m_ukljuci_porez_nabava
        _Razvrstaj = m_razvrstaj

        InicijalizirajNabVrijednostProdaje()
        PopuniNabVrijednostProdaje()
    End Function

    ''' <summary>
    ''' The fill copies five header fields into "dokumenti" and six fields into the first six
    ''' columns of "artikli" (IDDokument through Cijena), so column order here is part of the
    ''' contract with PopuniNabVrijednostProdaje.
    ''' </summary>
    Private Function InicijalizirajNabVrijednostProdaje() As Byte
        mTablica = New DataTable("dokumenti")

        With mTablica.Columns
            .Add("ID", GetType(System.Int32))
            .Add("Datum", GetType(System.DateTime))
            .Add("Broj", GetType(System.Int32))
            .Add("Kupac", GetType(System.String))
            .Add("BrojFiskalizacija", GetType(System.String))
        End With

        mTablicaArtikli = New DataTable("artikli")
        With mTablicaArtikli.Columns
            .Add("IDDokument", GetType(System.Int32))
            .Add("Sifra", GetType(System.String))
            .Add("Naziv", GetType(System.String))
            .Add("Kataloski", GetType(System.String))
            .Add("Kolicina", GetType(System.Decimal))
            .Add("Cijena", GetType(System.Decimal))
            .Add("rbr", GetType(System.Int32))
            ' Ukupno is a read-only expression column that recalculates whenever Cijena or
            ' Kolicina changes, including when Kolicina is accumulated later. Example: Kolicina 3
            ' and Cijena 12.50 give 37.50.
            .Add("Ukupno", GetType(System.Decimal), "Cijena * Kolicina")

            ' rbr is not among the reader fields, so rows are numbered 1, 2, 3… in the order they
            ' are added.
            .Item("rbr").AutoIncrement = True
            .Item("rbr").AutoIncrementSeed = 1
        End With
    End Function
    ''' <summary>
    ''' Fills the document headers (only when sorting per document) and the article lines, with each
    ''' article line carrying its average purchase price. Both commands share one SQLiteCommand and
    ''' its two date parameters.
    ''' </summary>
    Private Function PopuniNabVrijednostProdaje() As Byte
        Using dc As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                If mTablica IsNot Nothing Then
                    mTablica.Rows.Clear()
                End If

                If mTablicaArtikli IsNot Nothing Then
                    mTablicaArtikli.Rows.Clear()
                End If

                If mTablicaArtikli1 IsNot Nothing Then
                    mTablicaArtikli1.Rows.Clear()
                End If

                dc.Open()

                Dim cmd As New SQLiteCommand(String.Empty, dc)
                Dim reader1 As SQLiteDataReader = Nothing
                Dim RowNovi As Data.DataRow = Nothing

                Dim dbrowsSelected() As DataRow

                ' NabavnaCijena is a correlated subquery template; OVDJE_IDE_ID_ARTIKAL is
                ' replaced later by the article column of each UNION part. Only purchase invoices
                ' with storno = 0 are averaged.
                Dim NabavnaCijena As String = String.Empty
                If _UkljuciPorez Then
                    ' With tax included, the per-unit purchase tax is added to each price before
                    ' averaging. Example: NabCijena 10, PorezNabava 5 and Kolicina 2 give 12.50. A
                    ' zero Kolicina makes the division NULL in SQLite, and AVG skips NULL values.
                    NabavnaCijena = "IFNULL((Select AVG(NabCijena + (PorezNabava / Kolicina)) FROM UFaktureArtikli T10 LEFT OUTER JOIN UFakture T11 On T10.IDUFaktura = T11.ID WHERE T10.IDArtikal = OVDJE_IDE_ID_ARTIKAL And T11.storno = 0 "
                Else
                    NabavnaCijena = "IFNULL((Select AVG(NabCijena) FROM UFaktureArtikli T10 LEFT OUTER JOIN UFakture T11 On T10.IDUFaktura = T11.ID WHERE T10.IDArtikal = OVDJE_IDE_ID_ARTIKAL And T11.storno = 0 "
                End If

                ' Case 3 appends nothing and behaves like any unlisted value: every non-cancelled
                ' purchase invoice counts. Case 2 compares only the year of each purchase invoice
                ' with the year of @DatumOd.
                Select Case _OpcijaNabavnaCijena
                    Case 1
                        NabavnaCijena += "And T11.Datum BETWEEN @DatumOd And @DatumDo"
                    Case 2
                        NabavnaCijena += "And strftime('%Y',T11.Datum) = strftime('%Y',@DatumOd)"
                    Case 3
                End Select
                ' Closes the subquery and defaults to 0, so an article with no matching purchases
                ' gets purchase price 0.
                NabavnaCijena += "),0)"

                ' The parameters are added once and serve both the header query and the line query
                ' below.
                With cmd.Parameters
                    .AddWithValue("@DatumOd", _DatumOd)
                    .AddWithValue("@DatumDo", _datumDo)
                End With

                ' Header rows are loaded only for the per-document layout, and only for documents
                ' that have at least one line with artikal > 0.
                If _Razvrstaj = True Then
                    If _VrstaDokumenta = 0 Then
                        ' The fiscal number is built as BrojRacun/PoslovnaJedinica/NaplatniUredjaj
                        ' from the FiskalizacijaRacuni row whose VrstaRacun equals _Sustav.
                        cmd.CommandText = "SELECT Fakture.ID, Datum, Broj, Partneri.Naziv,(SELECT BrojRacun || '/' ||  PoslovnaJedinica || '/' || NaplatniUredjaj FROM FiskalizacijaRacuni WHERE IDRacun = Fakture.ID AND VrstaRacun = " & _Sustav.ToString & ") FROM Fakture LEFT OUTER JOIN Partneri ON Partner = Partneri.ID WHERE Datum BETWEEN @DatumOd AND @DatumDo AND (SELECT COUNT(*) FROM FakturaArtikli WHERE IDFaktura = Fakture.ID AND artikal >0)>0 ORDER BY Datum"

                        If _Sustav = 1 Then
                            ' Only names preceded by a space are renamed. That covers FROM clauses
                            ' and qualified references such as " Fakture.ID", while " Fakture"
                            ' cannot match " FakturaArtikli" because the names differ in their
                            ' last letter.
                            cmd.CommandText = cmd.CommandText.Replace(" Fakture", " FaktureMalo")
                            cmd.CommandText = cmd.CommandText.Replace(" FakturaArtikli", " FakturaArtikliMalo")
                        End If
                    Else
                        ' Delivery notes have no fiscal record, so NULL fills the
                        ' BrojFiskalizacija position.
                        cmd.CommandText = "SELECT Dostavnice.ID, Datum, Broj, Partneri.Naziv,NULL FROM Dostavnice LEFT OUTER JOIN Partneri ON Partner = Partneri.ID  WHERE Datum BETWEEN @DatumOd AND @DatumDo AND  (SELECT COUNT(*) FROM DostavnicaArtikli WHERE IDDostavnica= Dostavnice.ID AND artikal >0)>0 ORDER BY Datum"

                        If _Sustav = 1 Then
                            cmd.CommandText = cmd.CommandText.Replace(" Dostavnice", " DostavniceMalo")
                            cmd.CommandText = cmd.CommandText.Replace(" DostavnicaArtikli", " DostavnicaMaloArtikli")
                        End If
                    End If

                    ' The header reader is closed before the line query runs, because the command
                    ' is reused with new text.
                    reader1 = cmd.ExecuteReader()

                    Dim rdrPostojeci As SQLiteDataReader = reader1

                    While rdrPostojeci.Read()
                        RowNovi = mTablica.NewRow

                        For i As Integer = 0 To rdrPostojeci.FieldCount - 1
                            RowNovi.Item(i) = rdrPostojeci.Item(i)
                        Next

                        mTablica.Rows.Add(RowNovi)
                    End While

                    rdrPostojeci.Close()
                    rdrPostojeci = Nothing

                End If

                If _VrstaDokumenta = 0 Then
                    ' The first UNION part sums plain articles (artikal = 1) per invoice and code.
                    ' The second part expands composite lines (artikal = 2) through
                    ' FakturaNormativ into their component articles, with quantity equal to sold
                    ' quantity times component quantity. Example: 3 sold of an item holding 2
                    ' units of a component gives 6. The same code can therefore appear in two rows
                    ' for one invoice.
                    cmd.CommandText = "SELECT IDFaktura, T2.Sifra, T2.Naziv, T2.Kataloski,SUM(T1.Kolicina), " & NabavnaCijena.Replace("OVDJE_IDE_ID_ARTIKAL", "T1.IDArtikal ") & " FROM FakturaArtikli T1 INNER JOIN Artikli T2 ON T1.IDArtikal = T2.ID LEFT OUTER JOIN Fakture T3 ON IDFaktura = T3.ID  WHERE T3.Datum BETWEEN @DatumOd AND @DatumDo AND T1.artikal = 1 GROUP BY IDFaktura, T2.Sifra, T2.Naziv, T2.Kataloski UNION SELECT T1.IDFaktura, T2.Sifra, T2.Naziv, T2.Kataloski,SUM(T1.Kolicina * T4.Kolicina), " & NabavnaCijena.Replace("OVDJE_IDE_ID_ARTIKAL", "T4.IDArtikal ") & " FROM FakturaArtikli T1 INNER JOIN FakturaNormativ T4 ON T1.ID = T4.IDFakturaArtikli INNER JOIN Artikli T2 ON T4.IDArtikal = T2.ID LEFT OUTER JOIN Fakture T3 ON T1.IDFaktura = T3.ID  WHERE T3.Datum BETWEEN @DatumOd AND @DatumDo AND T1.artikal =2 GROUP BY T1.IDFaktura, T2.Sifra, T2.Naziv, T2.Kataloski  ORDER BY T1.IDFaktura, T2.Naziv"

                    If _Sustav = 1 Then
                        cmd.CommandText = cmd.CommandText.Replace(" Fakture", " FaktureMalo")
                        cmd.CommandText = cmd.CommandText.Replace(" FakturaArtikli", " FakturaArtikliMalo")
                        cmd.CommandText = cmd.CommandText.Replace(" FakturaNormativ", " FakturaMaloNormativ")
                    End If
                Else
                    cmd.CommandText = "SELECT IDDostavnica, T2.Sifra, T2.Naziv, T2.Kataloski,SUM(T1.Kolicina), " & NabavnaCijena.Replace("OVDJE_IDE_ID_ARTIKAL", "T1.IDArtikal ") & " FROM DostavnicaArtikli T1 INNER JOIN Artikli T2 ON T1.IDArtikal = T2.ID LEFT OUTER JOIN Dostavnice T3 ON IDDostavnica = T3.ID  WHERE T3.Datum BETWEEN @DatumOd AND @DatumDo AND T1.artikal = 1 GROUP BY IDDostavnica, T2.Sifra, T2.Naziv, T2.Kataloski UNION SELECT T1.IDDostavnica, T2.Sifra, T2.Naziv, T2.Kataloski,SUM(T1.Kolicina * T4.Kolicina), " & NabavnaCijena.Replace("OVDJE_IDE_ID_ARTIKAL", "T4.IDArtikal ") & " FROM DostavnicaArtikli T1 INNER JOIN DostavnicaNormativ T4 ON T1.ID = T4.IDDostavnicaArtikli INNER JOIN Artikli T2 ON T4.IDArtikal = T2.ID LEFT OUTER JOIN Dostavnice T3 ON T1.IDDostavnica = T3.ID  WHERE T3.Datum BETWEEN @DatumOd AND @DatumDo AND T1.artikal =2 GROUP BY T1.IDDostavnica, T2.Sifra, T2.Naziv, T2.Kataloski  ORDER BY T1.IDDostavnica, T2.Naziv"

                    If _Sustav = 1 Then
                        cmd.CommandText = cmd.CommandText.Replace(" Dostavnice", " DostavniceMalo")
                        cmd.CommandText = cmd.CommandText.Replace(" DostavnicaArtikli", " DostavnicaMaloArtikli")
                        cmd.CommandText = cmd.CommandText.Replace(" DostavnicaNormativ", " DostavnicaMaloNormativ")
                    End If
                End If

                reader1 = cmd.ExecuteReader

                ' For the per-document layout, each result row becomes its own article row.
                ' Otherwise, rows are merged per article code across all documents.
                If _Razvrstaj = True Then
                    Dim rdrPostojeci As SQLiteDataReader = reader1

                    While rdrPostojeci.Read()
                        RowNovi = mTablicaArtikli.NewRow

                        For i As Integer = 0 To rdrPostojeci.FieldCount - 1
                            RowNovi.Item(i) = rdrPostojeci.Item(i)
                        Next

                        mTablicaArtikli.Rows.Add(RowNovi)
                    End While

                    rdrPostojeci.Close()
                    rdrPostojeci = Nothing
                Else
                    Dim rdrPostojeci As SQLiteDataReader = reader1

                    While rdrPostojeci.Read()

                        ' Single quotes in the code are doubled so the value stays a valid
                        ' DataTable filter literal. Example: O'K becomes 'O''K'.
                        dbrowsSelected = Me.mTablicaArtikli.Select("Sifra ='" & rdrPostojeci.Item(1).ToString.Replace("'", "''") & "'")

                        ' On a match, only Kolicina is accumulated. Cijena and IDDokument stay
                        ' from the first row, and Ukupno recomputes from them. Example: quantities
                        ' 2 and 5 at a first price of 4.00 give Kolicina 7 and Ukupno 28.00.
                        If dbrowsSelected.Length = 1 Then

                            RowNovi = dbrowsSelected(0)
                            RowNovi("Kolicina") = CDec(RowNovi("Kolicina")) + CDec(rdrPostojeci.Item(4))

                        Else
                            RowNovi = Me.mTablicaArtikli.NewRow

                            For i As Integer = 0 To rdrPostojeci.FieldCount - 1
                                RowNovi(i) = rdrPostojeci.Item(i)
                            Next

                            Me.mTablicaArtikli.Rows.Add(RowNovi)
                        End If
                    End While

                    rdrPostojeci.Close()
                    rdrPostojeci = Nothing
                End If

            Catch ex As System.Exception
                MsgBox(ex.Message)
            Finally
                dc.Close()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Selects the wholesale tables (_Sustav = 0) or the retail tables (_Sustav = 1), then rebuilds
    ''' and fills the per-invoice purchase value table. The return value is never set.
    ''' </summary>
    Public Function NabVrijednostIzlazRacuni(ByVal DatumOd As Date, ByVal datumDo As Date, _
                                              ByVal _Veleprodaja As Boolean) As Byte
        _datumDo = datumDo
        _DatumOd = DatumOd
        If _Veleprodaja = True Then
            _Sustav = 0
        Else
            _Sustav = 1
        End If

        InicijalizirajNabVrijednostIzlazRacuni()
        PopuniNabVrijednostIzlazRacuni()
    End Function

    ''' <summary>
    ''' The first seven columns receive query values unchanged, and the numeric columns after them
    ''' are rounded during the fill. Marza is computed as Ukupno minus NabavnaVrijednost. Example:
    ''' 150.00 minus 110.00 gives 40.00.
    ''' </summary>
    Private Function InicijalizirajNabVrijednostIzlazRacuni() As Byte
        mTablica = New DataTable("Racuni")
        With mTablica.Columns
            .Add("ID", GetType(System.Int32))
            .Add("Datum", GetType(System.DateTime))
            .Add("DatumValute", GetType(System.DateTime))
            .Add("Broj", GetType(System.Int32))
            .Add("Kupac", GetType(System.String))
            .Add("Storno", GetType(System.Int32))
            .Add("StornoREF", GetType(System.Int32))
            .Add("NabavnaVrijednost", GetType(System.Decimal))
            .Add("Iznos", GetType(System.Decimal))
            .Add("Popust", GetType(System.Decimal))
            .Add("Ukupno", GetType(System.Decimal))
            .Add("Porez", GetType(System.Decimal))
            .Add("Sveukupno", GetType(System.Decimal))
            .Add("Marza", GetType(System.Decimal), "Ukupno - NabavnaVrijednost")

        End With
    End Function
    ''' <summary>
    ''' Loads one row per non-cancelled invoice in the date range that has at least one line with
    ''' artikal &gt; 0. It then runs a pass over rows whose NabavnaVrijednost is null.
    ''' </summary>
    Private Function PopuniNabVrijednostIzlazRacuni() As Byte
        Using dc As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                If mTablica IsNot Nothing Then
                    mTablica.Rows.Clear()
                End If

                If mTablicaArtikli IsNot Nothing Then
                    mTablicaArtikli.Rows.Clear()
                End If

                If mTablicaArtikli1 IsNot Nothing Then
                    mTablicaArtikli1.Rows.Clear()
                End If

                dc.Open()

                Dim cmd As New SQLiteCommand(String.Empty, dc)
                Dim RowNovi As Data.DataRow = Nothing
                Dim dbrowsSelected() As DataRow

                ' DatumValute is Datum plus Odgoda days. For a plain line, NabavnaVrijednost uses
                ' CijenaNabava when it is non-zero; otherwise it uses the latest purchase price on
                ' or before the invoice date, then Artikli.NabCijena, then 0. That price is
                ' multiplied by Kolicina. Components of composite lines are priced the same way,
                ' without CijenaNabava, and multiplied by line quantity times component quantity.
                ' Popust is Rabat times the absolute quantity plus Skonto.
                cmd.CommandText = "SELECT Fakture.ID, Datum, " & _
                "DATE(Datum, '+' ||Odgoda||' day' ), " & _
                "Broj, Naziv, storno, StornoREF, " & _
                "ifnull((SELECT SUM(case when CijenaNabava= 0 then IFNULL(ifnull((select UFaktureArtikli.NabCijena FROM UFaktureArtikli INNER JOIN UFakture ON UFaktureArtikli.IDUFaktura= UFakture.ID where UFaktureArtikli.IDArtikal = FakturaArtikli.IDArtikal AND UFakture.Datum <= Fakture.Datum  order by UFakture.Datum DESC LIMIT 1) ,(select NabCijena FROM Artikli WHERE ID = FakturaArtikli.IDArtikal)),0)   ELSE CijenaNabava END * Kolicina) FROM FakturaArtikli WHERE IDFaktura = Fakture.ID AND artikal = 1),0) + " & _
                "ifnull((SELECT SUM(IFNULL(ifnull((select UFaktureArtikli.NabCijena FROM UFaktureArtikli INNER JOIN UFakture ON UFaktureArtikli.IDUFaktura= UFakture.ID where UFaktureArtikli.IDArtikal = t2.IDArtikal AND UFakture.Datum <= Fakture.Datum  order by UFakture.Datum DESC LIMIT 1) ,(select NabCijena FROM Artikli WHERE ID = t2.IDArtikal)),0) *(t1.kolicina * t2.Kolicina)) FROM FakturaArtikli t1 inner join FakturaNormativ t2 on t1.ID =t2.IDFakturaArtikli  WHERE t1.IDFaktura = Fakture.ID AND t1.artikal = 2 AND t2.artikal=1),0), " & _
                " IFNULL((SELECT SUM(NabCijena * Kolicina) FROM FakturaArtikli WHERE IDFaktura = Fakture.ID AND artikal = 1),0)  + " & _
                "ifnull((SELECT SUM( " & _
                "(select Cijena FROM Artikli WHERE ID = t2.IDArtikal) * (t1.kolicina * t2.Kolicina)) FROM FakturaArtikli t1 inner join FakturaNormativ t2 " & _
                "on t1.ID =t2.IDFakturaArtikli  WHERE t1.IDFaktura = Fakture.ID AND t1.artikal = 2 AND t2.artikal=1),0)," & _
                "(SELECT SUM((Rabat * ABS(Kolicina)) + Skonto) FROM FakturaArtikli WHERE IDFaktura = Fakture.ID AND artikal >0), " & _
                "(SELECT SUM(Ukupno - PorezIznos) FROM FakturaArtikli WHERE IDFaktura = Fakture.ID AND artikal >0), " & _
                "(SELECT SUM(PorezIznos) FROM FakturaArtikli WHERE IDFaktura = Fakture.ID AND artikal >0), " & _
                "(SELECT SUM(Ukupno) FROM FakturaArtikli WHERE IDFaktura = Fakture.ID AND artikal>0)  " & _
                "FROM Fakture LEFT OUTER JOIN Partneri ON Fakture.Partner = Partneri.ID WHERE Datum BETWEEN @DatumOd AND @DatumDo AND (SELECT COUNT(*) FROM FakturaArtikli WHERE IDFaktura = Fakture.ID AND artikal >0) > 0 AND storno = 0"

                ' The leading space keeps " UFakture" and " UFaktureArtikli" from being renamed,
                ' since neither contains " Fakture". FakturaNormativ has no space before it, so
                ' every occurrence is renamed.
                If _Sustav = 1 Then
                    cmd.CommandText = cmd.CommandText.Replace(" Fakture", " FaktureMalo")
                    cmd.CommandText = cmd.CommandText.Replace(" FakturaArtikli", " FakturaArtikliMalo")
                    cmd.CommandText = cmd.CommandText.Replace("FakturaNormativ", "FakturaMaloNormativ")
                End If


                cmd.Parameters.AddWithValue("@DatumOd", _DatumOd)
                cmd.Parameters.AddWithValue("@DatumDo", _datumDo)

                Dim reader As SQLiteDataReader = cmd.ExecuteReader()

                While reader.Read()
                    RowNovi = Me.mTablica.NewRow

                    For i As Integer = 0 To reader.FieldCount - 1
                        ' Fields from the eighth onward are rounded to FakturaCijenaDecimala
                        ' places using the configured midpoint mode. A NULL value has an empty
                        ' string form, so it is skipped and the column stays null.
                        If i < 7 Then
                            RowNovi(i) = reader.Item(i)
                        Else
                            If reader.Item(i).ToString.Length > 0 Then
                                RowNovi(i) = Math.Round(CDec(reader.Item(i)), CInt(bOpcijeTvrtka.FakturaCijenaDecimala), bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            End If
                        End If
                    Next

                    Me.mTablica.Rows.Add(RowNovi)
                End While

                reader.Close()

                ' For each row with no purchase value that has a StornoREF, the referenced row's
                ' NabavnaVrijednost, Iznos and Popust are copied with their signs flipped.
                ' Example: 200.00 becomes -200.00. The lookup only sees rows already loaded by the
                ' query above.
                Dim dbrowsNvNull() As DataRow = Me.mTablica.Select("NabavnaVrijednost IS NULL")

                For i As Integer = 0 To dbrowsNvNull.Length - 1
                    If dbrowsNvNull(i)("StornoREF").ToString.Length > 0 Then
                        dbrowsSelected = Me.mTablica.Select("ID = " & dbrowsNvNull(i)("StornoREF").ToString)

                        If dbrowsSelected.Length = 1 Then
                            dbrowsNvNull(i)("NabavnaVrijednost") = 0 - CDec(dbrowsSelected(0)("NabavnaVrijednost"))
                            dbrowsNvNull(i)("Iznos") = 0 - CDec(dbrowsSelected(0)("Iznos"))
                            dbrowsNvNull(i)("Popust") = 0 - CDec(dbrowsSelected(0)("Popust"))
                        End If
                    End If
                Next
                reader = Nothing

            Catch ex As System.Exception
                MsgBox(ex.Message)
            Finally
                dc.Close()
            End Try
        End Using
    End Function


    ''' <summary>
    ''' Stores the selected statement IDs, rebuilds the "Izvodi" and "Zapisi" tables, and fills
    ''' them. The return value is never set.
    ''' </summary>
    Public Function IzvodiBanaka(ByVal indexi() As Integer) As Byte
        mIndexi = indexi

        InicijalizirajIzvodiBanaka()
        PopuniIzvodiBanaka()
    End Function

    ''' <summary>
    ''' The fill copies nine fields into Izvodi and ten into Zapisi by position. DatumIzvadkaGodina
    ''' and PartnerGenerirano are set afterwards from the other columns.
    ''' </summary>
    Private Function InicijalizirajIzvodiBanaka() As Byte
        mTablica = New DataTable("Izvodi")
        With mTablica.Columns
            .Add("ID", GetType(System.Int32))
            .Add("RedniBroj", GetType(System.Int32))
            .Add("DatumUnosa", GetType(System.DateTime))
            .Add("DatumIzvadka", GetType(System.DateTime))
            .Add("PocetnoStanje", GetType(System.Decimal))
            .Add("ZavrsnoStanje", GetType(System.Decimal))
            .Add("BrojRacun", GetType(System.String))
            .Add("UkupnoUplata", GetType(System.Decimal))
            .Add("UkupnoIsplata", GetType(System.Decimal))
            .Add("DatumIzvadkaGodina", GetType(System.Int32))
        End With

        mTablicaArtikli = New DataTable("Zapisi")
        With mTablicaArtikli.Columns
            .Add("IDIzvod", GetType(System.Int32))
            .Add("PartnerRacun", GetType(System.String))
            .Add("PartnerNaziv", GetType(System.String))
            .Add("BrojZaduzenje", GetType(System.String))
            .Add("BrojOdobrenje", GetType(System.String))
            .Add("Opis", GetType(System.String))
            .Add("Isplata", GetType(System.Decimal))
            .Add("Uplata", GetType(System.Decimal))
            .Add("DatumValute", GetType(System.DateTime))
            .Add("rbr", GetType(System.Int32))
            .Add("PartnerGenerirano", GetType(System.String))

        End With
    End Function
    ''' <summary>
    ''' Loads the selected bank statements ordered by RedniBroj, then their entries from both entry
    ''' tables, using one ID filter for both queries.
    ''' </summary>
    Private Function PopuniIzvodiBanaka() As Byte
        Dim prvo As Boolean
        Using dc As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                If mTablica IsNot Nothing Then
                    mTablica.Rows.Clear()
                End If

                If mTablicaArtikli IsNot Nothing Then
                    mTablicaArtikli.Rows.Clear()
                End If

                If mTablicaArtikli1 IsNot Nothing Then
                    mTablicaArtikli1.Rows.Clear()
                End If

                dc.Open()

                Dim cmd As New SQLiteCommand(String.Empty, dc)
                Dim RowNovi As Data.DataRow = Nothing

                ' prvo starts False, so the first ID is written without a comma. Example: IDs 4, 9
                ' and 12 give " WHERE ID IN (4,9,12) ". An empty or Nothing array gives "IN () ",
                ' which SQLite accepts and which matches no rows.
                Dim uvjet As String = " WHERE ID IN ("
                Dim cmdText As String

                If mIndexi IsNot Nothing Then
                    For i = 0 To mIndexi.Length - 1
                        If prvo Then
                            uvjet = uvjet + "," + mIndexi(i).ToString()
                        Else
                            uvjet = uvjet + mIndexi(i).ToString()
                            prvo = True
                        End If
                    Next
                End If

                uvjet = uvjet + ") "

                cmdText = "SELECT ID, RedniBroj, DatumUnosa, DatumIzvadka, PocetnoStanje, ZavrsnoStanje, BrojRacun, UkupnoUplata, UkupnoIsplata FROM BankaIzvodi " + uvjet + " ORDER BY RedniBroj"

                cmd.CommandText = cmdText

                Dim reader1 As SQLiteDataReader = cmd.ExecuteReader()

                While reader1.Read()
                    RowNovi = mTablica.NewRow

                    For i As Integer = 0 To reader1.FieldCount - 1
                        RowNovi.Item(i) = reader1.Item(i)
                    Next
                    ' The year is taken from the statement date. A null DatumIzvadka makes CDate
                    ' throw, which ends the fill through the Catch.
                    RowNovi("DatumIzvadkaGodina") = CDate(RowNovi("DatumIzvadka")).Year

                    mTablica.Rows.Add(RowNovi)
                End While

                reader1.Close()
                reader1 = Nothing

                ' Only the column name contains "ID", so the replacement turns the filter into "
                ' WHERE IDIzvod IN (…) ". The newer table's PozivPlatitelj and PozivPrimatelj fill
                ' the BrojZaduzenje and BrojOdobrenje positions. UNION drops rows that are
                ' identical across the two tables, and no ORDER BY is given.
                uvjet = uvjet.Replace("ID", "IDIzvod")
                cmdText = "  SELECT IDIzvod, PartnerRacun, PartnerNaziv, BrojZaduzenje, BrojOdobrenje, Opis, Isplata, Uplata, DatumValute, rbr FROM [banke_izvodi_prometi] " + uvjet + " UNION SELECT IDIzvod, PartnerRacun, PartnerNaziv, PozivPlatitelj, PozivPrimatelj, Opis, Isplata, Uplata, DatumValute, rbr FROM [banke_izvodi_prometi_novi] " + uvjet

                cmd.CommandText = cmdText

                Dim reader2 As SQLiteDataReader = cmd.ExecuteReader()

                While reader2.Read()
                    RowNovi = mTablicaArtikli.NewRow

                    For i As Integer = 0 To reader2.FieldCount - 1
                        RowNovi.Item(i) = reader2.Item(i)
                    Next
                    ' PartnerGenerirano puts the partner name and account on two lines in one text
                    ' field.
                    RowNovi("PartnerGenerirano") = RowNovi("PartnerNaziv").ToString + vbCrLf + RowNovi("PartnerRacun").ToString

                    mTablicaArtikli.Rows.Add(RowNovi)
                End While

                reader2.Close()
                reader2 = Nothing
            Catch ex As System.Exception
                MsgBox(ex.Message)
            Finally
                dc.Close()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Stores the selected IDs and rebuilds the norm tables before filling them. The return value
    ''' is never set.
    ''' </summary>
    Public Function Normativi(ByVal indexi() As Integer) As Byte
        mIndexi = indexi

        InicijalizirajNormativi()
        PopuniNormativi()
    End Function

    ''' <summary>
    ''' In Normativi, rbr numbers rows from 1 as they are added. In NormativiArtikli, rbr has no
    ''' auto-increment, so its value must be supplied with each row.
    ''' </summary>
    Private Function InicijalizirajNormativi() As Byte
        _TablicaNormativi = New DataTable("Normativi")
        With _TablicaNormativi.Columns
            .Add("ID", GetType(System.Int32))
            .Add("Naziv", GetType(System.String))
            .Add("Sifra", GetType(System.String))
            .Add("Mjera", GetType(System.String))
            .Add("Porez", GetType(System.String))
            .Add("Cijena", GetType(System.Decimal))
            .Add("rbr", GetType(System.Int32))

            .Item("rbr").AutoIncrement = True
            .Item("rbr").AutoIncrementSeed = 1
        End With



        _TablicaNormativiArtikli = New DataTable("NormativiArtikli")
        With _TablicaNormativiArtikli.Columns
            .Add("IDNormativ", GetType(System.Int32))
            .Add("Sifra", GetType(System.String))
            .Add("Naziv", GetType(System.String))
            .Add("Mjera", GetType(System.String))
            .Add("Kolicina", GetType(System.Decimal))
            .Add("rbr", GetType(System.Int32))
        End With

    End Function

End Class
