' Builds new offer objects and fills their item table for several starting points: a blank offer,
' an instalment sale, a periodic template, an existing offer loaded by ID, or a copy of another
' offer. Most constructors take a number from NoviBroj, form _MojID from that number and the year,
' and keep raising Broj until the key is neither in kGlavna.IntegeriPonude nor reported by
' BrojPostoji, then reserve it. On the periodic path, UcitajPeriodicni reads the template header
' and its item lines into m_Tablica with computed amounts, and PostelajArtikleZaPeriodicni appends
' the instalment text to each item name. mjenjam stays True while loading, and the due date
' _DatumValute is _Datum plus m_Odgoda days.
Imports System.ComponentModel
Imports System.Data.SQLite

#Disable Warning IDE0079 ' Remove unnecessary suppression

Partial Public Class NovaPonuda
    Implements IDisposable, INotifyPropertyChanged


    ''' <summary>
    ''' Starts at -1 and is overwritten with the template's IDPartner in UcitajPeriodicni.
    ''' </summary>
    Private m_Partner As Integer = -1
    ''' <summary>
    ''' Days from _Datum to _DatumValute; with 15, the due date falls 15 days after the offer date.
    ''' Constructors seed it from bOpcijeTvrtka.PonudaVrijediDo, and UcitajPeriodicni replaces it
    ''' with the template's Odgoda.
    ''' </summary>
    Private m_Odgoda As Integer = 0


    Private _BrojDodatno As String = String.Empty
    ''' <summary>
    ''' Numbering mode and start value come either from constructor arguments or, for instalment
    ''' sales, from bOpcijeTvrtka.
    ''' </summary>
    Private _Numeriranje As Integer = 0
    Private _NumerStart As Integer = 1
    Private _Komentar As String = String.Empty


    Private _Model As String = "00"
    Private _PozivNaBroj As String = String.Empty
    Private _Izradio As String = String.Empty
    Private _StariPartner As Integer = -1

    ''' <summary>
    ''' Runs two queries on one connection: a single header row for _IDPeriodicnog, then the item
    ''' lines of its base period. m_Tablica must already exist, so callers run InicijalizirajTablice
    ''' first. Errors only show a message box, so rows added before a failure stay in the table.
    ''' </summary>
    Public Function UcitajPeriodicni() As Byte
        Dim idPeriodOsnovni As Integer
        Uredi = 0
        Using conn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                ' Set for the whole load and cleared in Finally, so code that checks mjenjam can
                ' tell loading apart from user edits.
                mjenjam = True
                conn.Open()
                Dim strSQL As String = String.Empty
                ' PutaIzvrseno counts how often this template has already run. Because of the
                ' INNER JOIN, a template without a PeriodOsnovni row returns nothing, and
                ' idPeriodOsnovni stays 0.
                strSQL = "SELECT IDPartner, Odgoda, PeriodOsnovni.ID, BoolArtikliTekst, DodatniTekstArtikli,(SELECT COUNT(*) FROM PeriodicniIzvrseno WHERE IDPeriodicni=Periodicni.ID) AS PutaIzvrseno, BrojIzvrsiti FROM Periodicni INNER JOIN PeriodOsnovni ON Periodicni.ID = IDPeriod WHERE Periodicni.ID = @IDPeriod"
                Dim cmd As New SQLiteCommand(strSQL, conn)
                cmd.Parameters.AddWithValue("@IDPeriod", _IDPeriodicnog)
                Dim reader As SQLiteDataReader = cmd.ExecuteReader(CommandBehavior.SingleRow)
                Dim red As DataRow
                Dim rbr As Integer
                If reader.Read() Then
                    With reader
                        m_Partner = .GetInt32(0)
                        m_Odgoda = .GetInt32(1)
                        idPeriodOsnovni = .GetInt32(2)
                        ' The flag column turns on the name suffix only if it is numeric and above
                        ' zero; for example "1" enables it, while "0" or non-numeric text leaves
                        ' the defaults.
                        If Not .IsDBNull(3) AndAlso IsNumeric(.Item(3)) AndAlso CInt(.Item(3)) > 0 Then
                            bArtikliNaziv = True
                            If Not .IsDBNull(4) Then
                                strArtikliNaziv = .Item(4).ToString
                            End If
                        End If
                        If Not .IsDBNull(5) Then
                            ' The next instalment is the number already executed plus one: three
                            ' recorded runs give _RataBroj 4.
                            _RataBroj = CInt(.Item(5)) + 1
                        End If
                        If Not .IsDBNull(6) Then
                            _UkupnoBrojRata = CInt(.Item(6))
                        End If
                    End With
                End If
                ' The reader must be closed before the same command object is reused for the item
                ' query.
                reader.Close()

                ' artikal picks the source table for each line: 0 reads Usluge, 1 reads Artikli, 2
                ' reads NormativPravi. For type 2, Mjera and TBP come from IDMjera and IDPorez,
                ' and only type 1 has a nonzero purchase price.
                strSQL = "SELECT IDArtikal, CASE artikal WHEN 0 THEN (SELECT Sifra FROM Usluge WHERE ID = IDArtikal) WHEN 1 THEN (SELECT Sifra FROM Artikli WHERE ID = IDArtikal) WHEN 2 THEN (SELECT Sifra FROM NormativPravi WHERE ID = IDArtikal) END AS Sifra, CASE artikal WHEN 0 THEN (SELECT Naziv FROM Usluge WHERE ID = IDArtikal) WHEN 1 THEN (SELECT Naziv FROM Artikli WHERE ID = IDArtikal) WHEN 2 THEN (SELECT Naziv FROM NormativPravi WHERE ID = IDArtikal) END AS Naziv, CASE artikal WHEN 0 THEN (SELECT Mjera FROM Usluge WHERE ID = IDArtikal) WHEN 1 THEN (SELECT Mjera FROM Artikli WHERE ID = IDArtikal) WHEN 2 THEN (SELECT IDMjera FROM NormativPravi WHERE ID = IDArtikal) END AS Mjera, CASE artikal WHEN 0 THEN (SELECT tbp FROM Usluge WHERE ID = IDArtikal) WHEN 1 THEN (SELECT TBP FROM Artikli WHERE ID = IDArtikal) WHEN 2 THEN (SELECT IDPorez FROM NormativPravi WHERE ID = IDArtikal) END AS TBP, CASE artikal WHEN 0 THEN (SELECT Stopa FROM Usluge INNER JOIN Porezi ON Usluge.tbp = Porezi.ID WHERE Usluge.ID = IDArtikal) WHEN 1 THEN (SELECT Stopa FROM Artikli INNER JOIN Porezi ON Artikli.TBP = Porezi.ID WHERE Artikli.ID = IDArtikal) WHEN 2 THEN (SELECT Stopa FROM NormativPravi INNER JOIN Porezi ON NormativPravi.IDPorez = Porezi.ID WHERE NormativPravi.ID = IDArtikal) END AS PorezStopa, CASE artikal WHEN 0 THEN 0 WHEN 1 THEN (SELECT NabCijena FROM Artikli INNER JOIN Porezi ON Artikli.TBP = Porezi.ID WHERE Artikli.ID = IDArtikal) WHEN 2 THEN 0 END AS CijenaNabava, CASE artikal WHEN 0 THEN (SELECT Cijena FROM Usluge WHERE ID = IDArtikal) WHEN 1 THEN (SELECT Cijena FROM Artikli WHERE ID = IDArtikal) WHEN 2 THEN (SELECT Cijena FROM NormativPravi WHERE ID = IDArtikal) END AS Cijena, Kolicina, RabatPosto, artikal, rbr, DodatniTekst, SkontoPosto  FROM PeriodOsnovniArtikli WHERE IDPeriodOsnovni = @IDPeriodZaArtikle ORDER BY rbr"
                cmd.CommandText = strSQL
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@IDPeriodZaArtikle", idPeriodOsnovni)
                ' CloseConnection closes the connection when the reader is closed below. The Using
                ' block disposes it in any case.
                reader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                red = Nothing
                rbr = 1
                With reader
                    While .Read()
                        red = m_Tablica.NewRow()
                        red("IDArtikal") = .Item("IDArtikal")
                        red("Sifra") = .Item("Sifra")
                        red("Naziv") = .Item("Naziv")
                        red("Mjera") = .Item("Mjera")
                        red("TBP") = .Item("TBP")
                        red("PorezStopa") = .Item("PorezStopa")
                        red("CijenaNabava") = .Item("CijenaNabava")
                        ' The catalogue price goes into NabCijena, while the Cijena column is
                        ' later recomputed as the price after rabat.
                        red("NabCijena") = .Item("Cijena")
                        red("Kolicina") = .Item("Kolicina")
                        red("RabatPosto") = .Item("RabatPosto")
                        red("PopustPosto") = .Item("SkontoPosto")
                        red("DodatniTekst") = .Item("DodatniTekst")
                        ' In strict mode, every step except the tax is rounded to
                        ' PonudaCijenaDecimala with the ZaokruzivanjeDecimala mode; otherwise full
                        ' decimal precision is kept. Example with 2 decimals: NabCijena 10,
                        ' RabatPosto 15, Kolicina 3, PopustPosto 10, PorezStopa 25 gives Rabat
                        ' 1.50, Cijena 8.50, Iznos 25.50, Popust 2.55, IznosMinusPopust 22.95,
                        ' PorezIznos 5.7375, Ukupno 28.6875, RabatIznos 4.50 and NabavaIznos
                        ' 30.00.
                        If bOpcijeTvrtka.StriktnoRacunanje Then
                            ' CDec throws on a NULL field, for example when a CASE subquery finds
                            ' no catalogue row. The Catch then ends loading at that line.
                            If CDec(red("RabatPosto")) > 0 Then
                                red("Rabat") = Math.Round(CDec(red("NabCijena")) / 100 * CDec(red("RabatPosto")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            Else
                                red("Rabat") = 0
                            End If
                            red("Cijena") = Math.Round(CDec(red("NabCijena")) - CDec(red("Rabat")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            red("Iznos") = Math.Round(CDec(red("Cijena")) * CDec(red("Kolicina")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            If CDec(red("PopustPosto")) > 0 Then
                                red("Popust") = Math.Round(CDec(red("Iznos")) / 100 * CDec(red("PopustPosto")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            Else
                                red("Popust") = 0
                            End If
                            red("IznosMinusPopust") = Math.Round(CDec(red("Iznos")) - CDec(red("Popust")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            If CDec(red("PorezStopa")) > 0 Then
                                ' Tax stays unrounded in both branches, so Ukupno can carry more
                                ' decimals than the prices.
                                red("PorezIznos") = CDec(red("IznosMinusPopust")) / 100 * CDec(red("PorezStopa"))
                            Else
                                red("PorezIznos") = 0
                            End If
                            red("rbr") = .Item("rbr")
                            red("artikal") = .Item("artikal")
                            red("Ukupno") = CDec(red("PorezIznos")) + CDec(red("IznosMinusPopust"))
                            red("RabatIznos") = Math.Round(CDec(red("Rabat")) * CDec(red("Kolicina")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            ' NabavaIznos multiplies the list price NabCijena, not CijenaNabava,
                            ' by the quantity.
                            red("NabavaIznos") = Math.Round(CDec(red("NabCijena")) * CDec(red("Kolicina")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        Else
                            If CDec(red("RabatPosto")) > 0 Then
                                red("Rabat") = CDec(red("NabCijena")) / 100 * CDec(red("RabatPosto"))
                            Else
                                red("Rabat") = 0
                            End If
                            red("Cijena") = CDec(red("NabCijena")) - CDec(red("Rabat"))
                            red("Iznos") = CDec(red("Cijena")) * CDec(red("Kolicina"))
                            If CDec(red("PopustPosto")) > 0 Then
                                red("Popust") = CDec(red("Iznos")) / 100 * CDec(red("PopustPosto"))
                            Else
                                red("Popust") = 0
                            End If
                            red("IznosMinusPopust") = CDec(red("Iznos")) - CDec(red("Popust"))
                            If CDec(red("PorezStopa")) > 0 Then
                                red("PorezIznos") = CDec(red("IznosMinusPopust")) / 100 * CDec(red("PorezStopa"))
                            Else
                                red("PorezIznos") = 0
                            End If
                            red("rbr") = .Item("rbr")
                            red("artikal") = .Item("artikal")
                            red("Ukupno") = CDec(red("PorezIznos")) + CDec(red("IznosMinusPopust"))
                            red("RabatIznos") = CDec(red("Rabat")) * CDec(red("Kolicina"))
                            red("NabavaIznos") = CDec(red("NabCijena")) * CDec(red("Kolicina"))
                        End If
                        ' Replaces the stored rbr with a consecutive number in ORDER BY rbr order,
                        ' so stored values 2, 5 and 9 become 1, 2 and 3.
                        red("rbr") = rbr
                        rbr += 1
                        m_Tablica.Rows.Add(red)
                    End While
                    .Close()
                End With
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                mjenjam = False
                ' Runs even after an error, with mjenjam already False. It passes one synthetic
                ' Add event with no row, so the row-changed handler runs once for the whole load.
                m_TablaArtikli_RowChanged(Nothing, New DataRowChangeEventArgs(Nothing, DataRowAction.Add))
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Database counterpart of PostelajArtikleZaPeriodicni. It uses SQL concatenation to append the
    ''' filled-in suffix, with no separating space, to every PonudaArtikli row of IDPonude. With
    ''' strArtikliNaziv " rata &lt;RATA&gt;/&lt;BROJ_RATA&gt;", _RataBroj 4 and _UkupnoBrojRata 12,
    ''' each name gains " rata 4/12".
    ''' </summary>
    Public Function PostelajArtikleZaPeriodicniUBazi() As Byte
        If bArtikliNaziv And strArtikliNaziv.Length > 0 Then
            Dim tekst As String = strArtikliNaziv.Replace("<RATA>", _RataBroj.ToString).Replace("<RATA_UKUPNO>", _UkupnoBrojRata.ToString).Replace("<BROJ_RATA>", _UkupnoBrojRata.ToString)
            Using conn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
                Try
                    conn.Open()
                    Dim cmd As New SQLiteCommand("UPDATE PonudaArtikli SET Naziv=Naziv || @Naziv WHERE IDPonuda = @IDPonuda", conn)
                    cmd.Parameters.AddWithValue("@Naziv", tekst)
                    cmd.Parameters.AddWithValue("@IDPonuda", IDPonude)
                    cmd.ExecuteNonQuery()
                Catch ex As Exception
                    MsgBox(ex.Message)
                Finally
                    mjenjam = False
                    m_TablaArtikli_RowChanged(Nothing, New DataRowChangeEventArgs(Nothing, DataRowAction.Add))
                End Try
            End Using
        End If
    End Function

    ''' <summary>
    ''' Appends a space and the filled-in suffix to the Naziv of each row already in m_Tablica. An
    ''' empty table, a cleared flag or an empty template changes nothing.
    ''' </summary>
    Public Function PostelajArtikleZaPeriodicni() As Byte
        If bArtikliNaziv And strArtikliNaziv.Length > 0 Then
            For i As Integer = 0 To m_Tablica.Rows.Count - 1
                Dim tekst As String = strArtikliNaziv.Replace("<RATA>", _RataBroj.ToString).Replace("<RATA_UKUPNO>", _UkupnoBrojRata.ToString).Replace("<BROJ_RATA>", _UkupnoBrojRata.ToString)
                m_Tablica.Rows(i)("Naziv") = m_Tablica.Rows(i)("Naziv").ToString & " " & tekst
            Next
        End If
    End Function

    ''' <summary>
    ''' Instalment-sale constructor. It reserves a new number first and then loads the instalment,
    ''' so if UcitajRatu fails the exception is thrown after the key is already in IntegeriPonude.
    ''' </summary>
    Public Sub New(prodajaRate As Boolean, id_prodaja_rate As Integer, rata_broj As Integer)

        mjenjam = True
        _JeProdajaRate = prodajaRate
        _IDProdajaRate = id_prodaja_rate
        _RataBroj = rata_broj

        InicijalizirajTablice()

        _Numeriranje = bOpcijeTvrtka.NumeriranjeRacuna
        _NumerStart = bOpcijeTvrtka.NumeriranjeStart
        _Datum = Now

        _StariDatum = _Datum

        NoviBroj()
        m_Odgoda = bOpcijeTvrtka.PonudaVrijediDo

        ' The key is the number followed by the year, so Broj 42 gives "42" followed by the
        ' four-digit year.
        _MojID = m_Broj.ToString & _Datum.Year.ToString

        ' While the key is taken in this process, raise Broj, skip any numbers BrojPostoji
        ' reports, and rebuild the key until a free one is found.
        Do Until Not kGlavna.IntegeriPonude.Contains(_MojID)
            Broj += 1
            Do Until Not BrojPostoji()
                Broj += 1
            Loop
            _MojID = m_Broj.ToString & _Datum.Year.ToString
        Loop
        ' Adding the key reserves it, so later constructors in the same process move past this
        ' number.
        kGlavna.IntegeriPonude.Add(_MojID)

        mjenjam = False

        If _JeProdajaRate Then
            If Not UcitajRatu() Then Throw New Exception("Greška kod učitavanja rate !!!")
            PostelajArtikleZaProdajuNaRate()
        End If
        ' Computed last, so it uses whatever m_Odgoda holds after the instalment is loaded.
        _DatumValute = _Datum.AddDays(m_Odgoda)
    End Sub
    ''' <summary>
    ''' Blank-offer constructor. _DatumValute is set to _Datum directly, so the due date equals the
    ''' offer date here. The tables are created only after the number is reserved.
    ''' </summary>
    Public Sub New(numer As Integer, start As Integer)
        _Datum = Now
        _StariDatum = _Datum
        _Numeriranje = numer
        _NumerStart = start
        _DatumValute = _Datum
        m_Odgoda = bOpcijeTvrtka.PonudaVrijediDo
        NoviBroj()

        _MojID = m_Broj.ToString & _Datum.Year.ToString

        Do Until Not kGlavna.IntegeriPonude.Contains(_MojID)
            Broj += 1
            Do Until Not BrojPostoji()
                Broj += 1
            Loop
            _MojID = m_Broj.ToString & _Datum.Year.ToString
        Loop
        kGlavna.IntegeriPonude.Add(_MojID)

        InicijalizirajTablice()

    End Sub

    ''' <summary>
    ''' The two Byte parameters only select this overload and are not read. The tables must exist
    ''' before UcitajPeriodicni fills them, and the due date uses the template's Odgoda loaded
    ''' there. UcitajPeriodicni clears mjenjam in its Finally, so the name suffixing runs with
    ''' mjenjam False until this constructor clears it again.
    ''' </summary>
    Public Sub New(numer As Integer, start As Integer, ID_PERIODICNOG As Integer, nesto As Byte, jOSnesto As Byte)
        mjenjam = True
        InicijalizirajTablice()
        _IDPeriodicnog = ID_PERIODICNOG
        _JePeriodcni = True

        _Numeriranje = numer
        _NumerStart = start
        _Datum = Now
        _StariDatum = _Datum
        m_Odgoda = bOpcijeTvrtka.PonudaVrijediDo
        NoviBroj()
        _MojID = m_Broj.ToString & _Datum.Year.ToString

        ' This overload checks and reserves the key in IntegeriPonude.
        Do Until Not kGlavna.IntegeriPonude.Contains(_MojID)
            Broj += 1
            Do Until Not BrojPostoji()
                Broj += 1
            Loop
            _MojID = m_Broj.ToString & _Datum.Year.ToString
        Loop
        kGlavna.IntegeriPonude.Add(_MojID)

        UcitajPeriodicni()
        PostelajArtikleZaPeriodicni()
        _DatumValute = _Datum.AddDays(m_Odgoda)
        mjenjam = False
    End Sub

    Private _MojID As String
    ''' <summary>
    ''' Exposes the reservation key. Setting it does not change the entries in
    ''' kGlavna.IntegeriPonude.
    ''' </summary>
    Public Property MojID As String
        Get
            Return _MojID
        End Get
        Set(value As String)
            _MojID = value
        End Set
    End Property

    ''' <summary>
    ''' Opens an existing offer without reserving a new number. The due date is derived from
    ''' whatever _Datum and m_Odgoda hold after UcitajPonudu.
    ''' </summary>
    Public Sub New(numer As Integer, start As Integer, ID As Integer)
        _Numeriranje = numer
        _NumerStart = start
        mjenjam = True
        InicijalizirajTablice()
        UcitajPonudu(ID)
        _DatumValute = _Datum.AddDays(m_Odgoda)
    End Sub

    ''' <summary>
    ''' Reserves a fresh number and key like the blank constructor, then fills the offer from IDLIKE
    ''' through UcitajPonuduLIKE. The nesto parameter only selects the overload.
    ''' </summary>
    Public Sub New(numer As Integer, start As Integer, IDLIKE As Integer, nesto As Byte)

        mjenjam = True
        InicijalizirajTablice()
        _Numeriranje = numer
        _NumerStart = start
        _Datum = Now
        _StariDatum = _Datum
        m_Odgoda = bOpcijeTvrtka.PonudaVrijediDo
        NoviBroj()

        _MojID = m_Broj.ToString & _Datum.Year.ToString

        Do Until Not kGlavna.IntegeriPonude.Contains(_MojID)
            Broj += 1
            Do Until Not BrojPostoji()
                Broj += 1
            Loop
            _MojID = m_Broj.ToString & _Datum.Year.ToString
        Loop
        kGlavna.IntegeriPonude.Add(_MojID)

        UcitajPonuduLIKE(IDLIKE)

        _DatumValute = _Datum.AddDays(m_Odgoda)
        mjenjam = False
    End Sub
    Private disposedValue As Boolean = False        ' To detect redundant calls
    ''' <summary>
    ''' Suffix template for item names. &lt;RATA&gt; becomes the instalment number, and both
    ''' &lt;RATA_UKUPNO&gt; and &lt;BROJ_RATA&gt; become the total instalment count.
    ''' </summary>
    Private strArtikliNaziv As String = String.Empty
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged


    ''' <summary>
    ''' Raises PropertyChanged with the given property name as the event argument.
    ''' </summary>
    Private Sub NotifyPropertyChanged(info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub
End Class
