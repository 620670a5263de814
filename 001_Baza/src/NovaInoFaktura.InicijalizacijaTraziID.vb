' Builds the in-memory tables that an invoice being edited works with, and looks up the data that
' fills them. InicijalizirajTablice must run first. It creates the line-item table whose defaults
' TraziRabat later changes. It also records the base currency that TraziID compares against when
' deciding whether to convert prices, and creates the file and tax tables. TraziID resolves a
' typed code or name through a fixed cascade of source tables and returns price, tax, unit and
' source kind through ByRef parameters. BrojPostoji checks whether the invoice number is already
' taken, either through kFiskalizacija or by counting database rows, using shared state such as
' _Sustav, _Datum and m_Broj.
Imports System.Data.SQLite
Imports Baza.Tipovi

Partial Public Class NovaInoFaktura
    Implements IDisposable
    Implements ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Recreates every working table from scratch, so any earlier line items are discarded and the
    ''' rbr numbering starts again at 1. It must run before TraziRabat, which writes column defaults
    ''' into m_Tablica.
    ''' </summary>
    Private Function InicijalizirajTablice() As Byte

        m_Tablica = New DataTable()

        With m_Tablica
            .Columns.Clear()

            .Columns.Add("IDArtikal", GetType(Int32))
            .Columns.Add("Sifra", GetType(String))
            .Columns.Add("Naziv", GetType(String))
            .Columns.Add("Mjera", GetType(Int32))
            .Columns.Add("DodatniTekst", GetType(String))
            .Columns.Add("TBP", GetType(Int32))
            .Columns.Add("PorezStopa", GetType(Decimal))
            .Columns.Add("Kolicina", GetType(Decimal))
            .Columns.Add("CijenaNabava", GetType(Decimal))
            .Columns.Add("NabCijena", GetType(Decimal))
            .Columns.Add("RabatPosto", GetType(Decimal))
            .Columns.Add("Rabat", GetType(Decimal))
            .Columns.Add("Cijena", GetType(Decimal))
            .Columns.Add("RabatIznos", GetType(Decimal))
            .Columns.Add("NabavaIznos", GetType(Decimal))
            .Columns.Add("Iznos", GetType(Decimal))
            .Columns.Add("PopustPosto", GetType(Decimal))
            .Columns.Add("Popust", GetType(Decimal))
            .Columns.Add("IznosMinusPopust", GetType(Decimal))
            .Columns.Add("PorezIznos", GetType(Decimal))
            .Columns.Add("Ukupno", GetType(Decimal))
            .Columns.Add("rbr", GetType(Int32))
            ' rbr numbers rows in the order they are added: the first row gets 1, the second 2,
            ' and so on.
            .Columns("rbr").AutoIncrement = True
            .Columns("rbr").AutoIncrementStep = 1
            .Columns("rbr").AutoIncrementSeed = 1

            .Columns.Add("artikal", GetType(Int32))

            ' Dodatno1 to Dodatno8 hold text and Dodatno9 and Dodatno10 hold decimals, so code
            ' filling them must respect the split.
            For I As Integer = 1 To 8
                .Columns.Add("Dodatno" + I.ToString(), GetType(String))
            Next
            For i As Integer = 9 To 10
                .Columns.Add("Dodatno" + i.ToString(), GetType(Decimal))
            Next

            .Columns.Add("IDArtikalDostavnica", GetType(Int32))

            ' Adding or saving a row with any of these non-null columns left empty throws. Only
            ' Kolicina, RabatPosto, PopustPosto and Popust have defaults, so callers must supply
            ' all the others.
            .Columns("IDArtikal").AllowDBNull = False
            .Columns("Sifra").AllowDBNull = False
            .Columns("Naziv").AllowDBNull = False
            .Columns("Mjera").AllowDBNull = False
            .Columns("TBP").AllowDBNull = False
            .Columns("PorezStopa").AllowDBNull = False

            .Columns("Kolicina").AllowDBNull = False
            ' A new row that omits Kolicina gets quantity 1. TraziRabat may later replace the
            ' RabatPosto and PopustPosto defaults with the partner's rate.
            .Columns("Kolicina").DefaultValue = 1
            .Columns("CijenaNabava").AllowDBNull = False

            .Columns("NabCijena").AllowDBNull = False
            .Columns("RabatPosto").AllowDBNull = False
            .Columns("RabatPosto").DefaultValue = 0
            .Columns("Rabat").AllowDBNull = False
            .Columns("PopustPosto").AllowDBNull = False
            .Columns("PopustPosto").DefaultValue = 0
            .Columns("Popust").AllowDBNull = False
            .Columns("Popust").DefaultValue = 0
            .Columns("PorezIznos").AllowDBNull = False
            .Columns("artikal").AllowDBNull = False

            'ovo sam ubacio kako bi mogao spremati vise jedinica cijene...
            .Columns.Add("ID", GetType(Int32))

            .Columns.Add("MogucaKolicina", GetType(Decimal))

            .Columns.Add("NazivOsnovni", GetType(String))
            .Columns.Add("DodatniTekstOsnovni", GetType(String))

            ' Computed column that is never stored directly. With IznosMinusPopust 90,
            ' CijenaNabava 6 and Kolicina 10 it gives 90 - 60 = 30. When CijenaNabava is null, it
            ' is treated as 0 and RUC equals IznosMinusPopust.
            .Columns.Add("RUC", GetType(Decimal), "IznosMinusPopust - (ISNULL(CijenaNabava,0) * Kolicina)")

        End With

        ' Additions, edits and deletions all go to the same handler, so totals kept by that
        ' handler see every kind of row change.
        AddHandler m_Tablica.RowChanged, AddressOf m_TablaArtikli_RowChanged
        AddHandler m_Tablica.RowDeleted, AddressOf m_TablaArtikli_RowChanged

        _TablicaZaUnosArtikala = New DataTable("UnosArtikala")
        With _TablicaZaUnosArtikala.Columns
            .Add("ID", GetType(Int32))
            .Add("Naziv", GetType(String))
        End With
        ' Requires at least one row with Osnovna = 1 in kGlavna.TablicaValute; otherwise indexing
        ' (0) throws. That currency becomes the first entry offered for item entry.
        Dim drv As DataRow = kGlavna.TablicaValute.Select("Osnovna = 1")(0)
        _TablicaZaUnosArtikala.Rows.Add(New Object() {drv("ID"), drv("Naziv")})
        ' TraziID converts prices only when kGlavna.IDOsnovneValute differs from this remembered
        ' ID.
        _IDValuteZaArtikle = drv("ID")

        _NazivKuna = drv("Oznaka").ToString

        _TablicaDatoteke = New DataTable("Datoteke")
        With _TablicaDatoteke.Columns
            .Add("ID", GetType(Int32))
            .Add("FileName", GetType(String))
            .Add("FilePath", GetType(String))
            ' Display text: a file "a.pdf" with path "D:\x" shows as "a.pdf  (D:\x)". If FilePath
            ' is null, the concatenation inside ISNULL is null and only the file name shows.
            .Add("DisplayName", GetType(String), "FileName + ISNULL('  (' + FilePath +')', '')")
        End With

        ' Per-rate tax summary table. IDPorez may not be null, so every summary row needs a tax
        ' ID.
        m_TablicaPorezi = New DataTable("Porezi")
        With m_TablicaPorezi.Columns
            .Add("IDPorez", GetType(Int32))
            .Item("IDPorez").AllowDBNull = False
            .Add("Stopa", GetType(Decimal))
            .Add("Osnovica", GetType(Decimal))
            .Add("Iznos", GetType(Decimal))
        End With

    End Function

    'provjerava da li postoji faktura sa istim brojem i godinom
    'ako da - vraca TRUE ili ako ne FALSE
    Public Function BrojPostoji() As Boolean

        ' Picks the fiscalization flag for the current system: _Sustav 0 uses the Veleprodaja
        ' flag, and any other value uses the Maloprodaja flag.
        Dim boolFiskalizirati As Boolean

        If Not kFiskalizacija Is Nothing Then
            If _Sustav = 0 Then
                boolFiskalizirati = kFiskalizacija.FiskalizacijaVeleprodaja
            Else
                boolFiskalizirati = kFiskalizacija.FiskalizacijaMaloprodaja
            End If
        End If

        If Not kFiskalizacija Is Nothing Then
            ' The fiscalization check replaces the database count only when the object exists, a
            ' business unit is set and the flag for this system is on. In every other case the SQL
            ' count below decides.
            If kFiskalizacija.JePoslovnaJedinicaPostavljena Then

                If boolFiskalizirati Then
                    ' ProvijeraBrojRacuna reports validity, so its result is negated to match this
                    ' method's meaning of "number already exists".
                    Return Not kFiskalizacija.ProvijeraBrojRacuna(_Sustav, m_Broj, _Datum)
                End If

            End If
        End If

        Using con As New SQLiteConnection(bOpcijeLokalno.ConnectionString)

            Try
                con.Open()

                ' Counts invoices with the same number in the same calendar year as _Datum, taking
                ' the year as text via strftime.
                Dim sSQL As String = "SELECT COUNT(*) FROM Fakture WHERE strftime('%Y',Datum) = " & "'" & _Datum.Year.ToString & "'" & " AND Broj = " & m_Broj.ToString
                ' When editing, the invoice itself is excluded; otherwise it would always find its
                ' own number.
                If Uredi = 1 Then
                    'kad uređuje fakturu...
                    sSQL &= " AND ID <> " & m_IDFakture.ToString
                End If

                ' Retail documents live in FaktureMalo, so the table name is swapped in the
                ' already built query.
                If _Sustav = 1 Then
                    '1 is retail 
                    sSQL = sSQL.Replace("Fakture", "FaktureMalo")
                    ' When numbering restarts from one, only documents dated on or after the
                    ' configured start date are counted. For example, a number reused after the
                    ' restart date is not a duplicate of one issued before it.
                    If bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaOdJedan AndAlso bOpcijeTvrtka.FiskalizacijaNumeracijaMaloprodaja Then
                        'od određenog datuma
                        sSQL &= " AND Datum >= @Datum"
                    End If
                Else
                    If bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaOdJedan AndAlso bOpcijeTvrtka.FiskalizacijaNumeracijaVeleprodaja Then
                        'od određenog datuma
                        sSQL &= " AND Datum >= @Datum"
                    End If
                End If

                Dim cmd As New SQLiteCommand(sSQL, con)

                ' These conditions must stay identical to the ones that appended @Datum above.
                ' Otherwise the query either lacks the parameter or the parameter goes unused.
                If _Sustav = 1 Then
                    'maloprodaja
                    If bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaOdJedan AndAlso bOpcijeTvrtka.FiskalizacijaNumeracijaMaloprodaja Then
                        'od određenog datuma
                        cmd.Parameters.AddWithValue("@Datum", bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaDatum)
                    End If
                Else
                    If bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaOdJedan AndAlso bOpcijeTvrtka.FiskalizacijaNumeracijaVeleprodaja Then
                        'od određenog datuma
                        cmd.Parameters.AddWithValue("@Datum", bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaDatum)
                    End If
                End If

                ' COUNT returns a single number. Any count above zero means the number is taken,
                ' and a missing or null result is treated as "not taken".
                Dim objRez As Object = cmd.ExecuteScalar
                If Not objRez Is Nothing Then
                    If Not objRez.Equals(DBNull.Value) Then
                        If CInt(objRez) > 0 Then
                            Return True
                        Else
                            Return False
                        End If
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If

            Catch ex As Exception
                ' Errors are shown to the user, and no True is returned from this path.
                MsgBox(ex.Message)
            Finally
                con.Close()
            End Try

        End Using

    End Function

    ''' <summary>
    ''' Resolves opis, taken as a code when JeSifra = 1 and as a name otherwise, against the source
    ''' tables in order: articles, services, normatives, finished products, and finally articles
    ''' matched on Dodatno. The first hit fills the ByRef outputs and returns that row's ID.
    ''' intartikal records the source: 1 for articles, 0 for services, 2 for normatives, 3 for
    ''' finished products. When nothing matches, 0 is returned and the outputs keep their incoming
    ''' values.
    ''' </summary>
    Public Function TraziID(ByVal JeSifra As Integer, ByVal opis As String, ByRef VratiString As String, ByRef PorezID As Integer, _
                            ByRef PorezStopa As Decimal, ByRef NabCijena As Decimal, ByRef MjeraID As Integer, ByRef Cijena As Decimal, _
                            ByRef intartikal As Integer, ByRef strDodatniTekst As String) As Integer

        'JeSifra = 1 ako je naveden kao sifra, 0 ako naveden kao naziv
        Dim strQ As String
        If JeSifra = 1 Then
            ' Apostrophes are doubled so that a name such as O'Neil stays a valid DataTable.Select
            ' literal.
            strQ = "Sifra = '" & opis.Replace("'", "''") & "'"
        Else
            strQ = "Naziv = '" & opis.Replace("'", "''") & "'"
        End If


        ' Articles count as found only when exactly one row matches. Two articles sharing a code
        ' or name fall through to the services search.
        Dim drvArtikli() As DataRow = kGlavna.TablaArtikli.Select(IIf(bOpcijeTvrtka.ArtikliSamoAktivniUnos, strQ & " AND Aktivan = 1", strQ).ToString)

        If drvArtikli.Length = 1 Then

            If JeSifra = 1 Then
                ' VratiString returns the other identifier: the name when a code was typed, and
                ' the code when a name was typed.
                VratiString = drvArtikli(0)("Naziv").ToString
            Else
                VratiString = drvArtikli(0)("Sifra").ToString
            End If

            NabCijena = drvArtikli(0)("NabCijena")

            If Not IsDBNull(drvArtikli(0)("Dodatno")) Then
                strDodatniTekst = drvArtikli(0)("Dodatno").ToString
            End If

            ' Prices are divided by _Tecaj / _TecajJedinica. With Cijena 150, _Tecaj 750 and
            ' _TecajJedinica 100, the divisor is 7.5 and the result is 20. _Sustav 0 reads Cijena;
            ' other values read MaloprodajnaCijena.
            If kGlavna.IDOsnovneValute <> _IDValuteZaArtikle Then
                'tecaj
                If _Sustav = 0 Then
                    Cijena = CDec(drvArtikli(0)("Cijena")) / (_Tecaj / _TecajJedinica)
                Else
                    Cijena = CDec(drvArtikli(0)("MaloprodajnaCijena")) / (_Tecaj / _TecajJedinica)
                End If
            Else
                If _Sustav = 0 Then
                    Cijena = drvArtikli(0)("Cijena")
                Else
                    Cijena = drvArtikli(0)("MaloprodajnaCijena")
                End If
            End If

            ' PorezStopa is filled only when exactly one tax row matches. Otherwise it keeps the
            ' caller's value while PorezID is still updated.
            PorezID = drvArtikli(0)("IDPorez")
            Dim drvPorez() As DataRow = kGlavna.TablaPorezi.Select("ID = " & PorezID.ToString, "")
            If drvPorez.Length = 1 Then
                PorezStopa = drvPorez(0)("StopaUkupno")
            End If

            MjeraID = drvArtikli(0)("IDMjera")

            intartikal = 1
            Return drvArtikli(0)("ID")
        Else

            ' Unlike articles, services accept several matches and use the first one.
            drvArtikli = kGlavna.TablaUsluge.Select(IIf(bOpcijeTvrtka.UslugeSamoAktivniUnos, strQ & " AND Aktivan = 1", strQ).ToString)
            If drvArtikli.Length > 0 Then

                If JeSifra = 1 Then
                    VratiString = drvArtikli(0)("Naziv").ToString
                Else
                    VratiString = drvArtikli(0)("Sifra").ToString
                End If
                If Not IsDBNull(drvArtikli(0)("Dodatno")) Then
                    strDodatniTekst = drvArtikli(0)("Dodatno").ToString
                End If

                ' For services, the purchase price output is taken from the service's Cijena
                ' column.
                NabCijena = drvArtikli(0)("Cijena")

                If kGlavna.IDOsnovneValute <> _IDValuteZaArtikle Then
                    'tecaj
                    If _Sustav = 0 Then
                        Cijena = CDec(drvArtikli(0)("Cijena")) / (_Tecaj / _TecajJedinica)
                    Else
                        Cijena = CDec(drvArtikli(0)("MaloprodajnaCijena")) / (_Tecaj / _TecajJedinica)
                    End If
                Else
                    If _Sustav = 0 Then
                        Cijena = drvArtikli(0)("Cijena")
                    Else
                        Cijena = drvArtikli(0)("MaloprodajnaCijena")
                    End If
                End If

                PorezID = drvArtikli(0)("IDPorez")
                Dim drvPorez() As DataRow = kGlavna.TablaPorezi.Select("ID = " & PorezID.ToString, "")
                If drvPorez.Length = 1 Then
                    PorezStopa = drvPorez(0)("StopaUkupno")
                End If

                MjeraID = drvArtikli(0)("IDMjera")


                intartikal = 0
                Return drvArtikli(0)("ID")

            Else
                ' Normatives are searched without any Aktivan filter, whatever the company options
                ' say.
                drvArtikli = kGlavna.TablicaNormativiPravi.Select(strQ)

                If drvArtikli.Length > 0 Then

                    If JeSifra = 1 Then
                        VratiString = drvArtikli(0)("Naziv").ToString
                    Else
                        VratiString = drvArtikli(0)("Sifra").ToString
                    End If

                    ' The purchase value is computed by kGlavna from the normative's ID rather
                    ' than read from a column.
                    NabCijena = kGlavna.DajNabavnuVrijednostPraviNormativ(drvArtikli(0)("ID"))

                    ' Normatives always read Cijena, even for retail, though the same currency
                    ' conversion applies.
                    If kGlavna.IDOsnovneValute <> _IDValuteZaArtikle Then
                        Cijena = CDec(drvArtikli(0)("Cijena")) / (_Tecaj / _TecajJedinica)
                    Else
                        Cijena = drvArtikli(0)("Cijena")
                    End If

                    PorezID = drvArtikli(0)("IDPorez")
                    Dim drvPorez() As DataRow = kGlavna.TablaPorezi.Select("ID = " & PorezID.ToString, "")
                    If drvPorez.Length = 1 Then
                        PorezStopa = drvPorez(0)("StopaUkupno")
                    End If

                    MjeraID = drvArtikli(0)("IDMjera")

                    intartikal = 2
                    Return drvArtikli(0)("ID")

                Else
                    ' Finished products are always limited to active rows, independent of the
                    ' entry options used for articles and services.
                    drvArtikli = kGlavna.TablicaGotoviProizvodi.Select(strQ & " AND Aktivan = 1")

                    If drvArtikli.Length > 0 Then

                        If JeSifra = 1 Then
                            VratiString = drvArtikli(0)("Naziv").ToString
                        Else
                            VratiString = drvArtikli(0)("Sifra").ToString
                        End If

                        If Not IsDBNull(drvArtikli(0)("Dodatno")) Then
                            strDodatniTekst = drvArtikli(0)("Dodatno").ToString
                        End If

                        ' Price and purchase price are both left at 0, and the tax comes from
                        ' kGlavna's base tax ID rather than from the product row.
                        NabCijena = 0 'nabcijena gotovog proizvoda ili "pravog" normativa se utvrdjuje po snizenju zaliha

                        PorezID = kGlavna.DajOsnovniIDPorez()
                        Dim drvPorez() As DataRow = kGlavna.TablaPorezi.Select("ID = " & PorezID.ToString, "")
                        If drvPorez.Length = 1 Then
                            PorezStopa = drvPorez(0)("StopaUkupno")
                        End If

                        MjeraID = drvArtikli(0)("IDMjera")
                        Cijena = 0

                        intartikal = 3
                        Return drvArtikli(0)("ID")

                    Else
                        ' Last resort: the typed text is matched against the articles' Dodatno
                        ' field, with the same escaping and active-only option as the first
                        ' search.
                        Dim strOpisFilter As String = opis.Replace("'", "''")
                        drvArtikli = kGlavna.TablaArtikli.Select(IIf(bOpcijeTvrtka.ArtikliSamoAktivniUnos, "Dodatno ='" & strOpisFilter & "' AND Aktivan = 1", "Dodatno ='" & strOpisFilter & "'").ToString)

                        If drvArtikli.Length > 0 Then

                            If JeSifra = 1 Then
                                VratiString = drvArtikli(0)("Naziv").ToString
                                opis = drvArtikli(0)("Sifra").ToString
                            Else
                                VratiString = drvArtikli(0)("Sifra").ToString
                                opis = drvArtikli(0)("Naziv").ToString
                            End If


                            If Not IsDBNull(drvArtikli(0)("Dodatno")) Then
                                strDodatniTekst = drvArtikli(0)("Dodatno").ToString
                            End If

                            ' Once matched, values are read exactly as in the first article
                            ' search, including the currency conversion.
                            NabCijena = drvArtikli(0)("NabCijena")

                            If kGlavna.IDOsnovneValute <> _IDValuteZaArtikle Then
                                'tecaj
                                If _Sustav = 0 Then
                                    Cijena = CDec(drvArtikli(0)("Cijena")) / (_Tecaj / _TecajJedinica)
                                Else
                                    Cijena = CDec(drvArtikli(0)("MaloprodajnaCijena")) / (_Tecaj / _TecajJedinica)
                                End If
                            Else
                                If _Sustav = 0 Then
                                    Cijena = drvArtikli(0)("Cijena")
                                Else
                                    Cijena = drvArtikli(0)("MaloprodajnaCijena")
                                End If
                            End If

                            PorezID = drvArtikli(0)("IDPorez")
                            Dim drvPorez() As DataRow = kGlavna.TablaPorezi.Select("ID = " & PorezID.ToString, "")
                            If drvPorez.Length = 1 Then
                                PorezStopa = drvPorez(0)("StopaUkupno")
                            End If

                            MjeraID = drvArtikli(0)("IDMjera")

                            intartikal = 1

                            Return drvArtikli(0)("ID")

                        End If

                        ' Reached only when every table missed. Callers treat 0 as "not found".
                        Return 0
                    End If
                End If

            End If

        End If

    End Function

    ''' <summary>
    ''' Copies the selected partner's discount into the line-item column defaults, so only rows
    ''' added afterwards pick it up and existing rows keep their rates. A partner value of -1 or
    ''' lower, or a partner ID without exactly one matching row, leaves everything unchanged.
    ''' </summary>
    Private Function TraziRabat() As Byte

        'postavlja rabat ovisno o partneru...
        If m_Partner > -1 Then
            Dim drv() As DataRow = kGlavna.TablaPartneri.Select("ID = " & m_Partner.ToString, "")

            If drv.Length = 1 Then

                _PartnerRabat = drv(0)("Rabat")
                ' Exactly one of the two percentage columns receives the partner rate and the
                ' other is reset to 0, so a new row never carries both a Rabat and a Popust.
                If bOpcijeTvrtka.DokumentUnosPopust = True Then
                    'koristi se "Popust"
                    m_Tablica.Columns("PopustPosto").DefaultValue = _PartnerRabat
                    m_Tablica.Columns("RabatPosto").DefaultValue = 0
                Else
                    'koristi se "Rabat"
                    m_Tablica.Columns("RabatPosto").DefaultValue = _PartnerRabat
                    m_Tablica.Columns("PopustPosto").DefaultValue = 0
                End If

                'postavlja odgodu, ako je definirana za partnera
                Try
                    ' Odgoda is copied only when it is positive. A value that CInt cannot convert,
                    ' such as a null, throws into the empty Catch and leaves Odgoda unchanged.
                    If CInt(drv(0)("Odgoda")) > 0 Then
                        Me.Odgoda = drv(0)("Odgoda")
                    End If
                Catch ex As Exception

                End Try

            End If

        End If

    End Function

    Public Property StariPartner As Integer
        Get
            Return _StariPartner
        End Get
        Set(value As Integer)
            _StariPartner = value
        End Set
    End Property
    ''' <summary>
    ''' Holds the Rabat read by the most recent successful TraziRabat and keeps its earlier value
    ''' when the partner lookup fails.
    ''' </summary>
    Public ReadOnly Property PartnerRabat As Decimal
        Get
            Return _PartnerRabat
        End Get
    End Property

    Public Property StariRabat As Decimal
        Get
            Return _StariRabat
        End Get
        Set(value As Decimal)
            _StariRabat = value
        End Set
    End Property

End Class
