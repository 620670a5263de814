' Builds the in-memory tables behind an invoice being edited, checks whether its number is already
' taken, resolves a typed code or name to an item, and applies a partner's discount.
' InicijalizirajTablice creates m_Tablica (line items), the file, tax and advance tables.
' TraziRabat writes column defaults into m_Tablica, so it depends on InicijalizirajTablice having
' run first. TraziID searches several kGlavna tables in a fixed order and fills its ByRef outputs
' from the first match. BrojPostoji either asks kFiskalizacija or counts matching rows in the
' local SQLite database.
Imports Baza.Toolkit
Imports Tipovi
Imports System.Data.SQLite
Imports System.ComponentModel

Partial Public Class NovaFaktura
    Implements IDisposable
    Implements INotifyPropertyChanged

#Region "Variables"


    'zapamti si koji je bio rabat, kad smijenis partnera da napravis update na police
#End Region

#Region "Funkcije"
    ''' <summary>
    ''' Each call replaces all four tables with new instances, so rows held in earlier instances are
    ''' not carried over. Nothing is assigned to the Byte result, so it returns 0.
    ''' </summary>
    Private Function InicijalizirajTablice() As Byte

        m_Tablica = New DataTable

        With m_Tablica.Columns
            .Clear()
            .Add("IDArtikal", GetType(Integer))
            .Add("Sifra", GetType(String))
            .Add("Naziv", GetType(String))
            .Add("DodatniTekst", GetType(String))
            .Add("Mjera", GetType(Integer))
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
            'dodatne kolone
            .Add("rbr", GetType(Integer))
            ' rbr numbers rows 1, 2, 3 in the order they are added. Values are not renumbered when
            ' a row is deleted, so gaps can remain.
            .Item("rbr").AutoIncrement = True
            .Item("rbr").AutoIncrementSeed = 1
            .Item("rbr").AutoIncrementStep = 1

            ' TraziID also reports kind 2 (real normative) and 3 (finished product) through
            ' intartikal, so this column can hold values beyond 0 and 1.
            .Add("artikal", GetType(Integer)) '0 == usluga, 1== artikal

            ' Dodatno1 to Dodatno8 hold text and Dodatno9 to Dodatno10 hold decimals, giving ten
            ' extra columns in all.
            For i As Integer = 1 To 8
                .Add("Dodatno" & i.ToString, GetType(String))
            Next

            For i As Integer = 9 To 10
                .Add("Dodatno" & i.ToString, GetType(Decimal))
            Next

            ' A row that lacks any of these non-null values fails when it is added. The defaults
            ' below (Kolicina 1, discount columns 0) let callers omit those fields. TraziRabat
            ' later replaces the RabatPosto and PopustPosto defaults with the partner's discount.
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
            .Item("Rabat").DefaultValue = 0
            .Item("PopustPosto").AllowDBNull = False
            .Item("PopustPosto").DefaultValue = 0
            .Item("Popust").AllowDBNull = False
            .Item("Popust").DefaultValue = 0
            .Item("PorezIznos").AllowDBNull = False
            .Item("artikal").AllowDBNull = False

            'pomocne kolone
            .Add("ID", GetType(Integer))
            .Add("IDArtikalDostavnica", GetType(Integer))
            .Add("MogucaKolicina", GetType(Decimal))


            ' RUC is the margin: net amount after discount minus purchase cost. ISNULL treats a
            ' missing CijenaNabava as zero. Example: IznosMinusPopust 90, CijenaNabava 6, Kolicina
            ' 10 gives 90 - 60 = 30.
            .Add("RUC", GetType(Decimal), "IznosMinusPopust - (ISNULL(CijenaNabava,0) * Kolicina)")

        End With

        ' Adding, editing and deleting a line all run the same handler, so one method reacts to
        ' every kind of change in the items table.
        AddHandler m_Tablica.RowChanged, AddressOf m_TablaArtikli_RowChanged
        AddHandler m_Tablica.RowDeleted, AddressOf m_TablaArtikli_RowChanged

        _TablicaDatoteke = New DataTable("Datoteke")

        With _TablicaDatoteke.Columns
            .Add("ID", GetType(Integer))
            .Add("FileName", GetType(String))
            .Add("FilePath", GetType(String))
            ' When FilePath is null, the concatenation yields null and ISNULL substitutes an empty
            ' string, leaving only FileName. Example: FileName "a.pdf" with FilePath "docs" shows
            ' "a.pdf  (docs)".
            .Add("DisplayName", GetType(String), "FileName + ISNULL('  (' + FilePath +')', '')")
        End With

        ' Each row summarises one tax rate. IDPorez cannot be null.
        m_TablicaPorezi = New DataTable("Porezi")
        With m_TablicaPorezi.Columns
            .Add("IDPorez", GetType(Integer))
            .Item("IDPorez").AllowDBNull = False
            .Add("Stopa", GetType(Decimal))
            .Add("Osnovica", GetType(Decimal))
            .Add("Iznos", GetType(Decimal))
        End With

        _TablicaAvansi = New DataTable("Avansi")
        With _TablicaAvansi.Columns
            .Add("ID", GetType(Integer))
            .Add("IDNacinPlacanja", GetType(Integer))
            .Add("IDStornirani", GetType(Integer))
        End With

    End Function

    ''' <summary>
    ''' Returns the advances table created by InicijalizirajTablice. It is Nothing until that method
    ''' has run.
    ''' </summary>
    Public Property TablicaAvansi As DataTable
        Get
            Return _TablicaAvansi
        End Get
        Set(value As DataTable)
        End Set
    End Property

    ''' <summary>
    ''' Returns True when m_Broj is already used in the year of _Datum. _Sustav 0 selects the
    ''' wholesale fiscalization flag and any other value selects the retail flag. The fiscal path is
    ''' used only when that flag is on and a business unit is set. Otherwise the local database is
    ''' counted.
    ''' </summary>
    Function BrojPostoji() As Boolean
        Dim Da As Boolean
        Dim Fiskalizacija As Boolean
        If kFiskalizacija IsNot Nothing Then
            If _Sustav = 0 Then
                Fiskalizacija = kFiskalizacija.FiskalizacijaVeleprodaja
            Else
                Fiskalizacija = kFiskalizacija.FiskalizacijaMaloprodaja
            End If
        End If

        If kFiskalizacija IsNot Nothing AndAlso kFiskalizacija.JePoslovnaJedinicaPostavljena AndAlso Fiskalizacija = True Then
            ' The fiscal check's result is negated, so its True means the number is free.
            Da = Not kFiskalizacija.ProvijeraBrojRacuna(_Sustav, m_Broj, _Datum)

        Else
            Using cn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
                Try
                    cn.Open()
                    ' strftime('%Y') yields the four-digit year as text, which is compared to
                    ' _Datum.Year as a string literal.
                    Dim sqlText = "SELECT COUNT(*) FROM Fakture " & _
                                    "WHERE strftime('%Y',Datum) = '" & _Datum.Year.ToString & "' AND " & _
                                    "Broj = " & m_Broj.ToString

                    ' When editing an existing invoice, its own row is excluded. Without this,
                    ' resaving it would report its own number as taken.
                    If Uredi = 1 Then
                        sqlText &= " AND ID <> " & m_IDFakture.ToString
                    End If

                    'SERIAL
                    If _Sustav = Enumi.iSustav.Maloprodaja Then
                        ' Retail invoices live in FaktureMalo. The table name is swapped in the
                        ' already-built text, so the WHERE clause is unchanged.
                        sqlText = sqlText.Replace("Fakture", "FaktureMalo")

                        'PROMJENA 29.03.2019, sve numeracije kreću od 1, pa je bilo potrebno napraviti funkcionalnost
                        If bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaOdJedan AndAlso bOpcijeTvrtka.FiskalizacijaNumeracijaMaloprodaja = True Then sqlText &= " AND Datum >= @Datum"

                    Else
                        ' When numbering has been restarted from one, only invoices dated on or
                        ' after the restart date count. Numbers issued before the restart are
                        ' therefore not treated as conflicts.
                        If bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaOdJedan AndAlso bOpcijeTvrtka.FiskalizacijaNumeracijaVeleprodaja = True Then sqlText &= " AND Datum >= @Datum"
                    End If

                    Dim cm As New SQLiteCommand(sqlText, cn)

                    If _Sustav = Enumi.iSustav.Maloprodaja Then
                        'SERIAL
                        If bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaOdJedan AndAlso bOpcijeTvrtka.FiskalizacijaNumeracijaMaloprodaja = True Then
                            ' The parameter is added under exactly the same conditions that
                            ' appended "@Datum" to the query, so it is bound only when referenced.
                            cm.Parameters.AddWithValue("@Datum", bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaDatum)
                        End If
                    Else
                        If bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaOdJedan AndAlso bOpcijeTvrtka.FiskalizacijaNumeracijaVeleprodaja = True Then
                            cm.Parameters.AddWithValue("@Datum", bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaDatum)
                        End If
                    End If


                    Dim x = cm.ExecuteScalar

                    ' A null or DBNull result is treated as "not used", the same as a count of
                    ' zero.
                    If x IsNot Nothing Then
                        If x.Equals(DBNull.Value) = False Then
                            If CInt(x) > 0 Then
                                Da = True
                            Else
                                Da = False
                            End If
                        Else
                            Da = False
                        End If
                    Else
                        Da = False
                    End If

                Catch ex As Exception
                    ' After an error the message is shown and Da keeps its default False, so the
                    ' number is reported as free.
                    MsgBox(ex.Message)
                Finally
                    cn.Close()
                End Try
            End Using
        End If
        Return Da
    End Function

    ''' <summary>
    ''' JeSifra 1 matches opis against Sifra, and any other value matches against Naziv. VratiString
    ''' receives the opposite field. The tables searched are articles, then services, then real
    ''' normatives, then finished products, then articles by Dodatno. The first table with a match
    ''' wins, and its first row is used. If nothing matches, the result is 0 and the ByRef outputs
    ''' keep the caller's values.
    ''' </summary>
    Public Function TraziID(ByVal JeSifra As Integer, ByRef opis As String,
                         ByRef VratiString As String, ByRef PorezID As Integer,
                         ByRef PorezStopa As Decimal, ByRef NabCijena As Decimal,
                         ByRef MjeraID As Integer, ByRef Cijena As Decimal, ByRef intartikal As Integer, Optional ByRef strDodatniTekst As String = Nothing) As Integer


        Dim Uvjet As String

        If JeSifra = 1 Then
            ' Single quotes are doubled so that text containing an apostrophe stays inside the
            ' DataTable filter literal.
            Uvjet = "Sifra = '" & opis.Replace("'", "''") & "'"
        Else
            Uvjet = "Naziv = '" & opis.Replace("'", "''") & "'"
        End If

        ' With ArtikliSamoAktivniUnos set, inactive articles are skipped. IIf returns Object,
        ' hence the ToString.
        Dim Redovi() As DataRow = kGlavna.TablaArtikli.Select(IIf(bOpcijeTvrtka.ArtikliSamoAktivniUnos, Uvjet & " AND Aktivan = 1", Uvjet).ToString)
        If Redovi.Length > 0 Then
            If JeSifra = 1 Then
                VratiString = Redovi(0)!Naziv.ToString
            Else
                VratiString = Redovi(0)!Sifra.ToString
            End If
            NabCijena = CDec(Redovi(0)!NabCijena)
            PorezID = CInt(Redovi(0)!IDPorez)

            ' strDodatniTekst is set only when Dodatno has a value, otherwise it keeps whatever
            ' the caller passed.
            If IsDBNull(Redovi(0)!Dodatno) = False Then strDodatniTekst = Redovi(0)!Dodatno.ToString

            Dim RedoviPorezi() As DataRow = kGlavna.TablaPorezi.Select("ID = " & PorezID.ToString, String.Empty)
            ' PorezStopa is set only when exactly one tax row has this ID. Otherwise it keeps the
            ' caller's value.
            If RedoviPorezi.Length = 1 Then PorezStopa = CDec(RedoviPorezi(0)!StopaUkupno)

            MjeraID = CInt(Redovi(0)!IDMjera)

            ' Wholesale takes the Cijena column and retail takes MaloprodajnaCijena. intartikal 1
            ' marks an article.
            If _Sustav = Enumi.iSustav.Veleprodaja Then
                Cijena = CDec(Redovi(0)!Cijena)
            Else
                Cijena = CDec(Redovi(0)!MaloprodajnaCijena)
            End If
            intartikal = 1
            TraziID = CInt(Redovi(0)!ID)
            Exit Function
        End If


        Redovi = kGlavna.TablaUsluge.Select(IIf(bOpcijeTvrtka.UslugeSamoAktivniUnos, Uvjet & " AND Aktivan = 1", Uvjet).ToString)
        If Redovi.Length > 0 Then
            If JeSifra = 1 Then
                VratiString = Redovi(0)!Naziv.ToString
            Else
                VratiString = Redovi(0)!Sifra.ToString
            End If

            If IsDBNull(Redovi(0)!Dodatno) = False Then strDodatniTekst = Redovi(0)!Dodatno.ToString

            ' For services the purchase price comes from the Cijena column, the same column used
            ' as the wholesale selling price.
            NabCijena = CDec(Redovi(0)!Cijena)
            PorezID = CInt(Redovi(0)!IDPorez)

            Dim RedoviPorezi() As DataRow = kGlavna.TablaPorezi.Select("ID = " & PorezID.ToString, String.Empty)
            If RedoviPorezi.Length = 1 Then PorezStopa = CDec(RedoviPorezi(0)!StopaUkupno)

            MjeraID = CInt(Redovi(0)!IDMjera)

            If _Sustav = Enumi.iSustav.Veleprodaja Then
                Cijena = CDec(Redovi(0)!Cijena)
            Else
                Cijena = CDec(Redovi(0)!MaloprodajnaCijena)
            End If
            intartikal = 0
            TraziID = CInt(Redovi(0)!ID)
            Exit Function
        End If


        'trazimo u pravim normativima
        Redovi = kGlavna.TablicaNormativiPravi.Select(Uvjet)
        If Redovi.Length > 0 Then
            If JeSifra = 1 Then
                VratiString = Redovi(0)!Naziv.ToString
            Else
                VratiString = Redovi(0)!Sifra.ToString
            End If

            NabCijena = kGlavna.DajNabavnuVrijednostPraviNormativ(CInt(Redovi(0)!ID))
            PorezID = CInt(Redovi(0)!IDPorez)
            Dim RedoviPorezi() As DataRow = kGlavna.TablaPorezi.Select("ID = " & PorezID.ToString, String.Empty)
            If RedoviPorezi.Length = 1 Then PorezStopa = CDec(RedoviPorezi(0)!StopaUkupno)

            MjeraID = CInt(Redovi(0)!IDMjera)
            Cijena = CDec(Redovi(0)!Cijena)
            intartikal = 2
            TraziID = CInt(Redovi(0)!ID)
            Exit Function
        End If


        'trazimo u gotovim proizvodima
        Redovi = kGlavna.TablicaGotoviProizvodi.Select(Uvjet & " AND Aktivan = 1")
        If Redovi.Length > 0 Then
            If JeSifra = 1 Then
                VratiString = Redovi(0)!Naziv.ToString
            Else
                VratiString = Redovi(0)!Sifra.ToString
            End If

            If IsDBNull(Redovi(0)!Dodatno) = False Then strDodatniTekst = Redovi(0)!Dodatno.ToString

            NabCijena = 0
            PorezID = kGlavna.DajOsnovniIDPorez()
            Dim RedoviPorezi() As DataRow = kGlavna.TablaPorezi.Select("ID = " & PorezID.ToString, String.Empty)
            If RedoviPorezi.Length = 1 Then PorezStopa = CDec(RedoviPorezi(0)!StopaUkupno)

            MjeraID = CInt(Redovi(0)!IDMjera)
            Cijena = 0
            intartikal = 3
            TraziID = CInt(Redovi(0)!ID)
            Exit Function
        End If


        '14.03.2017
        'Cilj je izvući sifru/naziv ako je unescen u polje dodatni podatak
        Redovi = kGlavna.TablaArtikli.Select(IIf(bOpcijeTvrtka.ArtikliSamoAktivniUnos, "Dodatno ='" & opis.Replace("'", "''") & "'" & " AND Aktivan = 1", "Dodatno ='" & opis.Replace("'", "''") & "'").ToString)
        If Redovi.Length > 0 Then
            If JeSifra = 1 Then
                VratiString = Redovi(0)!Naziv.ToString
                opis = Redovi(0)!Sifra.ToString
            Else
                VratiString = Redovi(0)!Sifra.ToString
                opis = Redovi(0)!Naziv.ToString
            End If

            If IsDBNull(Redovi(0)!Dodatno) = False Then strDodatniTekst = Redovi(0)!Dodatno.ToString

            NabCijena = CDec(Redovi(0)!NabCijena)
            PorezID = CInt(Redovi(0)!IDPorez)

            Dim RedoviPorezi() As DataRow = kGlavna.TablaPorezi.Select("ID = " & PorezID.ToString, String.Empty)
            If RedoviPorezi.Length = 1 Then PorezStopa = CDec(RedoviPorezi(0)!StopaUkupno)

            MjeraID = CInt(Redovi(0)!IDMjera)

            If _Sustav = Enumi.iSustav.Veleprodaja Then
                Cijena = CDec(Redovi(0)!Cijena)
            Else
                Cijena = CDec(Redovi(0)!MaloprodajnaCijena)
            End If
            intartikal = 1
            TraziID = CInt(Redovi(0)!ID)
            Exit Function
        End If


    End Function

    ''' <summary>
    ''' Runs only for m_Partner above -1 and exactly one matching partner row. The partner's Rabat
    ''' is stored and becomes the default for either PopustPosto or RabatPosto, depending on
    ''' DokumentUnosPopust, while the other default is reset to 0. Only rows added afterwards pick
    ''' up the new defaults; existing rows keep their values.
    ''' </summary>
    Private Function TraziRabat() As Byte
        'trazi rabat za partnera
        'zapamti rabat kod partnera, za slucaj da se snizi rabat zauvijek, da na polici zna da moze radit update

        If m_Partner > -1 Then
            Dim x() As DataRow = kGlavna.TablaPartneri.Select("ID = " & m_Partner.ToString, String.Empty)
            If x.Length = 1 Then

                _PartnerRabat = CDec(x(0)!Rabat)

                If bOpcijeTvrtka.DokumentUnosPopust = True Then
                    m_Tablica.Columns("PopustPosto").DefaultValue = _PartnerRabat
                    m_Tablica.Columns("RabatPosto").DefaultValue = 0
                Else
                    m_Tablica.Columns("RabatPosto").DefaultValue = _PartnerRabat
                    m_Tablica.Columns("PopustPosto").DefaultValue = 0
                End If

                Try
                    ' Odgoda is replaced only by a positive value. A failed conversion, such as a
                    ' DBNull, is swallowed and leaves Odgoda unchanged.
                    If CInt(x(0)!Odgoda) > 0 Then
                        Odgoda = CInt(x(0)!Odgoda)
                    End If
                Catch ex As Exception

                End Try
            End If
        End If
    End Function

#End Region

#Region "Propertys"
    Public Property StariPartner As Integer
        Get
            Return _StariPartner
        End Get
        Set(value As Integer)
            _StariPartner = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the discount last read by TraziRabat. It is not reset when the partner is not found.
    ''' </summary>
    Public ReadOnly Property PartnerRabat() As Decimal
        Get
            Return _PartnerRabat
        End Get
    End Property
    ''' <summary>
    ''' Plain storage for the discount remembered before a partner change, alongside StariPartner.
    ''' </summary>
    Public Property StariRabat() As Decimal
        Get
            Return _StariRabat
        End Get
        Set(value As Decimal)
            _StariRabat = value
        End Set
    End Property
#End Region

End Class
