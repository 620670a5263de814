' Builds in-memory DataTables for printing. For advance invoices it fills a header table
' (mTablica), an item table (mTablicaArtikli) and a tax table (mTablicaArtikli1) from SQLite,
' optionally converted out of the base currency. For cargo delivery notes it fills one flat table
' in mTablicaArtikli. Each public entry stores its arguments in shared class fields such as
' mIndexi and _Sustav and then calls the private builders, which read those fields. Errors in the
' loaders are shown in a message box, and the tables keep whatever rows were already added. Option
' Compare Text makes string comparisons such as the Prolazna and artikal checks case-insensitive.
Option Compare Text

Partial Public Class Printanje

    Implements IDisposable

#Region "Definicije"

#End Region

#Region "Deklaracije"


#End Region


#Region "Avansni Račun"

    ''' <summary>
    ''' Entry point for advance-invoice printing. It stores the ids and print flags in class fields,
    ''' then recreates the three tables and fills them in that order, because the filler adds rows
    ''' to existing tables by column position. JeExcel is only stored here. Passing
    ''' m_je_fisklaizacija = True suppresses currency conversion in the same way that
    ''' IspisOsnovnaValuta = True does.
    ''' </summary>
    Public Function AvansniRacuni(ByVal IspisOsnovnaValuta As Boolean, ByVal IspisOsnovniJezik As Boolean, ByVal indexi() As Integer, Optional ByVal JeExcel As Boolean = False, Optional ByVal m_je_fisklaizacija As Boolean = False) As Byte
        mIndexi = indexi
        _JeExcel = JeExcel
        _IspisUOsnovnojValuti = IspisOsnovnaValuta
        _IspisUOsnovnomJeziku = IspisOsnovniJezik
        _je_fiskalizacija = m_je_fisklaizacija

        InicijalizirajAvansniRacuni()
        ' Inside PopuniAvansniRacuni the parameter of the same name shadows the field, so both
        ' hold the value set just above.
        PopuniAvansniRacuni(_IspisUOsnovnojValuti)

    End Function

    ''' <summary>
    ''' Recreates all three tables on every call, discarding earlier rows. Column order matters
    ''' because the filler copies query fields into these tables by position, not by name.
    ''' </summary>
    Private Function InicijalizirajAvansniRacuni() As Byte

        Dim cols As DataColumnCollection

        mTablica = New DataTable() ' printanje racuni
        With mTablica
            cols = .Columns
            cols.Clear()
            ' Positions must match the header query's SELECT list one to one. The query returns 43
            ' fields for the first 43 columns, and the last column, ImaSlike, is only set later
            ' when an item picture is found.
            cols.Add("ID", Type.GetType("System.Int32"))
            cols.Add("Broj", Type.GetType("System.Int32")) '1
            cols.Add("Datum", Type.GetType("System.DateTime"))
            cols.Add("Partner", Type.GetType("System.String")) '3
            cols.Add("Adresa", Type.GetType("System.String"))
            cols.Add("Mjesto", Type.GetType("System.String"))
            cols.Add("Maticni", Type.GetType("System.String"))
            cols.Add("OIB", Type.GetType("System.String"))
            ' Iznos, PDV and Ukupno receive the invoice's T1.Ukupno, T1.Porez and T1.Sveukupno.
            ' They are the only header amounts converted for foreign-currency printing.
            cols.Add("Iznos", Type.GetType("System.Decimal")) '8
            cols.Add("PDV", Type.GetType("System.Decimal"))
            cols.Add("Ukupno", Type.GetType("System.Decimal"))
            cols.Add("Odgoda", Type.GetType("System.Int32"))
            cols.Add("BrojDodatno", Type.GetType("System.String")) '12
            cols.Add("Komentar", Type.GetType("System.String"))
            cols.Add("Storno", Type.GetType("System.Int32")) '14
            cols.Add("Rabat", Type.GetType("System.Decimal")) '15
            cols.Add("IznosPlusRabat", Type.GetType("System.Decimal")) '16
            cols.Add("IspisJezik", Type.GetType("System.Int32")) '17
            cols.Add("IDValuta", Type.GetType("System.Int32"))
            cols.Add("TecajJedinica", Type.GetType("System.Decimal"))
            cols.Add("Tecaj", Type.GetType("System.Decimal"))
            cols.Add("NacinPlacanja", Type.GetType("System.String"))
            cols.Add("Dostavnice", Type.GetType("System.Int32"))
            cols.Add("IDPartner", Type.GetType("System.Int32"))
            cols.Add("Dodatno", Type.GetType("System.String"))
            cols.Add("DatumIsporuke", Type.GetType("System.DateTime"))
            cols.Add("Drzava", Type.GetType("System.String"))
            cols.Add("Izradio", Type.GetType("System.String"))
            cols.Add("Model", Type.GetType("System.String"))
            cols.Add("PozivBroj", Type.GetType("System.String"))
            cols.Add("Popust", Type.GetType("System.Decimal"))
            cols.Add("Prolazna", Type.GetType("System.Int32"))
            cols.Add("FiskalniBroj", Type.GetType("System.String"))
            cols.Add("JIR", Type.GetType("System.String"))
            cols.Add("ZK", Type.GetType("System.String"))
            cols.Add("IDOperater", Type.GetType("System.Int32"))
            cols.Add("OIBOperater", Type.GetType("System.String"))
            cols.Add("IDNacinPlacanja", Type.GetType("System.Int32"))
            cols.Add("PorezniBroj", Type.GetType("System.String"))
            cols.Add("Posta", Type.GetType("System.String"))
            cols.Add("StornoRacunBroj", Type.GetType("System.String"))
            cols.Add("StornoRacunDatum", Type.GetType("System.DateTime"))
            cols.Add("ElectronicID", Type.GetType("System.String"))
            cols.Add("ImaSlike", Type.GetType("System.Int32"))
        End With

        mTablicaArtikli = New DataTable() ' Artikli
        With mTablicaArtikli
            cols = .Columns
            cols.Clear()
            ' The first 17 columns, IDFakture through TBP, are filled by position from the item
            ' query. For example, the query's NabCijena lands in Cijena, its Cijena in RabCijena,
            ' CijenaNabava in NabCijena, and the line total minus tax in Iznos. The remaining
            ' columns are set by name or stay empty.
            cols.Add("IDFakture", Type.GetType("System.Int32"))
            cols.Add("Sifra", Type.GetType("System.String"))
            cols.Add("Naziv", Type.GetType("System.String"))
            cols.Add("Mjera", Type.GetType("System.String"))
            cols.Add("Kolicina", Type.GetType("System.Decimal"))
            cols.Add("Cijena", Type.GetType("System.Decimal"))
            cols.Add("RabatPosto", Type.GetType("System.Decimal"))
            cols.Add("RabatIznos", Type.GetType("System.Decimal"))
            cols.Add("Popust", Type.GetType("System.Decimal"))
            cols.Add("PopustPosto", Type.GetType("System.Decimal"))
            cols.Add("RabCijena", Type.GetType("System.Decimal"))
            cols.Add("Iznos", Type.GetType("System.Decimal"))
            cols.Add("rbr", Type.GetType("System.Int32"))
            cols.Add("NabCijena", Type.GetType("System.Decimal"))
            cols.Add("artikal", Type.GetType("System.Int32"))
            cols.Add("IDArtikal", Type.GetType("System.Int32"))
            cols.Add("TBP", Type.GetType("System.Int32"))
            cols.Add("Dodatno", Type.GetType("System.String"))
            cols.Add("MaloprodajnaCijena", Type.GetType("System.Decimal"))
            ' Computed column whose value is RabatIznos * Kolicina and follows those two columns
            ' automatically, so nothing assigns it. For example, RabatIznos 2.50 and Kolicina 4
            ' give 10.00.
            cols.Add("MaloprodajniRabatIznos", Type.GetType("System.Decimal"), "RabatIznos * Kolicina")
            cols.Add("Osnovica", Type.GetType("System.Decimal"))
            cols.Add("ID", Type.GetType("System.Int32"))
            cols.Add("Slika", Type.GetType("System.String"))
            cols.Add("PorezNaziv", Type.GetType("System.String"))
            cols.Add("PorezIznos", Type.GetType("System.Decimal"))
            cols.Add("KPD2025", Type.GetType("System.String"))
        End With

        ' Per-rate tax breakdown. Its five columns take the five fields of the tax query by
        ' position, and IDFakture receives the invoice id.
        mTablicaArtikli1 = New DataTable("Porezi")
        With mTablicaArtikli1
            cols = .Columns
            cols.Add("IDFakture", Type.GetType("System.Int32"))
            cols.Add("IDPorez", Type.GetType("System.Int32"))
            cols.Add("Naziv", Type.GetType("System.String"))
            cols.Add("Osnovica", Type.GetType("System.Decimal"))
            cols.Add("Porez", Type.GetType("System.Decimal"))
        End With

    End Function

    ''' <summary>
    ''' For each id in mIndexi, loads one header row, the items of its offer and its tax rows, all
    ''' on one connection and command. It then post-processes every item for bill-of-materials text
    ''' and pictures. An id with no advance invoice, or with no offer because of the inner join to
    ''' Ponude, adds nothing. The first exception ends the whole run.
    ''' </summary>
    Private Function PopuniAvansniRacuni(ByVal _IspisUOsnovnojValuti As Boolean) As Byte
        Using skladiste_cn As SQLite.SQLiteConnection = New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                ' Removes old rows but keeps the schema built by InicijalizirajAvansniRacuni.
                If mTablica IsNot Nothing Then
                    mTablica.Rows.Clear()
                End If
                If mTablicaArtikli IsNot Nothing Then
                    mTablicaArtikli.Rows.Clear()
                End If
                If mTablicaArtikli1 IsNot Nothing Then
                    mTablicaArtikli1.Rows.Clear()
                End If
                skladiste_cn.Open()
                ' One command serves every query. Its single @ID parameter is added once and
                ' reassigned per invoice, and every statement references it, including the item
                ' query's first field that tags each row with its invoice id.
                Dim sqlCmd As SQLite.SQLiteCommand = New SQLite.SQLiteCommand(String.Empty, skladiste_cn)
                ' This operator is spliced into the item queries to apply Tecaj / Jedinica. It is
                ' set per invoice in the conversion block below and leaves prices as they are
                ' when that block is skipped.
                Dim tecaj_string As String = "/"
                Dim reader As SQLite.SQLiteDataReader = Nothing
                Dim row As DataRow = Nothing
                Dim row_detail As DataRow = Nothing
                sqlCmd.Parameters.Add("@ID", DbType.Int32)
                ' Running line number across all printed invoices, never reset between them. With
                ' two invoices of 3 and 2 items, rbr becomes 0, 1, 2 and then 3, 4.
                Dim ii As Integer
                For i As Integer = 0 To mIndexi.Length - 1
                    ' The CTE keeps only fiscal records with VrstaRacun 2 and formats their number
                    ' as Broj/PoslovnaJedinica/NaplatniUredjaj. It is joined twice: once for this
                    ' invoice, and once under the storno alias for the invoice in StornoREF. The
                    ' storno invoice's fiscal number becomes StornoRacunBroj, or its stored
                    ' Broj/year when it has no fiscal record. OIBOperater falls back to the
                    ' operator's own OIB when no fiscal record exists. The constant 0 and NULL
                    ' fields only hold positions for columns that are filled later or left empty.
                    Dim Sql1 = "
                                            WITH FiskalizacijaRacuniCTE AS (
                                            SELECT IDRacun,
                                                   BrojRacun || '/' || PoslovnaJedinica || '/' || NaplatniUredjaj AS BrojRacun,
                                                   JIR,
                                                   ZK,
                                                   OIBOperater
                                              FROM FiskalizacijaRacuni
                                             WHERE VrstaRacun = 2
                                        )
                                        SELECT T1.ID,
                                               T1.Broj,
                                               T1.Datum,
                                               Partneri.Naziv,
                                               Adresa,
                                               Posta || ' ' || Mjesto AS PMjesto,
                                               MB,
                                               Partneri.OIB,
                                               T1.Ukupno,
                                               T1.Porez,
                                               T1.Sveukupno,
                                               Odgoda,
                                               T1.BrojDodatno,
                                               T1.Komentar,
                                               T1.Storno,
                                               0,
                                               0,
                                               T2.IspisJezik,
                                               T1.IDValuta,
                                               T1.Jedinica,
                                               T1.Tecaj,
                                               NacinPlacanja.Naziv,
                                               0,
                                               Partneri.ID,
                                               Dodatno,
                                               NULL,
                                               Drzava,
                                               ifnull(T1.Izradio, '') AS Izradio,
                                               ifnull(T1.Model, '') AS Model,
                                               ifnull(T1.PozivBroj, '') AS PozivBroj,
                                               NULL,
                                               Prolazna,
                                               FiskalizacijaRacuniCTE.BrojRacun,
                                               FiskalizacijaRacuniCTE.JIR,
                                               FiskalizacijaRacuniCTE.ZK,
                                               T1.IDOperater,
                                               IFNULL(FiskalizacijaRacuniCTE.OIBOperater, (
                                                          SELECT OIB
                                                            FROM Operateri
                                                           WHERE ID = T1.IDOperater
                                                      )
                                               ),
                                               IDNacPlac,
                                               PorezniBroj,
                                               Posta,
                                               IFNULL( 
                                               FiskalizacijaRacuniStornoCTE.BrojRacun
                                                   , (
                                                           SELECT Broj || '/' || strftime('%Y', Datum) 
                                                             FROM AvansRacun
                                                            WHERE ID = T1.StornoREF
                                                       )
                                               ) AS StornoRacunBroj,
                                               (
                                                   SELECT Datum
                                                     FROM AvansRacun
                                                    WHERE ID = T1.StornoREF
                                               )
                                               AS StornoRacunDatum,
                                                (SELECT  ElectronicID FROM ERacuni WHERE ERacuni.IDDokument = T1.ID AND ERacuni.VrstaDokumenta = 3) AS ElectronicID 
                                          FROM AvansRacun T1
                                               INNER JOIN
                                               Ponude T2 ON T1.IDPonuda = T2.ID
                                               LEFT JOIN
                                               FiskalizacijaRacuniCTE ON FiskalizacijaRacuniCTE.IDRacun = T1.ID
                                                LEFT JOIN
                                               FiskalizacijaRacuniCTE FiskalizacijaRacuniStornoCTE ON FiskalizacijaRacuniStornoCTE.IDRacun = T1.StornoREF
                                               LEFT JOIN
                                               Partneri ON T2.Partner = Partneri.ID
                                               LEFT JOIN
                                               NacinPlacanja ON T1.IDNacPlac = NacinPlacanja.ID    
                                            WHERE T1.ID = @ID"
                    sqlCmd.CommandText = Sql1
                    sqlCmd.Parameters(0).Value = mIndexi(i)
                    ' SingleRow yields at most the first row. The reader is closed before the next
                    ' query because the command and connection are reused.
                    reader = sqlCmd.ExecuteReader(CommandBehavior.SingleRow)
                    If reader.Read Then
                        row = mTablica.NewRow
                        For j As Integer = 0 To reader.FieldCount - 1
                            ' Positional copy. Adding or reordering a query field or a mTablica
                            ' column shifts every later value.
                            row(j) = reader(j)
                        Next
                        mTablica.Rows.Add(row)
                        reader.Close()

                        ' Conversion runs only when the invoice has a currency and is printed
                        ' neither for fiscalisation nor in the base currency. The rate is Tecaj /
                        ' TecajJedinica: Tecaj 7.5 per unit 1 gives 7.5, so Iznos 750.00 becomes
                        ' 100.00 when dividing, or 100.00 becomes 750.00 when multiplying, rounded
                        ' to 2 decimals. A zero TecajJedinica or a null Tecaj throws, and the
                        ' outer Catch ends the run.
                        If row("IDValuta").ToString.Length > 0 AndAlso Not _je_fiskalizacija AndAlso Not _IspisUOsnovnojValuti Then
                            ' Sets the direction: divide when this returns False, multiply when it
                            ' returns True. The chosen operator is kept in tecaj_string so the
                            ' item amounts are converted the same way in SQL.
                            Dim valutaManjaOdOsnovne = kGlavna.ValutaJeManjaOdOSnovne(CInt(row("IDValuta")))
                            If valutaManjaOdOsnovne = False Then
                                tecaj_string = "/"
                                row("Iznos") = Math.Round(CDec(row("Iznos")) / (CDec(row("Tecaj")) / CDec(row("TecajJedinica"))), 2)
                            Else
                                tecaj_string = "*"
                                row("Iznos") = Math.Round(CDec(row("Iznos")) * (CDec(row("Tecaj")) / CDec(row("TecajJedinica"))), 2)
                            End If
                            If valutaManjaOdOsnovne = False Then
                                row("PDV") = Math.Round(CDec(row("PDV")) / (CDec(row("Tecaj")) / CDec(row("TecajJedinica"))), 2)
                            Else
                                row("PDV") = Math.Round(CDec(row("PDV")) * (CDec(row("Tecaj")) / CDec(row("TecajJedinica"))), 2)
                            End If
                            If valutaManjaOdOsnovne = False Then
                                row("Ukupno") = Math.Round(CDec(row("Ukupno")) / (CDec(row("Tecaj")) / CDec(row("TecajJedinica"))), 2)
                            Else
                                row("Ukupno") = Math.Round(CDec(row("Ukupno")) * (CDec(row("Tecaj")) / CDec(row("TecajJedinica"))), 2)
                            End If
                        Else
                            ' Produces expressions like NabCijena + 0 * TYPEOF (Tecaj / Jedinica).
                            ' TYPEOF yields a type name as text, which SQLite treats as 0 in
                            ' arithmetic, so the amount gains nothing and is only rounded to 2
                            ' decimals.
                            tecaj_string = "+ 0 * TYPEOF"
                        End If

                        ' Prolazna "0" reads items from PonudaArtikli with unit names from Mjere.
                        ' Any other value reads pass-through items from PonudaArtikliProlazni,
                        ' which get Sifra '---', artikal and IDArtikal -1, and a stored KPD2025.
                        If row("Prolazna").ToString = "0" Then ' standardni artikli s partij
                            ' tecaj_string is spliced between each amount and (Tecaj / Jedinica).
                            ' Tecaj and Jedinica here come from the joined offer tables, not from
                            ' the header values converted above. Quantities and percentages are
                            ' not converted.
                            sqlCmd.CommandText = "SELECT @ID, Sifra, PonudaArtikli.Naziv, Mjere.Naziv, Kolicina, ROUND(NabCijena " & tecaj_string & " (Tecaj / Jedinica),2), RabatPosto, ROUND(PonudaArtikli.Rabat " & tecaj_string & " (Tecaj / Jedinica),2),ROUND(PonudaArtikli.Skonto " & tecaj_string & " (Tecaj / Jedinica),2), SkontoPosto,  ROUND(Cijena " & tecaj_string & " (Tecaj / Jedinica),2), round((PonudaArtikli.Ukupno - PorezIznos) " & tecaj_string & " (Tecaj / Jedinica),2), rbr, CijenaNabava, artikal, IDArtikal, TBP, DodatniTekst, round(PorezIznos " & tecaj_string & " (Tecaj / Jedinica),2) AS PorezIznos, PonudaArtikli.ID AS IDStavka FROM PonudaArtikli LEFT OUTER JOIN Ponude ON IDPonuda = Ponude.ID LEFT OUTER JOIN Mjere ON PonudaArtikli.Mjera = Mjere.ID WHERE IDPonuda = (SELECT IDPonuda FROM AvansRacun WHERE ID =@ID) ORDER BY rbr"
                        Else ' artikli bez partija
                            ' Same 20-field layout as the standard query, so the positional copy
                            ' lines up. Constants fill CijenaNabava, artikal and IDArtikal, and
                            ' KPD2025 takes the last place that IDStavka has in the standard
                            ' query.
                            sqlCmd.CommandText = "SELECT @ID, '---' AS Sifra, PonudaArtikliProlazni.Naziv, Mjera, Kolicina, ROUND(NabCijena " & tecaj_string & " (Tecaj / Jedinica),2), RabatPosto, ROUND(PonudaArtikliProlazni.Rabat " & tecaj_string & " (Tecaj / Jedinica),2),ROUND(PonudaArtikliProlazni.Skonto " & tecaj_string & " (Tecaj / Jedinica),2), SkontoPosto,  ROUND(Cijena " & tecaj_string & " (Tecaj / Jedinica),2), round((PonudaArtikliProlazni.Ukupno - PorezIznos) " & tecaj_string & " (Tecaj / Jedinica),2), rbr, 0 AS CijenaNabava, -1 AS artikal, -1 AS IDArtikal, TBP, DodatniTekst, round(PorezIznos " & tecaj_string & " (Tecaj / Jedinica),2) AS PorezIznos, KPD2025 FROM PonudaArtikliProlazni LEFT OUTER JOIN Ponude ON IDPonuda = Ponude.ID WHERE IDPonuda = (SELECT IDPonuda FROM AvansRacun WHERE ID =@ID) ORDER BY rbr"
                        End If
                        reader = sqlCmd.ExecuteReader
                        With reader
                            While .Read()
                                row_detail = mTablicaArtikli.NewRow
                                ' The first 17 fields of either query line up with the item
                                ' columns by position,
                                ' and the trailing fields are set by name below. Copying every
                                ' field would put PorezIznos into MaloprodajnaCijena. For the
                                ' pass-through query it would also put KPD2025 into the computed
                                ' MaloprodajniRabatIznos column, which cannot be assigned.
                                For j1 As Integer = 0 To .FieldCount - 4
                                    row_detail(j1) = .Item(j1)
                                Next
                                ' Dodatno lies past the copied range and must be set by name. TBP
                                ' was already copied at position 16 and is assigned again by name.
                                row_detail("Dodatno") = .Item("DodatniTekst")
                                row_detail("TBP") = .Item("TBP")
                                row_detail("PorezIznos") = .Item("PorezIznos")
                                If row("Prolazna").ToString = "0" Then
                                    ' Standard items get KPD2025 from kGlavna.DajKPD2025 using
                                    ' artikal and IDArtikal, and ID takes the offer line id.
                                    ' Pass-through items leave ID empty. This matters because the
                                    ' artikal "2" branch below converts ID with CInt, and rows
                                    ' with artikal -1 never reach it.
                                    row_detail("KPD2025") = kGlavna.DajKPD2025(CInt(row_detail("artikal")), CInt(row_detail("IDArtikal")))
                                    row_detail("ID") = .Item("IDStavka")
                                Else
                                    row_detail("KPD2025") = .Item("KPD2025")
                                End If
                                ' Replaces the offer's own rbr with the running counter. The
                                ' query's ORDER BY rbr still fixes the order within each invoice.
                                row_detail("rbr") = ii
                                ii = ii + 1
                                mTablicaArtikli.Rows.Add(row_detail)
                            End While
                        End With
                        reader.Close()
                        ' Tax rows are read as stored, ordered by rate. They do not pass through
                        ' tecaj_string, so they keep the stored amounts even when header and items
                        ' are converted.
                        sqlCmd.CommandText = "SELECT @ID, IDPorez, Naziv, Osnovica, T1.Iznos FROM AvansRacunPorezi T1 INNER JOIN AvansRacun T2 ON T1.IDAvans = T2.ID LEFT OUTER JOIN Porezi ON IDPorez = Porezi.ID WHERE T2.ID = @ID ORDER BY T1.Stopa"
                        reader = sqlCmd.ExecuteReader
                        With reader
                            While .Read()
                                row_detail = mTablicaArtikli1.NewRow
                                For j2 As Integer = 0 To .FieldCount - 1
                                    row_detail(j2) = .Item(j2)
                                Next
                                mTablicaArtikli1.Rows.Add(row_detail)
                            End While
                        End With
                        reader.Close()
                    Else
                        ' No header row, so the item and tax queries are skipped for this id.
                        reader.Close()
                    End If
                Next
                ' Runs once after all invoices, still inside the Using block, because
                ' PrintanjeNormativSastavnica is handed sqlCmd and with it the open connection.
                ' artikal selects the picture source: 2 for TablicaNormativiPravi, 0 for
                ' TablaUsluge, 1 for TablaArtikli. Other values such as -1 match no case and are
                ' left unchanged.
                For i As Integer = 0 To mTablicaArtikli.Rows.Count - 1
                    Select Case mTablicaArtikli.Rows(i)("artikal").ToString
                        Case "2"
                            If bOpcijeTvrtka.SastavniceIspisDodatno Then
                                If mTablicaArtikli.Rows(i)("Dodatno").ToString.Length = 0 Then
                                    ' Sets the bill-of-materials text when Dodatno is empty;
                                    ' otherwise it is appended after the existing text on a new
                                    ' line.
                                    mTablicaArtikli.Rows(i)("Dodatno") = "SASTAVNICA : " & kGlavna.PrintanjeNormativSastavnica(_Sustav + 3, CInt(mTablicaArtikli.Rows(i)("ID")), sqlCmd)
                                Else
                                    mTablicaArtikli.Rows(i)("Dodatno") = mTablicaArtikli.Rows(i)("Dodatno").ToString & vbNewLine & "SASTAVNICA : " & kGlavna.PrintanjeNormativSastavnica(_Sustav + 3, CInt(mTablicaArtikli.Rows(i)("ID")), sqlCmd)
                                End If
                            End If
                            ' Slika
                            If bPredlozakFaktura.FakturaArtikliSlika Then
                                ' A picture is taken only when exactly one cached row with a
                                ' non-null Slika has this IDArtikal. The header row found by
                                ' IDFakture then gets ImaSlike = 1, so only headers with at least
                                ' one pictured item are flagged and the rest stay null.
                                Dim raw_slika() = kGlavna.TablicaNormativiPravi.Select("Slika IS NOT NULL AND ID =" & mTablicaArtikli.Rows(i)("IDArtikal").ToString)
                                If raw_slika.Length = 1 Then
                                    mTablicaArtikli.Rows(i)("Slika") = raw_slika(0)("Slika")
                                    raw_slika = mTablica.Select("ID =" & mTablicaArtikli.Rows(i)("IDFakture").ToString)
                                    If raw_slika.Length = 1 Then
                                        raw_slika(0)("ImaSlike") = 1
                                    End If
                                End If
                            End If
                        Case "0"
                            ' Slika
                            If bPredlozakFaktura.FakturaArtikliSlika Then
                                ' Same exactly-one rule as above, looked up in the cached services
                                ' table.
                                Dim raw_slika() = kGlavna.TablaUsluge.Select("Slika IS NOT NULL AND ID =" & mTablicaArtikli.Rows(i)("IDArtikal").ToString)
                                If raw_slika.Length = 1 Then
                                    mTablicaArtikli.Rows(i)("Slika") = raw_slika(0)("Slika")
                                    raw_slika = mTablica.Select("ID =" & mTablicaArtikli.Rows(i)("IDFakture").ToString)
                                    If raw_slika.Length = 1 Then
                                        raw_slika(0)("ImaSlike") = 1
                                    End If
                                End If
                            End If
                        Case "1"
                            ' Slika
                            If bPredlozakFaktura.FakturaArtikliSlika Then
                                ' Same exactly-one rule, looked up in the cached articles table.
                                Dim raw_slika() = kGlavna.TablaArtikli.Select("Slika IS NOT NULL AND ID =" & mTablicaArtikli.Rows(i)("IDArtikal").ToString)
                                If raw_slika.Length = 1 Then
                                    mTablicaArtikli.Rows(i)("Slika") = raw_slika(0)("Slika")
                                    raw_slika = mTablica.Select("ID =" & mTablicaArtikli.Rows(i)("IDFakture").ToString)
                                    If raw_slika.Length = 1 Then
                                        raw_slika(0)("ImaSlike") = 1
                                    End If
                                End If
                            End If
                    End Select
                Next
            Catch ex As Exception
                ' Only shows the message. The method returns normally, leaving the tables partly
                ' filled.
                MsgBox(ex.Message)
            Finally
                skladiste_cn.Close()
            End Try
        End Using
    End Function

#End Region

#Region "Cargo Izljave - otpremnice"

    ''' <summary>
    ''' Stores the ids and system selector in the shared fields, then builds the single cargo table.
    ''' _Sustav = 1 switches the query's header table to DostavniceMalo.
    ''' </summary>
    Public Function OtpremniceCargoTwo(indexi() As Integer, Sustav As Integer) As Byte
        _Sustav = Sustav
        mIndexi = indexi
        PopuniOtpremniceCargoTwo()
    End Function

    ''' <summary>
    ''' Defines and fills the table in one method, replacing mTablicaArtikli with a string-only
    ''' table. mTablica and mTablicaArtikli1 are left untouched.
    ''' </summary>
    Private Function PopuniOtpremniceCargoTwo() As Byte
        Dim cols As DataColumnCollection

        mTablicaArtikli = New DataTable()
        With mTablicaArtikli
            cols = .Columns
            cols.Clear()
            ' All 18 columns are strings and take the query fields by position. Kolicina receives
            ' Dodatno10, and OtpremnicaDodatno receives the note's BrojDodatno.
            cols.Add("OtpremnicaBrojGodina", Type.GetType("System.String"))
            cols.Add("AWBNaziv", Type.GetType("System.String"))
            cols.Add("OtpremnicaDodatno", Type.GetType("System.String"))
            cols.Add("OtpremnicaArtikalDodatno3", Type.GetType("System.String"))
            cols.Add("OtpremnicaArtikalDodatno2", Type.GetType("System.String"))
            cols.Add("OtpremnicaArtikalDodatno5", Type.GetType("System.String"))
            cols.Add("OtpremnicaArtikalDodatno6", Type.GetType("System.String"))
            cols.Add("OtpremnicaArtikalDodatno7", Type.GetType("System.String"))
            cols.Add("OperaterNaziv", Type.GetType("System.String"))
            cols.Add("VoziloNaziv", Type.GetType("System.String"))
            cols.Add("OtpremnicaArtikalDodatno4", Type.GetType("System.String"))
            cols.Add("RacunBroj", Type.GetType("System.String"))
            cols.Add("AWBOriginalRecived", Type.GetType("System.String"))
            cols.Add("Kolicina", Type.GetType("System.String"))
            cols.Add("OtpremnicaArtikalDodatno8", Type.GetType("System.String"))
            cols.Add("OtpremnicaArtikalDodatno9", Type.GetType("System.String"))
            cols.Add("OtpremnicaArtikalDodatno10", Type.GetType("System.String"))
            cols.Add("PartnerDodatno", Type.GetType("System.String"))
        End With

        Using skladiste_cn As SQLite.SQLiteConnection = New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try

                If mTablicaArtikli IsNot Nothing Then
                    mTablicaArtikli.Rows.Clear()
                End If
                skladiste_cn.Open()

                ' The ids become text spliced directly after IN in the query, so mIndexi must be
                ' set before this runs.
                Dim indexi As String = DajIndexiSqlIn(mIndexi)

                Dim sqlCmd As SQLite.SQLiteCommand = New SQLite.SQLiteCommand(String.Empty, skladiste_cn)
                Dim reader As SQLite.SQLiteDataReader = Nothing
                Dim row As DataRow = Nothing

                ' The CTE numbers each note's items by rbr, and the join keeps only rn = 1, so the
                ' Dodatno fields come from the first item. The inner joins drop notes without an
                ' AWB row or without items. A note with several AWB rows yields one row per AWB.
                ' IIF turns OriginalRecived = 1 into 'X' and anything else into an empty string.
                Dim Sql1 = "WITH DostavnicaArtikliCTE AS (
                                        SELECT IDDostavnica,
                                               Dodatno3,
                                               Dodatno2,
                                               Dodatno5,
                                               Dodatno6,
                                               Dodatno7,
                                               Dodatno4,
                                               Dodatno8,
                                               Dodatno9,
                                               Dodatno10,
                                               ROW_NUMBER() OVER (PARTITION BY IDDostavnica ORDER BY rbr) AS rn
                                          FROM DostavnicaArtikli DA
                                               LEFT JOIN
                                               DostavnicaArtikliDodatno DAD ON DA.ID = DAD.ID
                                    )
                                    SELECT Dostavnice.Broj || '/' || STRFTIME('%Y', Dostavnice.Datum) AS OtpremnicaBrojGodina,
                                           AWB.Name AS AWBNaziv,
                                           Dostavnice.BrojDodatno,
                                           Dodatno3 AS OtpremnicaArtikalDodatno3,
                                           Dodatno2 AS OtpremnicaArtikalDodatno2,
                                           Dodatno5 AS OtpremnicaArtikalDodatno5,
                                           Dodatno6 AS OtpremnicaArtikalDodatno6,
                                           Dodatno7 AS OtpremnicaArtikalDodatno7,
                                           Operateri.Ime AS OperaterNaziv,
                                           Vozila.Naziv AS VoziloNaziv,
                                           Dodatno4 AS OtpremnicaArtikalDodatno4,
                                           Fakture.Broj AS RacunBroj,
                                           IIF(AWB.OriginalRecived = 1, 'X', '') AS AWBOriginalRecived,
                                           Dodatno10,
                                           Dodatno8,
                                           Dodatno9,
                                           Dodatno10,
                                           Partneri.Dodatno
                                      FROM Dostavnice
                                           INNER JOIN
                                           AWB ON Dostavnice.ID = AWB.IDOtpremnica
                                           INNER JOIN
                                           DostavnicaArtikliCTE ON DostavnicaArtikliCTE.IDDostavnica = Dostavnice.ID AND 
                                                                   rn = 1
                                           LEFT JOIN
                                           Fakture ON Dostavnice.IDFaktura = Fakture.ID
                                           LEFT JOIN
                                           Vozila ON Dostavnice.IDVozilo = Vozila.ID
                                           LEFT JOIN
                                           Operateri ON Dostavnice.IDDostavljac = Operateri.ID
                                           LEFT JOIN Partneri ON Dostavnice.Partner = Partneri.Id
                                            WHERE Dostavnice.ID IN " & indexi & " 
                                            ORDER BY Dostavnice.ID"
                If _Sustav = 1 Then
                    ' String.Replace is case-sensitive and matches the substring Dostavnice. Every
                    ' reference to the header table, including qualified columns, therefore
                    ' switches to DostavniceMalo, while DostavnicaArtikli and its CTE keep their
                    ' names.
                    Sql1 = Sql1.Replace("Dostavnice", "DostavniceMalo")
                End If

                sqlCmd.CommandText = Sql1
                ' CloseConnection makes closing the reader also close the connection.
                reader = sqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
                While reader.Read()

                    row = mTablicaArtikli.NewRow
                    For i As Integer = 0 To reader.FieldCount - 1
                        ' ToString turns DBNull into an empty string, so fields from unmatched
                        ' left joins print blank.
                        row(i) = reader(i).ToString
                    Next
                    mTablicaArtikli.Rows.Add(row)

                End While
                reader.Close()

            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                skladiste_cn.Close()
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Stores the ids and system selector in the shared fields, then delegates to
    ''' PopuniOtpremniceCargo.
    ''' </summary>
    Public Function OtpremniceCargo(indexi() As Integer, Sustav As Integer) As Byte
        _Sustav = Sustav
        mIndexi = indexi
        PopuniOtpremniceCargo()
    End Function

#End Region

#Region "Otpremnice Kupcu"

    ''' <summary>
    ''' Sets the shared fields first, then calls the initialiser and the filler in that order,
    ''' following the pattern of AvansniRacuni.
    ''' </summary>
    Public Function OtpremniceKupcu(indexi() As Integer, Sustav As Integer) As Byte
        _Sustav = Sustav
        mIndexi = indexi
        InicijalizirajOtpremniceKupcu()
        PopuniOtpremniceKupcu()
    End Function


#End Region

End Class
