' Builds the working tables for a quote that is being entered and answers the lookups made while
' it is filled in. InicijalizirajTablice must run first, because TraziRabat rewrites default
' values in m_Tablica and TraziID uses the _IDValuteZaArtikle it sets. TraziID turns a typed code
' or name into a catalogue ID by searching several kGlavna tables in a fixed order. It returns
' prices, tax and unit through ByRef arguments, along with a type code from 0 to 3 of the kind
' ImaPartnerRabateArtikli reads from the artikal column. BrojPostoji checks the SQLite Ponude
' table for a duplicate number within a year, month or day. Option Compare Text makes = and <> on
' strings in this file compare case-insensitively.
Option Compare Text
Imports Serilog
Imports System.ComponentModel
Imports System.Data.SQLite
Imports System.Drawing

Partial Public Class NovaInoPonuda
    Implements IDisposable
    Implements INotifyPropertyChanged

#Region "Deklaracija varijabli"
    ''' <summary>
    ''' Line rows of the quote. TraziRabat changes their RabatPosto and PopustPosto defaults, and
    ''' ImaPartnerRabateArtikli reads their artikal and IDArtikal columns.
    ''' </summary>
    Private m_Tablica As DataTable
    ''' <summary>
    ''' Quote number that BrojPostoji looks for among existing Ponude rows.
    ''' </summary>
    Private m_Broj As Integer
    ''' <summary>
    ''' Row ID that BrojPostoji leaves out when Uredi is 1, so the quote's own row is not counted as
    ''' a duplicate.
    ''' </summary>
    Private m_IDPonude As Integer
    ''' <summary>
    ''' Date whose year, month or day sets the range of the duplicate-number search.
    ''' </summary>
    Private _Datum As Date
    ''' <summary>
    ''' Only the value 1 is tested, and it makes BrojPostoji exclude m_IDPonude.
    ''' </summary>
    Private Uredi As Integer
    ''' <summary>
    ''' One-row table holding the ID and Naziv of the base currency.
    ''' </summary>
    Private _TablicaZaUnosArtikala As DataTable
    ''' <summary>
    ''' Filled from the Oznaka column of the base currency row, not from its Naziv.
    ''' </summary>
    Private _NazivKuna As String
    Private _TablicaDatoteke As DataTable
    ''' <summary>
    ''' Rabat of the current partner, set by TraziRabat and exposed through PartnerRabat.
    ''' </summary>
    Private _PartnerRabat As Decimal
    Private _StariRabat As Decimal

#End Region

#Region "Inicijalizacija dokumenta"
    ''' <summary>
    ''' Creates all three tables anew, so calling it again drops any lines already in m_Tablica.
    ''' </summary>
    Private Function InicijalizirajTablice() As Byte
        'TABLICA UNOS ARTIKALA
        m_Tablica = New DataTable()
        With m_Tablica.Columns
            .Clear()
            .Add("IDArtikal", GetType(Integer))
            .Add("Sifra", GetType(String))
            .Add("Naziv", GetType(String))
            .Add("Mjera", GetType(Integer))
            .Add("DodatniTekst", GetType(String))
            .Add("TBP", GetType(Integer))
            .Add("PorezStopa", GetType(Decimal))
            .Add("Kolicina", GetType(Decimal))

            .Add("CijenaNabava", GetType(Decimal))
            .Add("NabCijena", GetType(Decimal))

            .Add("RabatPosto", GetType(Decimal))
            .Add("Rabat", GetType(Decimal))
            .Add("Cijena", GetType(Decimal))

            .Add("RabatIznos", GetType(Decimal))
            .Add("NabavaIznos", GetType(Decimal))

            .Add("Iznos", GetType(Decimal))

            .Add("PopustPosto", GetType(Decimal))
            .Add("Popust", GetType(Decimal))
            .Add("IznosMinusPopust", GetType(Decimal))
            .Add("PorezIznos", GetType(Decimal))
            .Add("Ukupno", GetType(Decimal))

            .Add("rbr", GetType(Integer))
            ' rbr numbers rows 1, 2, 3 as they are added. Numbers of deleted rows are not reused,
            ' so after row 2 is deleted the next row still gets 4.
            .Item("rbr").AutoIncrement = True
            .Item("rbr").AutoIncrementStep = 1
            .Item("rbr").AutoIncrementSeed = 1
            .Add("artikal", GetType(Integer))

            ' Dodatno1 to Dodatno8 hold text, while Dodatno9 and Dodatno10 hold decimals.
            For i As Integer = 1 To 8
                .Add("Dodatno" & i.ToString, GetType(String))
            Next
            For i As Integer = 9 To 10
                .Add("Dodatno" & i.ToString, GetType(Decimal))
            Next

            .Add("ID", GetType(Integer))

            ' These columns reject DBNull, so a new row must set each of them unless it has a
            ' DefaultValue. Here only Kolicina (1), RabatPosto, PopustPosto and Popust (0) have
            ' one.
            .Item("IDArtikal").AllowDBNull = False
            .Item("Sifra").AllowDBNull = False
            .Item("Naziv").AllowDBNull = False
            .Item("Mjera").AllowDBNull = False
            .Item("TBP").AllowDBNull = False
            .Item("PorezStopa").AllowDBNull = False
            .Item("Kolicina").AllowDBNull = False
            .Item("Kolicina").DefaultValue = 1
            .Item("CijenaNabava").AllowDBNull = False
            .Item("NabCijena").AllowDBNull = False
            .Item("RabatPosto").AllowDBNull = False
            .Item("RabatPosto").DefaultValue = 0
            .Item("Rabat").AllowDBNull = False
            .Item("PopustPosto").AllowDBNull = False
            .Item("PopustPosto").DefaultValue = 0
            .Item("Popust").AllowDBNull = False
            .Item("Popust").DefaultValue = 0
            .Item("PorezIznos").AllowDBNull = False
            .Item("artikal").AllowDBNull = False

            .Add("NazivOsnovni", GetType(String))
            .Add("DodatniTekstOsnovni", GetType(String))
            ' Margin per line, computed by the table itself. With IznosMinusPopust 90,
            ' CijenaNabava 50 and Kolicina 1.5 it gives 90 - 75 = 15; a missing CijenaNabava
            ' counts as 0, so RUC then equals IznosMinusPopust.
            .Add("RUC", GetType(Decimal), "IznosMinusPopust - (ISNULL(CijenaNabava,0) * Kolicina)")
        End With

        ' Additions, edits and deletions all go to the same handler, once per affected row.
        AddHandler m_Tablica.RowChanged, AddressOf m_TablaArtikli_RowChanged
        AddHandler m_Tablica.RowDeleted, AddressOf m_TablaArtikli_RowChanged

        'TABLICA ARTIKALI ZA UNOS
        _TablicaZaUnosArtikala = New DataTable("UnosArtikala")
        With _TablicaZaUnosArtikala.Columns
            .Add("ID", GetType(Integer))
            .Add("Naziv", GetType(String))
            Dim drv() As DataRow
            ' At least one currency row must have Osnovna = 1, or drv(0) throws
            ' IndexOutOfRangeException. If several match, the first is used.
            drv = kGlavna.TablicaValute.Select("Osnovna = 1")
            _TablicaZaUnosArtikala.Rows.Add(drv(0)("ID"), drv(0)("Naziv"))
            ' TraziID converts prices by the exchange rate only while this ID differs from
            ' kGlavna.IDOsnovneValute.
            _IDValuteZaArtikle = CInt(drv(0)("ID"))
            _NazivKuna = drv(0)("Oznaka").ToString
        End With

        'TABLICA DATOTEKE
        _TablicaDatoteke = New DataTable("Datoteke")
        With _TablicaDatoteke.Columns
            .Add("ID", GetType(Integer))
            .Add("FileName", GetType(String))
            .Add("FilePath", GetType(String))
            ' A null FilePath makes the bracketed part null, so ISNULL yields '' and DisplayName
            ' is just FileName. With FilePath "docs" and FileName "a.pdf" it reads "a.pdf
            ' (docs)".
            .Add("DisplayName", GetType(String), "FileName + ISNULL('  (' + FilePath +')', '')")
        End With
    End Function
#End Region

    ''' <summary>
    ''' Returns True when a quote other than this one already carries m_Broj in the numbering period
    ''' around _Datum.
    ''' </summary>
    Public Function BrojPostoji() As Boolean
        Using idbc As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                idbc.Open()
                Dim PocetakRazdoblja As New Date
                Dim KrajRazdoblja As New Date
                ' _Numeriranje 0 counts per year, 1 per month and 2 per day. For 15 March with
                ' value 1 the bounds are 1 March 00:00:00 and 31 March 23:59:59, and DaysInMonth
                ' keeps February at 28 or 29 days. Any other value leaves both bounds at the
                ' default Date.
                Select Case _Numeriranje
                    Case 0
                        PocetakRazdoblja = New Date(_Datum.Year, 1, 1, 0, 0, 0)
                        KrajRazdoblja = New Date(_Datum.Year, 12, 31, 23, 59, 59)
                    Case 1
                        PocetakRazdoblja = New Date(_Datum.Year, _Datum.Month, 1, 0, 0, 0)
                        KrajRazdoblja = New Date(_Datum.Year, _Datum.Month, Date.DaysInMonth(_Datum.Year, _Datum.Month), 23, 59, 59)
                    Case 2
                        PocetakRazdoblja = New Date(_Datum.Year, _Datum.Month, _Datum.Day, 0, 0, 0)
                        KrajRazdoblja = New Date(_Datum.Year, _Datum.Month, _Datum.Day, 23, 59, 59)
                End Select
                ' The start bound is included and the end bound is not, so a quote dated at midnight
                ' of the period's first day is counted.
                Using cmd As New SQLiteCommand("SELECT COUNT(*) FROM Ponude WHERE Datum >= " & Vratidatum(PocetakRazdoblja, True, False) & " AND datum < " & Vratidatum(KrajRazdoblja, True, False) & " AND Broj = " & m_Broj.ToString, idbc)
                If Uredi = 1 Then
                    cmd.CommandText &= " AND ID <> " & m_IDPonude.ToString
                End If
                ' COUNT(*) yields a single number. A missing or DBNull result is treated as no
                ' duplicate.
                Dim oRez As Object = cmd.ExecuteScalar
                If oRez IsNot Nothing Then
                    If Not oRez.Equals(DBNull.Value) Then
                        If CInt(oRez) > 0 Then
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
                End Using
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                idbc.Close()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Looks up opis as a code (JeSifra = 1) or as a name, returns the matching ID, and puts the
    ''' other of the two fields into VratiString. Tables are tried in this order: items, services,
    ''' normatives, finished products, then items by Dodatno. intartikal reports which one matched
    ''' as 1, 0, 2, 3 or 1. ByRef arguments that the matching branch does not assign keep the
    ''' caller's values.
    ''' </summary>
    Public Function TraziID(ByVal JeSifra As Integer, ByVal opis As String, ByRef VratiString As String, ByRef PorezID As Integer, ByRef PorezStopa As Decimal,
                        ByRef NabCijena As Decimal, ByRef MjeraID As Integer, ByRef Cijena As Decimal, ByRef intartikal As Integer, ByRef strDodatniTekst As String) As Integer
        Dim Rez() As DataRow
        Dim Uvjet As String
        If JeSifra = 1 Then
            ' Single quotes are doubled so that a value such as 12'A stays a valid filter literal.
            Uvjet = "Sifra = '" & opis.Replace("'", "''") & "'"
        Else
            Uvjet = "Naziv = '" & opis.Replace("'", "''") & "'"
        End If
        ' ArtikliSamoAktivniUnos limits the search to rows with Aktivan = 1.
        Rez = kGlavna.TablaArtikli.Select(IIf(bOpcijeTvrtka.ArtikliSamoAktivniUnos = True, Uvjet & " AND Aktivan = 1", Uvjet).ToString)
        ' Exactly one item must match. If two items share the value, the search falls through to
        ' services instead.
        If Rez.Length = 1 Then
            If JeSifra = 1 Then
                VratiString = Rez(0)("Naziv").ToString
            Else
                VratiString = Rez(0)("Sifra").ToString
            End If

            NabCijena = CDec(Rez(0)("NabCijena"))

            ' When Dodatno is null, the caller's strDodatniTekst is kept.
            If Not IsDBNull(Rez(0)("Dodatno")) Then
                strDodatniTekst = Rez(0)("Dodatno").ToString
            End If
            ' Converted prices are divided by _Tecaj / _TecajJedinica, so a Cijena of 75 at _Tecaj
            ' 750 per _TecajJedinica 100 becomes 75 / 7.5 = 10. PonudeCijeneMaloprodaja switches
            ' the source to MaloprodajnaCijena.
            If kGlavna.IDOsnovneValute <> _IDValuteZaArtikle Then
                If bOpcijeOperater.PonudeCijeneMaloprodaja = False Then
                    Cijena = CDec(Rez(0)("Cijena")) / (_Tecaj / _TecajJedinica)
                Else
                    Cijena = CDec(Rez(0)("MaloprodajnaCijena")) / (_Tecaj / _TecajJedinica)
                End If
            Else
                If bOpcijeOperater.PonudeCijeneMaloprodaja = False Then
                    Cijena = CDec(Rez(0)("Cijena"))
                Else
                    Cijena = CDec(Rez(0)("MaloprodajnaCijena"))
                End If
            End If

            PorezID = CInt(Rez(0)("IDPorez"))
            Dim RezP() As DataRow = kGlavna.TablaPorezi.Select("ID = " & PorezID.ToString, String.Empty)
            ' PorezStopa is set only when exactly one tax row has this ID; otherwise it keeps its
            ' incoming value.
            If RezP.Length = 1 Then
                PorezStopa = CDec(RezP(0)("StopaUkupno"))
            End If
            MjeraID = CInt(Rez(0)("IDMjera"))
            intartikal = 1
            Return CInt(Rez(0)("ID"))
        Else
            Rez = kGlavna.TablaUsluge.Select(IIf(bOpcijeTvrtka.UslugeSamoAktivniUnos = True, Uvjet & " AND Aktivan = 1", Uvjet).ToString)
            ' Unlike items, several matching services are allowed, and the first one is taken.
            If Rez.Length > 0 Then
                If JeSifra = 1 Then
                    VratiString = Rez(0)("Naziv").ToString
                Else
                    VratiString = Rez(0)("Sifra").ToString
                End If
                ' For services the purchase price is read from the same Cijena column used as the
                ' selling price.
                NabCijena = CDec(Rez(0)("Cijena"))
                If Not IsDBNull(Rez(0)("Dodatno")) Then
                    strDodatniTekst = Rez(0)("Dodatno").ToString
                End If

                If kGlavna.IDOsnovneValute <> _IDValuteZaArtikle Then
                    If bOpcijeOperater.PonudeCijeneMaloprodaja = False Then
                        Cijena = CDec(Rez(0)("Cijena")) / (_Tecaj / _TecajJedinica)
                    Else
                        Cijena = CDec(Rez(0)("MaloprodajnaCijena")) / (_Tecaj / _TecajJedinica)
                    End If
                Else
                    If bOpcijeOperater.PonudeCijeneMaloprodaja = False Then
                        Cijena = CDec(Rez(0)("Cijena"))
                    Else
                        Cijena = CDec(Rez(0)("MaloprodajnaCijena"))
                    End If
                End If

                PorezID = CInt(Rez(0)("IDPorez"))

                Dim RezP() As DataRow = kGlavna.TablaPorezi.Select("ID = " & PorezID.ToString, String.Empty)
                If RezP.Length = 1 Then
                    PorezStopa = CDec(RezP(0)("StopaUkupno"))
                End If
                MjeraID = CInt(Rez(0)("IDMjera"))
                intartikal = 0

                Return CInt(Rez(0)("ID"))
            Else
                ' Normatives ignore any Aktivan setting, read no Dodatno, and always take their
                ' price from Cijena whatever PonudeCijeneMaloprodaja says.
                Rez = kGlavna.TablicaNormativiPravi.Select(Uvjet)
                If Rez.Length > 0 Then
                    If JeSifra = 1 Then
                        VratiString = Rez(0)("Naziv").ToString
                    Else
                        VratiString = Rez(0)("Sifra").ToString
                    End If

                    NabCijena = kGlavna.DajNabavnuVrijednostPraviNormativ(CInt(Rez(0)("ID")))
                    If kGlavna.IDOsnovneValute <> _IDValuteZaArtikle Then
                        Cijena = CDec(Rez(0)("Cijena")) / (_Tecaj / _TecajJedinica)
                    Else
                        Cijena = CDec(Rez(0)("Cijena"))
                    End If

                    PorezID = CInt(Rez(0)("IDPorez"))

                    Dim RezP() As DataRow = kGlavna.TablaPorezi.Select("ID = " & PorezID.ToString, String.Empty)
                    If RezP.Length = 1 Then
                        PorezStopa = CDec(RezP(0)("StopaUkupno"))
                    End If
                    MjeraID = CInt(Rez(0)("IDMjera"))
                    intartikal = 2

                    Return CInt(Rez(0)("ID"))
                Else
                    ' Finished products are always limited to active rows. They come with both
                    ' prices at 0 and the tax ID from kGlavna.DajOsnovniIDPorez.
                    Rez = kGlavna.TablicaGotoviProizvodi.Select(Uvjet & " AND Aktivan = 1")
                    If Rez.Length > 0 Then
                        If JeSifra = 1 Then
                            VratiString = Rez(0)("Naziv").ToString
                        Else
                            VratiString = Rez(0)("Sifra").ToString
                        End If
                        If Not IsDBNull(Rez(0)("Dodatno")) Then
                            strDodatniTekst = Rez(0)("Dodatno").ToString
                        End If
                        NabCijena = 0

                        PorezID = kGlavna.DajOsnovniIDPorez()

                        Dim RezP() As DataRow = kGlavna.TablaPorezi.Select("ID = " & PorezID.ToString, String.Empty)
                        If RezP.Length = 1 Then
                            PorezStopa = CDec(RezP(0)("StopaUkupno"))
                        End If
                        MjeraID = CInt(Rez(0)("IDMjera"))

                        Cijena = 0

                        intartikal = 3

                        Return CInt(Rez(0)("ID"))
                    Else
                        'ako je moguće napravit unos po opisu za svaki artilk zasebno
                        Rez = kGlavna.TablaArtikli.Select(IIf(bOpcijeTvrtka.ArtikliSamoAktivniUnos = True, "Dodatno ='" & opis.Replace("'", "''") & "' AND Aktivan = 1", "Dodatno ='" & opis.Replace("'", "''") & "'").ToString)
                        If Rez.Length > 0 Then
                            If JeSifra = 1 Then
                                VratiString = Rez(0)("Naziv").ToString
                                opis = Rez(0)("Sifra").ToString
                            Else
                                VratiString = Rez(0)("Sifra").ToString
                                opis = Rez(0)("Naziv").ToString
                            End If
                            If Not IsDBNull(Rez(0)("Dodatno")) Then
                                strDodatniTekst = Rez(0)("Dodatno").ToString
                            End If
                            NabCijena = CDec(Rez(0)("NabCijena"))

                            If kGlavna.IDOsnovneValute <> _IDValuteZaArtikle Then
                                If bOpcijeOperater.PonudeCijeneMaloprodaja = False Then
                                    Cijena = CDec(Rez(0)("Cijena")) / (_Tecaj / _TecajJedinica)
                                Else
                                    Cijena = CDec(Rez(0)("MaloprodajnaCijena")) / (_Tecaj / _TecajJedinica)
                                End If
                            Else
                                If bOpcijeOperater.PonudeCijeneMaloprodaja = False Then
                                    Cijena = CDec(Rez(0)("Cijena"))
                                Else
                                    Cijena = CDec(Rez(0)("MaloprodajnaCijena"))
                                End If
                            End If

                            PorezID = CInt(Rez(0)("IDPorez"))
                            Dim RezP() As DataRow = kGlavna.TablaPorezi.Select("ID = " & PorezID.ToString, String.Empty)
                            If RezP.Length = 1 Then
                                PorezStopa = CDec(RezP(0)("StopaUkupno"))
                            End If
                            MjeraID = CInt(Rez(0)("IDMjera"))
                            intartikal = 1

                            Return CInt(Rez(0)("ID"))
                        Else
                            ' Nothing matched, so 0 is returned and no ByRef argument has been
                            ' touched.
                            Return 0
                        End If
                    End If
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Copies the partner's Rabat into the default of PopustPosto when DokumentUnosPopust is set,
    ''' or of RabatPosto otherwise, and sets the other default to 0. Defaults apply only to rows
    ''' added afterwards, so lines already in m_Tablica keep their percentages. If m_Partner is -1
    ''' or below, or no partner row matches, nothing changes.
    ''' </summary>
    Private Function TraziRabat() As Byte
        If m_Partner > -1 Then
            Dim rez() As DataRow = Module1.kGlavna.TablaPartneri.Select("ID = " & m_Partner.ToString, String.Empty)
            If rez.Length = 1 Then
                _PartnerRabat = CDec(rez(0)("Rabat"))
                If bOpcijeTvrtka.DokumentUnosPopust Then
                    m_Tablica.Columns("PopustPosto").DefaultValue = _PartnerRabat
                    m_Tablica.Columns("RabatPosto").DefaultValue = 0
                Else
                    m_Tablica.Columns("RabatPosto").DefaultValue = _PartnerRabat
                    m_Tablica.Columns("PopustPosto").DefaultValue = 0
                End If
                ' Odgoda is replaced only by a positive value. A value CInt cannot convert is
                ' ignored, and Odgoda keeps its previous value.
                Try
                    If CInt(rez(0)("Odgoda")) > 0 Then
                        Odgoda = CInt(rez(0)("Odgoda"))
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
    ''' Holds the value from the last TraziRabat call that found the partner.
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

    ''' <summary>
    ''' Gathers IDArtikal values by line type and passes them to kGlavna.ImaPopustiPartner for the
    ''' partner in the Partner property. An ID that appears on several lines is passed that many
    ''' times.
    ''' </summary>
    Public Function ImaPartnerRabateArtikli() As Boolean
        ' Rows are split by the artikal code as text: "1" for items, "0" for services. Rows with
        ' code 2 go in as normatives; code 3 is not passed on.
        Dim Artikli() As Integer = (From row In m_Tablica.Rows.OfType(Of DataRow)() Where row("artikal").ToString = "1" Select CType(row("IDArtikal"), Integer)).ToArray
        Dim Usluge() As Integer = (From row In m_Tablica.Rows.OfType(Of DataRow)() Where row("artikal").ToString = "0" Select CType(row("IDArtikal"), Integer)).ToArray
        Dim Usluge2() As Integer = (From row In m_Tablica.Rows.OfType(Of DataRow)() Where row("artikal").ToString = "2" Select CType(row("IDArtikal"), Integer)).ToArray
        Return kGlavna.ImaPopustiPartner(Partner, Artikli, Usluge, Usluge2)
    End Function

End Class
