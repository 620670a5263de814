' Lists documents that can be matched to a bank statement line, and shows the line items of the
' one the user picks. The constructor builds four tables, loads every candidate document through
' one big SQLite UNION query, and builds the first filter expression. Setting the document type,
' partner or either date only rebuilds FilterString and raises FilterPromijenjen; the database is
' not queried again. Setting SelektiraniID reloads TablicaArtikli for that document, using the
' current VrstaDokumenta to pick the item table. IDs listed in kBankeIzvodi's ignore lists are
' left out at load time.
Imports System.ComponentModel
Imports System.Data.SQLite
''' <summary>
''' Kopija Baza.OdabirRacuna, ali generira samo racune koji nisu spareni s računima koji su POSPREMLJENI
''' </summary>
Public Class BankaIzvodiOdabirRacuna
    Implements IDisposable
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Holds one row per candidate document plus a trailing "Slobodan" row; its column order must
    ''' match the query in PopuniRacune, because values are copied by position.
    ''' </summary>
    Private _TablicaRacuni As DataTable
    Public Property TablicaRacuni() As DataTable
        Get
            Return _TablicaRacuni
        End Get
        Set(ByVal value As DataTable)
            _TablicaRacuni = value
            NotifyPropertyChanged("TablicaRacuni")
        End Set
    End Property

    Private _TablicaArtikli As DataTable
    Public Property TablicaArtikli() As DataTable
        Get
            Return _TablicaArtikli
        End Get
        Set(ByVal value As DataTable)
            _TablicaArtikli = value
            NotifyPropertyChanged("TablicaArtikli")
        End Set
    End Property

    Private _TablicaPartneri As DataTable
    Public Property TablicaPartneri() As DataTable
        Get
            Return _TablicaPartneri
        End Get
        Set(ByVal value As DataTable)
            _TablicaPartneri = value
            NotifyPropertyChanged("TablicaPartneri")
        End Set
    End Property

    Private _TablicaVrstaDokument As DataTable
    Public Property TablicaVrstaDokument() As DataTable
        Get
            Return _TablicaVrstaDokument
        End Get
        Set(ByVal value As DataTable)
            _TablicaVrstaDokument = value
            NotifyPropertyChanged("TablicaVrstaDokument")
        End Set
    End Property

    ''' <summary>
    ''' Document type code 0 to 7, the same code as the Vrsta column and the IDs in
    ''' TablicaVrstaDokument; it also decides which item table PopuniArtikle reads.
    ''' </summary>
    Private _VrstaDokumenta As Integer
    Public Property VrstaDokumenta() As Integer
        Get
            Return _VrstaDokumenta
        End Get
        Set(ByVal value As Integer)
            _VrstaDokumenta = value
            NotifyPropertyChanged("VrstaDokumenta")
            ' Rebuilds the filter only; TablicaRacuni keeps its rows, and TablicaArtikli is not
            ' reloaded until SelektiraniID is set again.
            Me.Filter()
        End Set
    End Property

    ''' <summary>
    ''' -1 means no partner restriction and matches the "Svi partneri" row that
    ''' InicijalizirajTablice puts first in TablicaPartneri.
    ''' </summary>
    Private _Partner As Integer = -1
    Public Property Partner() As Integer
        Get
            Return _Partner
        End Get
        Set(ByVal value As Integer)
            _Partner = value
            NotifyPropertyChanged("Partner")
            Me.Filter()
        End Set
    End Property

    ''' <summary>
    ''' Defaults to 1 January of the current year; Filter uses only the date part.
    ''' </summary>
    Private _DatumOd As Date = New Date(Now.Year, 1, 1)
    Public Property DatumOd() As Date
        Get
            Return _DatumOd
        End Get
        Set(ByVal value As Date)
            _DatumOd = value
            NotifyPropertyChanged("DatumOd")
            Me.Filter()
        End Set
    End Property

    ''' <summary>
    ''' Defaults to the end of today; Filter forces 23:59:59 on whatever date is set.
    ''' </summary>
    Private _DatumDo As Date = New Date(Now.Year, Now.Month, Now.Day, 23, 59, 59)
    Public Property DatumDo() As Date
        Get
            Return _DatumDo
        End Get
        Set(ByVal value As Date)
            _DatumDo = value
            NotifyPropertyChanged("DatumDo")
            Me.Filter()
        End Set
    End Property

    Private _FilterString As String
    ''' <summary>
    ''' Assigning this property directly does not call Filter; Filter writes the backing field and
    ''' signals through FilterPromijenjen rather than PropertyChanged.
    ''' </summary>
    Public Property FilterString() As String
        Get
            Return _FilterString
        End Get
        Set(ByVal value As String)
            _FilterString = value
            NotifyPropertyChanged("FilterString")
        End Set
    End Property

    Private _SelektiraniID As Integer
    ''' <summary>
    ''' A value of -1, such as the "Slobodan" row's ID, clears the item list instead of querying.
    ''' </summary>
    Public Property SelektiraniID() As Integer
        Get
            Return _SelektiraniID
        End Get
        Set(ByVal value As Integer)
            _SelektiraniID = value
            NotifyPropertyChanged("SelektiraniID")
            ' PopuniArtikle reads _VrstaDokumenta, so VrstaDokumenta must already hold the
            ' selected document's type before this ID is set.
            Me.PopuniArtikle()
        End Set
    End Property

    ''' <summary>
    ''' Uvjet: računi koji nisu pospremljeni
    ''' </summary>
    Private Function PopuniRacune() As Byte
        ' The reader below is opened with CloseConnection, and the Using block disposes the
        ' connection even if the query fails.
        Using SQLconn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)

            Try
                ' BeginLoadData pauses notifications and constraint checks while the rows are
                ' replaced; EndLoadData in Finally restores them on every path, including errors.
                Me._TablicaRacuni.BeginLoadData()
                Me._TablicaRacuni.Rows.Clear()
                SQLconn.Open()
                ' Each SELECT in the UNION returns the same 18 columns in the same order, with a
                ' literal type code in column 16 (0 to 7). That code is distinct per document
                ' kind, so UNION's duplicate removal never merges rows from different tables. The
                ' result column names come from this first SELECT, which is why Broj and
                ' BrojDodatno can be read by name later. The due date adds Odgoda days to the
                ' document date.
                Dim SQLComm As New SQLiteCommand("SELECT Fakture.ID, Broj, date(datum) AS Datum, date(datum,'+' || Odgoda || ' days'), Partneri.ID, Naziv, Adresa, Mjesto, Model, PozivBroj, Iznos, Fakture.Rabat, Ukupno, Porez, Sveukupno, 0, Placeno, BrojDodatno FROM Fakture LEFT OUTER JOIN Partneri ON Fakture.Partner = Partneri.ID WHERE  storno = 0  ", SQLconn)

                ' Each ignore clause must be appended straight after its own SELECT, before the
                ' next " UNION", so that it lands in that SELECT's WHERE. The trailing spaces in
                ' the WHERE text keep the appended "AND" separated.
                If kBankeIzvodi IsNot Nothing AndAlso kBankeIzvodi.IgnorirajIDFakture IsNot Nothing AndAlso kBankeIzvodi.IgnorirajIDFakture.Count > 0 Then
                    SQLComm.CommandText &= "AND Fakture.ID NOT IN " & kBankeIzvodi.GenerirajIgnorirajString(kBankeIzvodi.IgnorirajIDFakture)
                End If
                SQLComm.CommandText &= " UNION SELECT FaktureMalo.ID, Broj, date(datum), date(datum,'+' || Odgoda || ' days'), Partneri.ID, Naziv, Adresa, Mjesto, Model, PozivBroj, Iznos, FaktureMalo.Rabat, Ukupno, Porez, Sveukupno, 1, Placeno, BrojDodatno FROM FaktureMalo LEFT OUTER JOIN Partneri ON FaktureMalo.Partner = Partneri.ID WHERE  storno = 0  "
                If kBankeIzvodi IsNot Nothing AndAlso kBankeIzvodi.IgnorirajIDFaktureMalo IsNot Nothing AndAlso kBankeIzvodi.IgnorirajIDFaktureMalo.Count > 0 Then
                    SQLComm.CommandText &= "AND FaktureMalo.ID NOT IN " & kBankeIzvodi.GenerirajIgnorirajString(kBankeIzvodi.IgnorirajIDFaktureMalo)
                End If
                '2
                SQLComm.CommandText &= " UNION SELECT Dostavnice.ID, Broj, date(datum) AS Datum, date(datum,'+' || Odgoda || ' days'), Partneri.ID, Naziv, Adresa, Mjesto, null, null, Iznos, Dostavnice.Rabat, Ukupno, Porez, Sveukupno, 2, -1, BrojDodatno FROM Dostavnice LEFT OUTER JOIN Partneri ON Dostavnice.Partner = Partneri.ID WHERE  storno = 0 AND IDFaktura  IS  NULL "
                If kBankeIzvodi IsNot Nothing AndAlso kBankeIzvodi.IgnorirajIDOtpremnice IsNot Nothing AndAlso kBankeIzvodi.IgnorirajIDOtpremnice.Count > 0 Then
                    SQLComm.CommandText &= "AND Dostavnice.ID NOT IN " & kBankeIzvodi.GenerirajIgnorirajString(kBankeIzvodi.IgnorirajIDOtpremnice)
                End If
                '3
                SQLComm.CommandText &= " UNION SELECT DostavniceMalo.ID, Broj, date(datum) AS Datum, date(datum,'+' || Odgoda || ' days'), Partneri.ID, Naziv, Adresa, Mjesto, null, null, Iznos, DostavniceMalo.Rabat, Ukupno, Porez, Sveukupno, 3,  -1, BrojDodatno FROM DostavniceMalo LEFT OUTER JOIN Partneri ON DostavniceMalo.Partner = Partneri.ID WHERE  storno = 0 AND IDFaktura  IS NULL "
                If kBankeIzvodi IsNot Nothing AndAlso kBankeIzvodi.IgnorirajIDOtpremniceMalo IsNot Nothing AndAlso kBankeIzvodi.IgnorirajIDOtpremniceMalo.Count > 0 Then
                    SQLComm.CommandText &= "AND DostavniceMalo.ID NOT IN " & kBankeIzvodi.GenerirajIgnorirajString(kBankeIzvodi.IgnorirajIDOtpremniceMalo)
                End If
                '4
                SQLComm.CommandText &= " UNION SELECT Ponude.ID, Broj, date(datum), date(datum,'+' || Odgoda || ' days'), Partneri.ID, Naziv, Adresa, Mjesto, Model, PozivBroj, Iznos, Ponude.Rabat, Ukupno, Porez, Sveukupno, 4,  -1, BrojDodatno FROM Ponude LEFT OUTER JOIN Partneri ON Ponude.Partner = Partneri.ID WHERE  storno = 0 AND (select count(*) FROM fakture WHERE IDPonuda=Ponude.ID and storno=0)= 0 AND (select count(*) FROM faktureMalo WHERE IDPonuda=Ponude.ID AND storno = 0)= 0 "
                If kBankeIzvodi IsNot Nothing AndAlso kBankeIzvodi.IgnorirajIDPonuda IsNot Nothing AndAlso kBankeIzvodi.IgnorirajIDPonuda.Count > 0 Then
                    SQLComm.CommandText &= "AND Ponude.ID NOT IN " & kBankeIzvodi.GenerirajIgnorirajString(kBankeIzvodi.IgnorirajIDPonuda)
                End If
                '5
                SQLComm.CommandText &= " UNION SELECT UFakture.ID, Broj, date(datum), date(datum,'+' || Odgoda || ' days'), Partneri.ID, Naziv, Adresa, Mjesto, Model, PozivBroj, Kupovni, UFakture.Rabat, Ukupno, Porez, Sveukupno, 5, Placeno, null FROM UFakture LEFT OUTER JOIN Partneri ON UFakture.Partner = Partneri.ID WHERE  storno = 0  "
                If kBankeIzvodi IsNot Nothing AndAlso kBankeIzvodi.IgnorirajIDUFakture IsNot Nothing AndAlso kBankeIzvodi.IgnorirajIDUFakture.Count > 0 Then
                    SQLComm.CommandText &= "AND UFakture.ID NOT IN " & kBankeIzvodi.GenerirajIgnorirajString(kBankeIzvodi.IgnorirajIDUFakture)
                End If
                '6
                SQLComm.CommandText &= " UNION SELECT DostavniceDobavljaca.ID, Broj, date(datum), date(datum,'+' || Odgoda|| ' days'), Partneri.ID, Naziv, Adresa, Mjesto, NULL, NULL, Kupovni, DostavniceDobavljaca.Rabat, Ukupno, Porez, Sveukupno, 6,  -1,null FROM DostavniceDobavljaca LEFT OUTER JOIN Partneri ON DostavniceDobavljaca.Partner = Partneri.ID WHERE  storno = 0 AND IDUFaktura  IS NULL "
                If kBankeIzvodi IsNot Nothing AndAlso kBankeIzvodi.IgnorirajIDDostavniceDobavljaca IsNot Nothing AndAlso kBankeIzvodi.IgnorirajIDDostavniceDobavljaca.Count > 0 Then
                    SQLComm.CommandText &= "AND DostavniceDobavljaca.ID NOT IN " & kBankeIzvodi.GenerirajIgnorirajString(kBankeIzvodi.IgnorirajIDDostavniceDobavljaca)
                End If
                '7

                SQLComm.CommandText &= " UNION SELECT Narudzbenica.ID, Broj, date(datum), date(datum,'+' || VrijediDana  || ' days'), Partneri.ID, Naziv, Adresa, Mjesto, NULL, NULL, NULL, NULL, NULL, NULL, NULL, 7,  -1,null FROM Narudzbenica LEFT OUTER JOIN Partneri ON Narudzbenica.IDPartner = Partneri.ID WHERE  storno = 0 AND IDUFaktura IS NULL AND IDDostavnicaDobavljaca IS NULL "
                If kBankeIzvodi IsNot Nothing AndAlso kBankeIzvodi.IgnorirajIDNarudzbenice IsNot Nothing AndAlso kBankeIzvodi.IgnorirajIDNarudzbenice.Count > 0 Then
                    SQLComm.CommandText &= "AND Narudzbenica.ID NOT IN " & kBankeIzvodi.GenerirajIgnorirajString(kBankeIzvodi.IgnorirajIDNarudzbenice)
                End If

                Dim SQLReader As SQLiteDataReader = SQLComm.ExecuteReader(CommandBehavior.CloseConnection)
                Dim novired As DataRow = Nothing
                Dim x As String
                'ID", "Broj", "Datum", "DatumValute", "PartnerID", "PartnerNaziv", "PartnerAdresa", "PartnerMjesto", "Model", "PozivNaBroj", "Iznos", "Popust", "Ukupno", "Porez", "Sveukupno", "Vrsta", "Placeno
                With SQLReader
                    Do While .Read()
                        novired = Me._TablicaRacuni.NewRow()
                        ' Copies reader columns 0 to 16 into table columns 0 to 16 (ID through
                        ' Placeno); Broj lands in BrojInt. The last reader column, BrojDodatno,
                        ' has no table column and is only read by name below.
                        For ii As Integer = 0 To .FieldCount - 2
                            novired(ii) = .Item(ii)
                        Next
                        'PartnerGenerirano
                        x = novired("PartnerNaziv").ToString
                        If novired("PartnerAdresa").ToString.Length > 0 Or novired("PartnerMjesto").ToString.Length > 0 Then
                            x &= vbNewLine
                            If novired("PartnerAdresa").ToString.Length > 0 Then
                                x &= novired("PartnerAdresa").ToString
                                If novired("PartnerMjesto").ToString.Length > 0 Then
                                    x &= ", " & novired("PartnerMjesto").ToString
                                End If
                            Else
                                x &= novired("PartnerMjesto").ToString
                            End If
                        End If
                        novired("PartnerGenerirano") = x
                        'BrojGenerirano
                        Select Case CInt(novired("Vrsta"))
                            Case 0, 1, 4 'SLUŽBENI RAČUNI ili ponude
                                Select Case bOpcijeTvrtka.NumeriranjeRacuna
                                    Case 0
                                        ' The "00#" format pads to at least three digits, so Broj
                                        ' 7 gives "007" followed by "/" and the four-digit year;
                                        ' Broj 1234 stays "1234".
                                        novired("BrojGenerirano") = Format(.Item("Broj"), "00#") & "/" & Format(novired("Datum"), "yyyy")
                                    Case 1
                                        ' Produces year, dash, two-digit month and padded number
                                        ' with no separator, for example Broj 7 in March gives the
                                        ' year, then "-03007".
                                        novired("BrojGenerirano") = Format(novired("Datum"), "yyyy") & "-" & Format(novired("Datum"), "MM") & Format(.Item("Broj"), "00#")
                                    Case 2

                                        ' Template tags are delimited by angle brackets, so "<G>"
                                        ' and "<GG>" never overlap and the replacement order is
                                        ' safe. Month and day names come from the current culture.
                                        If bOpcijeTvrtka.NumeriranjeCustomString.Length > 0 Then
                                            x = bOpcijeTvrtka.NumeriranjeCustomString
                                            x = x.Replace("<G>", Format(novired("Datum"), "%y"))
                                            x = x.Replace("<GG>", Format(novired("Datum"), "yy"))
                                            x = x.Replace("<GGG>", Format(novired("Datum"), "yyy"))
                                            x = x.Replace("<GGGG>", Format(novired("Datum"), "yyyy"))
                                            x = x.Replace("<M>", Format(novired("Datum"), "%M"))
                                            x = x.Replace("<MM>", Format(novired("Datum"), "MM"))
                                            x = x.Replace("<MMM>", Format(novired("Datum"), "MMM"))
                                            x = x.Replace("<MMMM>", Format(novired("Datum"), "MMMM"))
                                            x = x.Replace("<D>", Format(novired("Datum"), "%d"))
                                            x = x.Replace("<DD>", Format(novired("Datum"), "dd"))
                                            x = x.Replace("<DDD>", Format(novired("Datum"), "ddd"))
                                            x = x.Replace("<DDDD>", Format(novired("Datum"), "dddd"))
                                            x = x.Replace("<B>", .Item("Broj").ToString)

                                            ' Handles padded number tags, where n letters B pad
                                            ' Broj to n digits. For example, <BBB> becomes format
                                            ' "00#", so Broj 7 gives 007, and <BBBBB> gives 00007.
                                            ' Tags start at two Bs. A tag longer than the
                                            ' template cannot occur, which bounds the loop.
                                            For ii As Integer = 1 To x.Length - 1
                                                Dim zamjena As String = "<"
                                                For jj As Integer = 0 To ii
                                                    zamjena &= "B"
                                                Next
                                                zamjena &= ">"

                                                Dim formatString As String = String.Empty
                                                For jj As Integer = 0 To ii - 1
                                                    formatString &= "0"
                                                Next
                                                formatString &= "#"
                                                x = x.Replace(zamjena, Format(.Item("Broj"), formatString))
                                            Next
                                            ' When BrojDodatno is null, the <DODATNO> tag stays in
                                            ' the generated number unchanged.
                                            If Not IsDBNull(.Item("BrojDodatno")) Then
                                                x = x.Replace("<DODATNO>", .Item("BrojDodatno").ToString)
                                            End If

                                            novired("BrojGenerirano") = x
                                        Else
                                            ' An empty custom template falls back to the same
                                            ' number/year form as setting 0.
                                            novired("BrojGenerirano") = Format(.Item("Broj"), "00#") & "/" & Format(novired("Datum"), "yyyy")
                                        End If
                                    ' Any other numbering setting leaves BrojGenerirano as DBNull
                                    ' for these rows.
                                    Case Else
                                End Select

                            Case Else '2,3,5,6,7 ostali dokumenti
                                novired("BrojGenerirano") = Format(.Item("Broj"), "00#") & "/" & Format(novired("Datum"), "yyyy")
                        End Select

                        Me._TablicaRacuni.Rows.Add(novired)
                    Loop
                    .Close()
                End With
                ' Adds an unlinked "Slobodan" choice with ID -1 after the documents. It is skipped
                ' if the load throws before this point.
                novired = Me._TablicaRacuni.NewRow()
                novired("ID") = -1
                novired("BrojInt") = -1
                novired("PartnerID") = -1
                novired("Vrsta") = 0
                novired("BrojGenerirano") = "Slobodan"
                Me._TablicaRacuni.Rows.Add(novired)
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical, "Popunjavanje računa - Greška")
            Finally
                Me._TablicaRacuni.EndLoadData()
            End Try
        End Using
    End Function


    ''' <summary>
    ''' Must run before PopuniRacune and Filter, which both assume these tables exist. The column
    ''' positions here are what the positional copies in PopuniRacune and PopuniArtikle rely on.
    ''' </summary>
    Private Function InicijalizirajTablice() As Byte
        Me._TablicaRacuni = New DataTable("Racuni")
        With Me._TablicaRacuni.Columns
            .Add("ID", GetType(Integer))
            .Add("BrojInt", GetType(Integer))
            .Add("Datum", GetType(Date))
            .Add("DatumValute", GetType(Date))
            .Add("PartnerID", GetType(Integer))
            .Add("PartnerNaziv", GetType(String))
            .Add("PartnerAdresa", GetType(String))
            .Add("PartnerMjesto", GetType(String))
            .Add("Model", GetType(String))
            .Add("PozivNaBroj", GetType(String))
            .Add("Iznos", GetType(System.Decimal))
            .Add("Popust", GetType(System.Decimal))
            .Add("Ukupno", GetType(System.Decimal))
            .Add("Porez", GetType(System.Decimal))
            .Add("Sveukupno", GetType(System.Decimal))
            .Add("Vrsta", GetType(Integer))
            .Add("Placeno", GetType(Integer))
            .Add("BrojGenerirano", GetType(String))
            .Add("PartnerGenerirano", GetType(String))
        End With

        Me._TablicaPartneri = New DataTable("Partneri")
        With Me._TablicaPartneri.Columns
            .Add("ID", GetType(Integer))
            .Add("Naziv", GetType(String))
        End With
        ' The -1 row is what leaves Partner unfiltered; the remaining partners are copied from
        ' kGlavna.TablaPartneri, sorted by Naziv.
        Me._TablicaPartneri.Rows.Add(-1, "Svi partneri")
        With Me._TablicaPartneri
            For Each red As DataRow In kGlavna.TablaPartneri.Select(String.Empty, "Naziv")
                .Rows.Add(red("ID"), red("Naziv"))

            Next
        End With

        ' The IDs 0 to 7 match the type literals in the PopuniRacune UNION and the cases in
        ' PopuniArtikle; TextInfo holds a short noun form per type.
        Me._TablicaVrstaDokument = New DataTable("VrstaDokument")
        With Me._TablicaVrstaDokument.Columns
            .Add("ID", GetType(Integer))
            .Add("Naziv", GetType(String))
            .Add("TextInfo", GetType(String))
        End With
        With Me._TablicaVrstaDokument
            .Rows.Add(0, "Veleprodajni računi", "račun")
            .Rows.Add(1, "Maloprodajni računi", "račun")
            .Rows.Add(2, "Otpremnice - veleprodaja", "otpremnicu")
            .Rows.Add(3, "Otpremnice - maloprodaja", "otpremnicu")
            .Rows.Add(4, "Ponude kupcima", "ponudu")
            .Rows.Add(5, "Ulazni računi", "račun")
            .Rows.Add(6, "Dostavnice dobavljača", "dostavnicu")
            .Rows.Add(7, "Narudžbenice", "narudžbenicu")
        End With

        ' The nine query columns fill the first nine columns in order; rbr is then overwritten
        ' with a running row number.
        Me._TablicaArtikli = New DataTable("Artikli")
        With Me._TablicaArtikli.Columns
            .Clear()
            .Add("Sifra", GetType(String))
            .Add("Naziv", GetType(String))
            .Add("Kolicina", GetType(System.Decimal))
            .Add("NabCijena", GetType(System.Decimal))
            .Add("Rabat", GetType(System.Decimal))
            .Add("Cijena", GetType(System.Decimal))
            .Add("Iznos", GetType(System.Decimal))
            .Add("Porez", GetType(System.Decimal))
            .Add("Ukupno", GetType(System.Decimal))
            .Add("rbr", GetType(Integer))
        End With

    End Function

    ''' <summary>
    ''' Clears and reloads the selected document's items. The item table is chosen by
    ''' _VrstaDokumenta, not by the selected row's own Vrsta.
    ''' </summary>
    Public Function PopuniArtikle() As Byte
        If Me._SelektiraniID > -1 Then
            Using SQLconn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
                Try
                    ' The rows are cleared before the query runs, so a failed query leaves the
                    ' list empty rather than stale.
                    Me._TablicaArtikli.Rows.Clear()
                    SQLconn.Open()

                    Dim brojacredaka As Integer = 1

                    Dim SQLString As String = String.Empty


                    Select Case Me._VrstaDokumenta
                        Case 0
                            SQLString = "SELECT Sifra, Naziv, Kolicina, NabCijena, Rabat, Cijena, (Cijena * Kolicina), PorezIznos, " & _
                                         "Ukupno FROM FakturaArtikli WHERE IDFaktura = " & Me._SelektiraniID.ToString & " ORDER BY rbr"
                        Case 1
                            SQLString = "SELECT Sifra, Naziv, Kolicina, NabCijena, Rabat, Cijena, (Cijena * Kolicina), PorezIznos, " & _
                                        "Ukupno FROM FakturaArtikliMalo WHERE IDFaktura = " & Me._SelektiraniID.ToString & " ORDER BY rbr"
                        Case 2
                            SQLString = "SELECT Sifra, Naziv, Kolicina, NabCijena, Rabat, Cijena, (Cijena * Kolicina), PorezIznos, " & _
                                        "Ukupno FROM DostavnicaArtikli WHERE IDDostavnica = " & Me._SelektiraniID.ToString & " ORDER BY rbr"
                        Case 3
                            SQLString = "SELECT Sifra, Naziv, Kolicina, NabCijena, Rabat, Cijena, (Cijena * Kolicina), PorezIznos, " & _
                                         "Ukupno FROM DostavnicaMaloArtikli WHERE IDDostavnica = " & Me._SelektiraniID.ToString & " ORDER BY rbr"
                        Case 4
                            SQLString = "SELECT Sifra, Naziv, Kolicina, NabCijena, Rabat, Cijena, (Cijena * Kolicina), PorezIznos, " & _
                                         "Ukupno FROM PonudaArtikli WHERE IDPonuda = " & Me._SelektiraniID.ToString & " ORDER BY rbr"


                        Case 5 'ulazni računi
                            ' For incoming invoices, Kupovna fills the NabCijena column and
                            ' NabCijena fills the Cijena column. ifnull turns missing codes, names
                            ' and tax into empty text or 0, so the total becomes the net amount
                            ' plus 0.
                            SQLString = "SELECT ifnull(Sifra,''),  ifnull(Naziv,''), Kolicina, Kupovna, Rabat, NabCijena, (NabCijena * Kolicina), " & _
                                      " ifnull(PorezNabava,0), ifnull( (NabCijena * Kolicina) + ifnull(PorezNabava,0),0) " & _
                                      "FROM UFaktureArtikli WHERE IDUFaktura  = " & Me._SelektiraniID.ToString & " ORDER BY rbr"
                        Case 6
                            SQLString = "SELECT Sifra,  Naziv, Kolicina, Kupovna, Rabat, NabCijena, (NabCijena * Kolicina), " & _
                                      " PorezNabava, (NabCijena * Kolicina) + PorezNabava " & _
                                       "FROM DostavniceDobavljacaArtikli WHERE IDDostavnica  =" & Me._SelektiraniID.ToString & " ORDER BY rbr"

                        Case 7
                            ' Orders have no discount or tax columns, so those come back as NULL
                            ' and the total equals NabCijena times Kolicina.
                            SQLString = "SELECT Sifra, Naziv, Kolicina, NabCijena, NULL, NabCijena, NabCijena*Kolicina, NULL, NabCijena*Kolicina  " & _
                                      "FROM NarudzbenicaArtikli WHERE IDNarudzbenica =" & Me._SelektiraniID.ToString & " ORDER BY rbr"

                    End Select

                    Dim SQLReader As SQLiteDataReader = New SQLiteCommand(SQLString, SQLconn).ExecuteReader(CommandBehavior.CloseConnection)
                    Dim novired As DataRow = Nothing
                    With SQLReader
                        Do While .Read()
                            novired = Me._TablicaArtikli.NewRow()
                            For I As Integer = 0 To .FieldCount - 1
                                ' Copies by position; the ninth value goes into Ukupno, and rbr at
                                ' index 9 is set separately.
                                novired(I) = .Item(I)
                            Next
                            novired("rbr") = brojacredaka
                            Me._TablicaArtikli.Rows.Add(novired)
                            brojacredaka += 1
                        Loop
                        .Close()
                    End With
                Catch ex As Exception
                    MsgBox(ex.Message)
                Finally
                    SQLconn.Close()
                End Try
            End Using
        Else
            Me._TablicaArtikli.Rows.Clear()
        End If

    End Function

    ''' <summary>
    ''' Builds a DataTable expression over TablicaRacuni's Datum, PartnerID and Vrsta columns. The
    ''' date range runs from 00:00:00 on DatumOd to 23:59:59 on DatumDo, with the literals produced
    ''' by Vratidatum. For example, with Partner 12 and type 5, the expression ends " AND PartnerID
    ''' = 12 AND Vrsta = 5".
    ''' </summary>
    Public Function Filter() As Byte
        Dim DatumOdP As Date = New Date(Me._DatumOd.Year, Me._DatumOd.Month, Me._DatumOd.Day, 0, 0, 0)
        Dim DatumDoP As Date = New Date(Me._DatumDo.Year, Me._DatumDo.Month, Me._DatumDo.Day, 23, 59, 59)
        Dim pomvar As String = "Datum"
        Me._FilterString = pomvar & " >= " & Vratidatum(DatumOdP, False, True) & " AND " & pomvar & " <= " & Vratidatum(DatumDoP, True, True)
        If Me._Partner > -1 Then '-1 je svi
            Me._FilterString &= " AND PartnerID = " & Me._Partner.ToString
        End If
        ' The type condition is always added, so only one document kind is visible at a time.
        Me._FilterString &= " AND Vrsta = " & Me._VrstaDokumenta.ToString
        ' The only change signal for FilterString; listeners must re-read it here.
        RaiseEvent FilterPromijenjen()

    End Function


    ''' <summary>
    ''' Raised every time Filter runs, including once from the constructor before any handler can be
    ''' attached.
    ''' </summary>
    Public Event FilterPromijenjen()

    ''' <summary>
    ''' Public, so callers can also raise PropertyChanged for any property name.
    ''' </summary>
    Public Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(info))
    End Sub


    'IDisposable
    Private disposedValue As Boolean

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The class holds no connections between calls, since each query opens and disposes its
        ' own, so disposal only records the flag.
        If Not Me.disposedValue Then


        End If
        Me.disposedValue = True
    End Sub


    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        ' Skips finalization for this instance once Dispose has run.
        GC.SuppressFinalize(Me)
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub New()

        ' Order matters: the tables must exist before PopuniRacune fills TablicaRacuni, and Filter
        ' then sets the first FilterString from the default dates, partner -1 and type 0.
        Me.InicijalizirajTablice()
        Me.PopuniRacune()
        Me.Filter()


    End Sub

End Class
