' Builds and fills the in-memory DataTables used for printing customer delivery notes, a cargo
' list with one line per delivery note, incoming invoices and purchase orders. Each document type
' has a schema step and a fill step. The schema step replaces mTablica (headers), mTablicaArtikli
' (lines) and, where used, mTablicaArtikli1 (a tax table named Porezi) with fresh column sets. The
' fill step clears their rows and loads data from SQLite for the IDs stored in mIndexi. The schema
' step must run first, because the fills copy reader fields into rows by position and rely on the
' column order set there. The fills here catch any exception, show its message and stop, and
' Option Compare Text makes = string comparisons in this file case-insensitive.
Option Compare Text

Imports System.Data.SQLite
Imports Baza.Module1
Imports Tipovi.Class1

Partial Public Class Printanje
#Region "Otpremnice prema Kupcu"

    ''' <summary>
    ''' Replaces the three shared tables with the customer delivery-note schemas.
    ''' PopuniOtpremniceKupcu fills them partly by position, so the order of the first 17 header
    ''' columns and the first 17 line columns must follow its SELECT lists.
    ''' </summary>
    Private Function InicijalizirajOtpremniceKupcu() As Byte


        mTablica = New DataTable

        With mTablica.Columns

            .Clear()
            ' Columns ID through IznosPlusRabat receive the header SELECT fields by position, and
            ' the later columns are set by name.
            .Add("ID", GetType(Integer))
            .Add("Broj", GetType(Integer))
            .Add("Datum", GetType(Date))
            .Add("Partner", GetType(String))
            .Add("Adresa", GetType(String))
            .Add("Mjesto", GetType(String))
            .Add("Maticni", GetType(String))
            .Add("OIB", GetType(String))
            ' Through the positional copy, Iznos, PDV and Ukupno receive the query's Ukupno, Porez
            ' and Sveukupno fields, in that order.
            .Add("Iznos", GetType(Decimal))
            .Add("PDV", GetType(Decimal))
            .Add("Ukupno", GetType(Decimal))
            .Add("Odgoda", GetType(Integer))
            .Add("BrojDodatno", GetType(String))
            .Add("Komentar", GetType(String))
            .Add("Storno", GetType(Integer))
            .Add("Rabat", GetType(Decimal))
            ' Filled twice: first by position with the delivery note's Iznos field, then
            ' overwritten with the rounded sum of the Iznos, Rabat and Popust columns.
            .Add("IznosPlusRabat", GetType(Decimal))
            .Add("IspisJezik", GetType(Integer))
            .Add("IDValuta", GetType(Integer))
            .Add("TecajJedinica", GetType(Decimal))
            .Add("Tecaj", GetType(Decimal))
            .Add("IDPartner", GetType(Integer))

            .Add("Dodatno", GetType(String))
            .Add("DatumIsporuke", GetType(Date))
            .Add("Drzava", GetType(String))
            .Add("Telefon", GetType(String))
            .Add("Mail", GetType(String))
            .Add("Kontakt", GetType(String))
            .Add("Dostavljac", GetType(String))
            .Add("Vozilo", GetType(String))
            .Add("Izradio", GetType(String))
            .Add("Model", GetType(String))
            .Add("PozivBroj", GetType(String))
            .Add("Popust", GetType(Decimal))

            .Add("Prolazna", GetType(Integer))
            .Add("FiskalniBroj", GetType(String))
            .Add("JIR", GetType(String))
            .Add("ZK", GetType(String))
            .Add("IDOperater", GetType(Integer))
            .Add("OIBOperater", GetType(String))
            .Add("IDNacinPlacanja", GetType(Integer))
            .Add("PorezniBroj", GetType(String))
            .Add("ImaSlike", GetType(Integer))
        End With

        mTablicaArtikli = New DataTable
        With mTablicaArtikli.Columns

            .Clear()
            ' IDFakture through TBP take the line SELECT fields by position. This maps NabCijena
            ' to Cijena, Cijena to RabCijena, the net amount Ukupno - PorezIznos to Iznos and
            ' CijenaNabava to NabCijena.
            .Add("IDFakture", GetType(Integer))
            .Add("Sifra", GetType(String))
            .Add("Naziv", GetType(String))
            .Add("Mjera", GetType(String))
            .Add("Kolicina", GetType(Decimal))
            .Add("Cijena", GetType(Decimal))
            .Add("RabatPosto", GetType(Decimal))
            .Add("RabatIznos", GetType(Decimal))
            .Add("Popust", GetType(Decimal))
            .Add("PopustPosto", GetType(Decimal))
            .Add("RabCijena", GetType(Decimal))
            .Add("Iznos", GetType(Decimal))
            .Add("rbr", GetType(Integer))
            .Add("NabCijena", GetType(Decimal))
            .Add("artikal", GetType(Integer))
            .Add("IDArtikal", GetType(Integer))
            .Add("TBP", GetType(Integer))
            .Add("Dodatno", GetType(String))
            .Add("MaloprodajnaCijena", GetType(Decimal))
            ' Expression column computed by the DataTable from the row's own values, so it cannot
            ' be assigned. For RabatIznos 2.5 and Kolicina 4 it reads 10, and a DBNull in either
            ' operand gives DBNull.
            .Add("MaloprodajniRabatIznos", GetType(Decimal), "RabatIznos * Kolicina")
            .Add("Osnovica", GetType(Decimal))
            .Add("ID", GetType(Integer))
            .Add("Slika", GetType(String))
            .Add("PorezNaziv", GetType(String))

            ' Extra per-line fields: Dodatno1 to Dodatno8 as text and Dodatno9 and Dodatno10 as
            ' decimals, all outside the positionally copied range.
            For n As Integer = 1 To 8
                .Add("Dodatno" & n.ToString, GetType(String))
            Next

            For n As Integer = 9 To 10
                .Add("Dodatno" & n.ToString, GetType(Decimal))
            Next

        End With

        ' Keyed by document (IDFakture) and tax (IDPorez); the code here creates and clears it but
        ' adds no rows.
        mTablicaArtikli1 = New DataTable("Porezi")
        With mTablicaArtikli1.Columns
            .Add("IDFakture", GetType(Integer))
            .Add("IDPorez", GetType(Integer))
            .Add("Naziv", GetType(String))
            .Add("Osnovica", GetType(Decimal))
            .Add("Porez", GetType(Decimal))
        End With

    End Function

    ''' <summary>
    ''' For each delivery-note ID in mIndexi, reads one header row, then its lines ordered by rbr,
    ''' then the extra line data. After the loop it adds composite-item text and calls
    ''' PopuniKataloski. One connection and one parameterised command serve every query.
    ''' </summary>
    Private Function PopuniOtpremniceKupcu() As Byte

        Using cn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)

            Try

                ' Rows are cleared rather than the tables replaced, so the schemas from
                ' InicijalizirajOtpremniceKupcu must already exist; a table left Nothing would
                ' fail later at NewRow and end in the Catch.
                If mTablica IsNot Nothing Then mTablica.Rows.Clear()
                If mTablicaArtikli IsNot Nothing Then mTablicaArtikli.Rows.Clear()
                If mTablicaArtikli1 IsNot Nothing Then mTablicaArtikli1.Rows.Clear()

                cn.Open()
                Dim command As New SQLiteCommand(String.Empty, cn)
                Dim reader As SQLiteDataReader = Nothing
                Dim row As DataRow = Nothing

                ' The single @ID parameter is shared by the header query, the line query and
                ' PopuniArtikliDodatno. Its value is set once per document and stays in place for
                ' all three.
                command.Parameters.Add("@ID", DbType.Int32)

                Dim sSql As String

                For n As Integer = 0 To mIndexi.Length - 1

                    sSql = "SELECT Dostavnice.ID, Broj, Datum, Partneri.Naziv, Adresa, Posta || ' ' || Mjesto, MB, Partneri.OIB, Ukupno, Porez, Sveukupno, Odgoda, BrojDodatno, Komentar, Storno, Dostavnice.Rabat, Iznos, Partneri.ID AS IDPartner, Dodatno, Drzava, CASE WHEN T1.ID IS NULL THEN Kontakt ELSE T1.Ime END AS Kontakt, CASE WHEN T1.ID IS NULL THEN ifnull(Tel,'')  || ifnull(', ' || Tel1,'') ELSE T1.Telefoni END AS Telefon, CASE WHEN T1.ID IS NULL THEN Partneri.Mail ELSE Email END AS Mail, T2.Ime AS Dostavljac, T3.Naziv AS Vozilo, ifnull( Izradio,'') AS Izradio, Skonto FROM Dostavnice LEFT OUTER JOIN Partneri ON Dostavnice.Partner = Partneri.ID LEFT OUTER JOIN PartneriKontakti T1 ON IDKontakt = T1.ID  LEFT OUTER JOIN Operateri T2 ON IDDostavljac = T2.ID LEFT OUTER JOIN Vozila T3 ON IDVozilo = T3.ID WHERE Dostavnice.ID = @ID"
                    ' String.Replace swaps every occurrence, including the qualified
                    ' Dostavnice.ID, Dostavnice.Partner and Dostavnice.Rabat, so the query reads
                    ' DostavniceMalo with the same column names. It is case-sensitive despite
                    ' Option Compare Text.
                    If _Sustav = 1 Then sSql = sSql.Replace("Dostavnice", "DostavniceMalo")
                    command.CommandText = sSql

                    command.Parameters(0).Value = mIndexi(n)

                    ' SingleRow fits the lookup of one ID. If nothing matches, the Else branch
                    ' closes the reader and no lines are read, but PopuniArtikliDodatno still runs
                    ' for that ID.
                    reader = command.ExecuteReader(CommandBehavior.SingleRow)
                    If reader.Read Then

                        row = mTablica.NewRow

                        ' Only the first FieldCount - 10 fields are copied by position. With the 27
                        ' selected fields that is indices 0 to 16, so the first 17 SELECT fields
                        ' must stay in the same order as the first 17 columns. Field 16 lands in
                        ' IznosPlusRabat and is overwritten below, and the fields after it are
                        ' assigned by name.
                        For n1 As Integer = 0 To reader.FieldCount - 11
                            row(n1) = reader(n1)
                        Next

                        ' Fields from IDPartner on are mapped by name because their table columns
                        ' are not in SELECT order; the query's Skonto becomes Popust.
                        row("IDPartner") = reader("IDPartner")
                        row("Dodatno") = reader("Dodatno")
                        row("Drzava") = reader("Drzava")
                        row("Kontakt") = reader("Kontakt")
                        row("Mail") = reader("Mail")
                        row("Telefon") = reader("Telefon")
                        row("Dostavljac") = reader("Dostavljac")
                        row("Vozilo") = reader("Vozilo")
                        row("Izradio") = reader("Izradio")
                        row("Popust") = reader("Skonto")
                        ' Adds the table's Iznos column (the query's Ukupno), Rabat and Popust,
                        ' rounded to 2 places: 100 + 12.5 + 2.254 = 114.754 is stored as 114.75. A
                        ' NULL in any of them makes CDec throw, and the Catch below then stops the
                        ' whole run.
                        row("IznosPlusRabat") = Math.Round(CDec(row("Iznos")) + CDec(row("Rabat")) + CDec(row("Popust")), 2)

                        mTablica.Rows.Add(row)

                        ' Closed before the shared command gets new text and runs again.
                        reader.Close()

                        'Artikli

                        sSql = "SELECT IDDostavnica, Sifra, DostavnicaArtikli.Naziv, Mjere.Naziv, Kolicina, " &
                            "NabCijena, RabatPosto, Rabat, Skonto,SkontoPosto, Cijena,Ukupno - PorezIznos, rbr, CijenaNabava, artikal, IDArtikal, TBP, DostavnicaArtikli.ID, DodatniTekst  FROM DostavnicaArtikli LEFT OUTER JOIN Mjere ON " &
                            "DostavnicaArtikli.Mjera = Mjere.ID WHERE IDDostavnica = @ID ORDER BY rbr"

                        ' Every reference to the lines table in this query follows a space, so the
                        ' leading space still matches all of them.
                        If _Sustav = 1 Then sSql = sSql.Replace(" DostavnicaArtikli", " DostavnicaMaloArtikli")
                        command.CommandText = sSql
                        reader = command.ExecuteReader

                        With reader
                            Do While .Read

                                row = mTablicaArtikli.NewRow

                                ' Copies the first 17 of the 19 fields by position. The last two,
                                ' DostavnicaArtikli.ID and DodatniTekst, would land in Dodatno and
                                ' MaloprodajnaCijena, so they are assigned by name below. Any
                                ' change to the SELECT list has to keep this offset.
                                For n1 As Integer = 0 To .FieldCount - 3
                                    row(n1) = reader(n1)
                                Next

                                row("ID") = reader("ID")

                                row("Dodatno") = reader("DodatniTekst")

                                ' DBNull.ToString is empty, so the tax name is looked up only for
                                ' lines that have a TBP value.
                                If row("TBP").ToString.Length > 0 Then
                                    row("PorezNaziv") = kGlavna.DajPorezNaziv(row("TBP"))
                                End If

                                mTablicaArtikli.Rows.Add(row)

                            Loop
                            .Close()
                        End With

                    Else
                        reader.Close()
                    End If

                    'dodatno s artiklima
                    If _Sustav = 1 Then

                        ' Runs for every ID, even one whose header was not found. The command and
                        ' reader are passed along, so the same connection and @ID value serve the
                        ' extra-data lookup.
                        PopuniArtikliDodatno(command, ArtikalDodatnoParent.MaloprodajniRacun, mIndexi(n), mTablicaArtikli, reader)

                    Else
                        PopuniArtikliDodatno(command, ArtikalDodatnoParent.Dostavnica, mIndexi(n), mTablicaArtikli, reader)

                    End If

                Next
                ' Runs once after all documents are loaded, over every line of every document.
                For n As Integer = 0 To mTablicaArtikli.Rows.Count - 1
                    ' artikal is compared as text, so a DBNull never matches; the option is
                    ' checked second and re-read for each row.
                    If mTablicaArtikli.Rows(n)("artikal").ToString = "2" AndAlso bOpcijeTvrtka.SastavniceIspisDodatno Then

                        '(_sustav+1) jer je sifrarnik definiran za sustav 0=Maloprodaja; 1=Veleprodaja
                        If mTablicaArtikli.Rows(n)("Dodatno").ToString.Length = 0 Then
                            ' The composite text is looked up by the line's own ID
                            ' (DostavnicaArtikli.ID), not by IDArtikal, and the shared command is
                            ' reused for that lookup.
                            mTablicaArtikli.Rows(n)("Dodatno") = "SASTAVNICA : " & kGlavna.PrintanjeNormativSastavnica(_Sustav + 1, mTablicaArtikli.Rows(n)("ID"), command)
                        Else
                            ' Existing extra text is kept, and the composite text goes on a new
                            ' line after it.
                            mTablicaArtikli.Rows(n)("Dodatno") = mTablicaArtikli.Rows(n)("Dodatno").ToString & vbCrLf & "SASTAVNICA : " & kGlavna.PrintanjeNormativSastavnica(_Sustav + 1, mTablicaArtikli.Rows(n)("ID"), command)
                        End If
                    End If
                Next

                ' Called once, after all headers and lines are in the tables.
                PopuniKataloski()

            Catch ex As Exception
                ' Any failure ends the loop where it happened; rows already added stay in the
                ' tables.
                MsgBox(ex.Message)
            Finally
                cn.Close()

            End Try
        End Using

    End Function

    ''' <summary>
    ''' Builds its own line schema, with AWB as the first column. It loads all IDs in mIndexi in one
    ''' query, getting at most one line per delivery note with its driver, vehicle and Dodatno1–10
    ''' extras. It leaves mTablica and mTablicaArtikli1 untouched.
    ''' </summary>
    Private Function PopuniOtpremniceCargo() As Byte

        mTablicaArtikli = New DataTable

        With mTablicaArtikli.Columns

            .Clear()
            ' Columns up to Dodatno10 take the matching SELECT fields by position. BrojDodatno
            ' goes to AWB, and the price fields shift as for customer delivery notes (NabCijena to
            ' Cijena, Cijena to RabCijena); PorezNaziv, last, is filled separately.
            .Add("AWB", GetType(String))
            .Add("Sifra", GetType(String))
            .Add("Naziv", GetType(String))
            .Add("Mjera", GetType(String))
            .Add("Kolicina", GetType(Decimal))
            .Add("Cijena", GetType(Decimal))
            .Add("RabatPosto", GetType(Decimal))
            .Add("RabatIznos", GetType(Decimal))
            .Add("Popust", GetType(Decimal))
            .Add("PopustPosto", GetType(Decimal))
            .Add("RabCijena", GetType(Decimal))
            .Add("Iznos", GetType(Decimal))
            .Add("rbr", GetType(Integer))
            .Add("NabCijena", GetType(Decimal))
            .Add("artikal", GetType(Integer))
            .Add("IDArtikal", GetType(Integer))
            .Add("TBP", GetType(Integer))
            .Add("Dostavljac", GetType(String))
            .Add("Vozilo", GetType(String))
            .Add("Dodatno", GetType(String))

            For n As Integer = 1 To 8
                .Add("Dodatno" & n.ToString, GetType(String))
            Next

            For n As Integer = 9 To 10
                .Add("Dodatno" & n.ToString, GetType(Decimal))
            Next
            .Add("PorezNaziv", GetType(String))

        End With

        Using cn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)

            Try

                If mTablicaArtikli IsNot Nothing Then mTablicaArtikli.Rows.Clear()

                cn.Open()

                ' The returned text is placed straight after IN, so it has to be a complete
                ' parenthesised SQL list.
                Dim sIndex As String = DajIndexiSqlIn(mIndexi)

                Dim command As New SQLiteCommand(String.Empty, cn)
                Dim reader As SQLiteDataReader = Nothing
                Dim row As DataRow = Nothing

                ' The subquery groups lines by IDDostavnica, so it yields at most one line ID per
                ' delivery note. The outer query joins that line to its unit, header, extras,
                ' driver and vehicle.
                Dim sSql As String = "SELECT BrojDodatno, DostavnicaArtikli.Sifra, DostavnicaArtikli.Naziv, Mjere.Naziv AS Mjera, Kolicina, NabCijena, RabatPosto, DostavnicaArtikli.Rabat, DostavnicaArtikli.Skonto,SkontoPosto, Cijena,DostavnicaArtikli.Ukupno - DostavnicaArtikli.PorezIznos, rbr, CijenaNabava, artikal, IDArtikal, TBP, T2.Ime AS Dostavljac, T3.Naziv AS Vozilo, DodatniTekst, Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Dodatno7, Dodatno8, Dodatno9, Dodatno10 FROM DostavnicaArtikli LEFT OUTER JOIN Mjere ON DostavnicaArtikli.Mjera = Mjere.ID LEFT OUTER JOIN Dostavnice ON DostavnicaArtikli.IDDostavnica = Dostavnice.ID LEFT OUTER JOIN DostavnicaArtikliDodatno ON DostavnicaArtikli.ID= DostavnicaArtikliDodatno.ID " &
                " LEFT OUTER JOIN Operateri T2 ON IDDostavljac = T2.ID LEFT OUTER JOIN Vozila T3 ON IDVozilo = T3.ID " &
                "  WHERE DostavnicaArtikli.ID IN (SELECT ID FROM DostavnicaArtikli WHERE IDDostavnica IN " & sIndex & " GROUP BY IDDostavnica HAVING rbr = MIN(rbr) )"
                ' Only names containing Dostavnice (the header table) are swapped; the
                ' DostavnicaArtikli references stay as written.
                If _Sustav = 1 Then sSql = sSql.Replace("Dostavnice", "DostavniceMalo")
                command.CommandText = sSql
                ' CloseConnection ties the connection to the reader, so closing the reader also
                ' closes cn.
                reader = command.ExecuteReader(CommandBehavior.CloseConnection)

                Do While reader.Read

                    row = mTablicaArtikli.NewRow

                    ' All 30 fields are copied into columns 0 to 29; PorezNaziv at index 30 has no
                    ' field.
                    For n1 As Integer = 0 To reader.FieldCount - 1
                        row(n1) = reader(n1)
                    Next

                    ' Looks up the tax name only for lines with a TBP value.
                    If row("TBP").ToString.Length > 0 Then
                        row("PorezNaziv") = kGlavna.DajPorezNaziv(row("TBP"))
                    End If

                    mTablicaArtikli.Rows.Add(row)

                Loop
                reader.Close()

                PopuniKataloski()

            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                cn.Close()

            End Try
        End Using

    End Function

#End Region

#Region "Ulazni Računi"

    ''' <summary>
    ''' Stores the incoming-invoice IDs, rebuilds the schemas, then fills them.
    ''' </summary>
    Public Function UlazniRacuni(ByVal indexi As Integer()) As Byte
        mIndexi = indexi
        InicijalizirajUlazniRacuni()
        PopuniUlazniRacuni()
    End Function

    ''' <summary>
    ''' Both incoming-invoice fills copy every SELECT field by position, so these column orders must
    ''' match PopuniUlazniRacuni's queries one to one.
    ''' </summary>
    Private Function InicijalizirajUlazniRacuni() As Byte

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
            .Add("Iznos", GetType(Decimal))
            ' Receives the supplier's document number (DobavljacBroj) by position.
            .Add("PartnerBroj", GetType(String))
            .Add("Komentar", GetType(String))
            .Add("Porez", GetType(Decimal))
            .Add("Sveukupno", GetType(Decimal))
            .Add("Placeno", GetType(Integer))
            .Add("PlacenoDatum", GetType(Date))
            .Add("Storno", GetType(Integer))
            .Add("Dodatno", GetType(String))
            .Add("Drzava", GetType(String))
            .Add("Ovisni", GetType(Decimal))
        End With

        mTablicaArtikli = New DataTable

        With mTablicaArtikli.Columns
            .Clear()
            ' The line SELECT supplies the first 16 columns in this order, with a NULL placeholder
            ' for Ukupno; PorezStopaProd is filled afterwards.
            .Add("IDFakture", GetType(Integer))
            .Add("Sifra", GetType(String))
            .Add("Naziv", GetType(String))
            .Add("Mjera", GetType(String))
            .Add("Kolicina", GetType(Decimal))
            .Add("Cijena", GetType(Decimal))
            .Add("Rabat", GetType(Decimal))
            .Add("Iznos", GetType(Decimal))
            .Add("Porez", GetType(Decimal))
            .Add("rbr", GetType(Integer))
            .Add("Ukupno", GetType(Decimal))
            .Add("Ovisni", GetType(Decimal))
            .Add("Popust", GetType(Decimal))
            .Add("ProdCijena", GetType(Decimal))
            .Add("PorezStopaNabava", GetType(Decimal))
            ' Holds the line's tbp field and drives the tax-rate lookup for PorezStopaProd.
            .Add("IDPorezProd", GetType(Integer))
            .Add("PorezStopaProd", GetType(Decimal))

        End With

    End Function

    ''' <summary>
    ''' For each ID in mIndexi, loads the invoice header from UFakture and its lines from
    ''' UFaktureArtikli ordered by rbr. It then derives each line's gross total and retail tax rate;
    ''' mTablicaArtikli1 is only cleared.
    ''' </summary>
    Private Function PopuniUlazniRacuni() As Byte

        Using cn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)

            Try

                If mTablica IsNot Nothing Then mTablica.Rows.Clear()
                If mTablicaArtikli IsNot Nothing Then mTablicaArtikli.Rows.Clear()
                If mTablicaArtikli1 IsNot Nothing Then mTablicaArtikli1.Rows.Clear()

                cn.Open()
                Dim command As New SQLiteCommand(String.Empty, cn)
                Dim reader As SQLiteDataReader = Nothing
                Dim row As DataRow = Nothing

                command.Parameters.Add("@ID", DbType.Int32)

                mTablica.Rows.Clear()
                mTablicaArtikli.Rows.Clear()

                For n As Integer = 0 To mIndexi.Length - 1

                    ' Set inside the loop because the line query replaces the command text for
                    ' each invoice.
                    command.CommandText = "SELECT UFakture.ID, Broj, Datum, Partneri.Naziv, Adresa, Posta || ' ' || Mjesto, MB, Partneri.OIB, Ukupno, DobavljacBroj, Komentar, Porez, Sveukupno, Placeno, PlacenoDatum, Storno, Dodatno, Drzava, Ovisni FROM UFakture LEFT OUTER JOIN Partneri ON UFakture.Partner = Partneri.ID WHERE UFakture.ID = @ID"
                    command.Parameters(0).Value = mIndexi(n)

                    reader = command.ExecuteReader(CommandBehavior.SingleRow)
                    If reader.Read Then

                        row = mTablica.NewRow

                        ' All 19 header fields are copied by position, matching the 19 header
                        ' columns.
                        For n1 As Integer = 0 To reader.FieldCount - 1
                            row(n1) = reader(n1)
                        Next

                        mTablica.Rows.Add(row)
                        reader.Close()

                        'Artikli 
                        command.CommandText = "SELECT IDUFaktura, Sifra, UFaktureArtikli.Naziv, Mjere.Naziv, " &
                            "Kolicina, Kupovna, Rabat, round(Kolicina * NabCijena ,2), PorezNabava, rbr, " &
                            "NULL, Ovisni, Skonto, ProdCijena, PorezStopaNabava, tbp FROM UFaktureArtikli LEFT OUTER JOIN Mjere ON " &
                            "UFaktureArtikli.Mjera = Mjere.ID WHERE IDUFaktura = @ID ORDER BY rbr"

                        ' The line query selects NULL as its 11th field only to hold Ukupno's
                        ' place. It computes Iznos as round(Kolicina * NabCijena, 2), so 3 × 10.25
                        ' gives 30.75.
                        reader = command.ExecuteReader

                        With reader
                            Do While .Read

                                row = mTablicaArtikli.NewRow

                                For n1 As Integer = 0 To .FieldCount - 1
                                    row(n1) = reader(n1)
                                Next

                                ' With a tax value, Ukupno is Iznos + Porez, for example 30.75 +
                                ' 7.69 = 38.44; a NULL tax leaves Ukupno equal to Iznos.
                                If row("Porez").ToString.Length > 0 Then
                                    row("Ukupno") = CDec(row("Iznos")) + CDec(row("Porez"))
                                Else
                                    row("Ukupno") = row("Iznos")
                                End If

                                ' Only lines with a tbp value get a retail tax rate; the others
                                ' keep DBNull.
                                If row("IDPorezProd").ToString.Length > 0 Then row("PorezStopaProd") = kGlavna.DajPorezStopa(row("IDPorezProd"))
                                mTablicaArtikli.Rows.Add(row)

                            Loop
                            .Close()
                        End With

                    Else
                        ' An ID with no header row is skipped, and no lines are loaded for it.
                        reader.Close()
                    End If

                Next

            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                cn.Close()

            End Try
        End Using

    End Function

#End Region

#Region "Narudžbenice"

    ''' <summary>
    ''' Stores the purchase-order IDs, rebuilds the schemas, then calls PopuniNarudzbenice to fill
    ''' them.
    ''' </summary>
    Public Function Narudzbenice(ByVal indexi As Integer()) As Byte
        mIndexi = indexi
        InicijalizirajNarudzbenice()
        PopuniNarudzbenice()
    End Function

    ''' <summary>
    ''' Matches the customer delivery-note header up to Tecaj, then inserts TekstPrije and
    ''' TekstPoslije before IDPartner and has no Telefon, Mail, Kontakt, Dostavljac or Vozilo.
    ''' Positions after Tecaj therefore differ from that table.
    ''' </summary>
    Private Function InicijalizirajNarudzbenice() As Byte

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
            .Add("Iznos", GetType(Decimal))
            .Add("PDV", GetType(Decimal))
            .Add("Ukupno", GetType(Decimal))
            .Add("Odgoda", GetType(Integer))
            .Add("BrojDodatno", GetType(String))
            .Add("Komentar", GetType(String))
            .Add("Storno", GetType(Integer))
            .Add("Rabat", GetType(Decimal))
            .Add("IznosPlusRabat", GetType(Decimal))
            .Add("IspisJezik", GetType(Integer))
            .Add("IDValuta", GetType(Integer))
            .Add("TecajJedinica", GetType(Decimal))
            .Add("Tecaj", GetType(Decimal))

            .Add("TekstPrije", GetType(String))
            .Add("TekstPoslije", GetType(String))

            .Add("IDPartner", GetType(Integer))

            .Add("Dodatno", GetType(String))
            .Add("DatumIsporuke", GetType(Date))
            .Add("Drzava", GetType(String))

            .Add("Izradio", GetType(String))
            .Add("Model", GetType(String))
            .Add("PozivBroj", GetType(String))
            .Add("Popust", GetType(Decimal))

            .Add("Prolazna", GetType(Integer))
            .Add("FiskalniBroj", GetType(String))
            .Add("JIR", GetType(String))
            .Add("ZK", GetType(String))
            .Add("IDOperater", GetType(Integer))
            .Add("OIBOperater", GetType(String))
            .Add("IDNacinPlacanja", GetType(Integer))
            .Add("PorezniBroj", GetType(String))
            .Add("ImaSlike", GetType(Integer))

        End With

        'ovo nije ista fora kao u ispisivanju
        mTablicaArtikli = New DataTable
        With mTablicaArtikli.Columns
            .Clear()
            .Add("IDFakture", GetType(Integer))
            .Add("Sifra", GetType(String))
            .Add("Naziv", GetType(String))
            .Add("Mjera", GetType(String))
            .Add("Kolicina", GetType(Decimal))
            .Add("Cijena", GetType(Decimal))
            .Add("RabatPosto", GetType(Decimal)) 'Rabat Artikla
            .Add("RabatIznos", GetType(Decimal))
            ' This table has no Popust or PopustPosto columns, so every column from RabCijena on
            ' sits two places lower than in the delivery-note line table, which matters for any
            ' positional copy.
            .Add("RabCijena", GetType(Decimal))
            .Add("Iznos", GetType(Decimal))
            .Add("rbr", GetType(Integer))
            .Add("NabCijena", GetType(Decimal))
            .Add("artikal", GetType(Integer))
            .Add("IDArtikal", GetType(Integer))
            .Add("TBP", GetType(Integer))
            .Add("Dodatno", GetType(String))
            .Add("MaloprodajnaCijena", GetType(Decimal))
            ' The same expression as for delivery notes, RabatIznos * Kolicina, recomputed by the
            ' DataTable whenever either value changes.
            .Add("MaloprodajniRabatIznos", GetType(Decimal), "RabatIznos * Kolicina")
            .Add("Osnovica", GetType(Decimal))
            .Add("ID", GetType(Integer))
            .Add("Slika", GetType(String))
            .Add("PorezNaziv", GetType(String))
        End With

        ' The same Porezi tax layout as the one built for delivery notes.
        mTablicaArtikli1 = New DataTable("Porezi")
        With mTablicaArtikli1.Columns
            .Add("IDFakture", GetType(Integer))
            .Add("IDPorez", GetType(Integer))
            .Add("Naziv", GetType(String))
            .Add("Osnovica", GetType(Decimal))
            .Add("Porez", GetType(Decimal))
        End With

    End Function

#End Region

End Class
