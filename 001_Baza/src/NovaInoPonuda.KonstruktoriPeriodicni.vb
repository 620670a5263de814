' Builds NovaInoPonuda instances and fills their item table from several sources: blank, a stored
' quote, a copied quote, an installment sale, or a recurring template read from SQLite. Most
' constructors draw a fresh number with NoviBroj, turn it into a number-plus-year key and register
' it in kGlavna.IntegeriPonude, stepping past keys already listed there. The recurring path runs
' UcitajPeriodicni to load the header and items into m_Tablica, then PostelajArtikleZaPeriodicni
' to append installment text to item names. PostelajIDValuteZaArtikle rescales item prices by the
' exchange rate and recomputes every derived amount. The flag mjenjam is held True while loading.
Imports System.Data.SQLite
Imports Serilog

Partial Public Class NovaInoPonuda
    Implements IDisposable, ComponentModel.INotifyPropertyChanged
    ''' <summary>
    ''' Stays -1 until a partner is loaded; UcitajPeriodicni takes it from the template row.
    ''' </summary>
    Private m_Partner As Integer = -1
    ''' <summary>
    ''' Days added to _Datum to get _DatumValute; constructors seed it from PonudaVrijediDo, and
    ''' UcitajPeriodicni replaces it with the template's Odgoda.
    ''' </summary>
    Private m_Odgoda As Integer = 0

    Private _BrojDodatno As String = String.Empty
    ''' <summary>
    ''' Numbering mode and start value, passed in or copied from bOpcijeTvrtka by the constructors.
    ''' </summary>
    Private _Numeriranje As Integer = 0
    Private _NumerStart As Integer = 1

    Private _Komentar As String = String.Empty
    Private _DatumValute As Date

    Private _IDValuta As Integer = -1
    ''' <summary>
    ''' _Tecaj divided by _TecajJedinica is the factor PostelajIDValuteZaArtikle applies to prices;
    ''' both start at 1, so the factor starts at 1.
    ''' </summary>
    Private _Tecaj As Decimal = 1
    Private _TecajJedinica As Decimal = 1
    Private _IspisJezik As Integer = -1

    ''' <summary>
    ''' Currency the item prices are expressed in; PostelajIDValuteZaArtikle compares it with
    ''' kGlavna.IDOsnovneValute to choose the conversion direction.
    ''' </summary>
    Private _IDValuteZaArtikle As Integer = -1

    Private _Model As String = "00"
    Private _PozivNaBroj As String = String.Empty
    Private _Izradio As String = String.Empty
    Private _StariPartner As Integer = -1

    Private disposedValue As Boolean = False        ' To detect redundant calls

    ''' <summary>
    ''' Text appended to item names for recurring quotes; it may hold the placeholders &lt;RATA&gt;,
    ''' &lt;RATA_UKUPNO&gt; and &lt;BROJ_RATA&gt;.
    ''' </summary>
    Private strArtikliNaziv As String = String.Empty


    ''' <summary>
    ''' Loads the recurring template _IDPeriodicnog with two queries on one connection. The header
    ''' query fixes the partner, the delay, the base period ID and the installment counters. The
    ''' items of that base period are then added to m_Tablica with their prices worked out. On any
    ''' exception it shows the message and returns, but the Finally block still clears mjenjam and
    ''' calls m_TablaArtikli_RowChanged once with an Add action.
    ''' </summary>
    Public Function UcitajPeriodicni() As Byte
        Uredi = 0
        Using veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                mjenjam = True
                veza.Open()

                Dim sTemp As String = String.Empty
                ' PutaIzvrseno counts the rows in PeriodicniIzvrseno for this template, so the
                ' next installment number is that count plus one.
                Dim sSQL As String = "SELECT IDPartner, Odgoda, PeriodOsnovni.ID, BoolArtikliTekst, DodatniTekstArtikli,(SELECT COUNT(*) FROM PeriodicniIzvrseno WHERE IDPeriodicni=Periodicni.ID) AS PutaIzvrseno, BrojIzvrsiti FROM Periodicni INNER JOIN PeriodOsnovni ON Periodicni.ID = IDPeriod WHERE Periodicni.ID = @IDPeriod"
                Dim naredba As New SQLiteCommand(sSQL, veza)
                Dim citac As SQLiteDataReader
                naredba.Parameters.AddWithValue("@IDPeriod", _IDPeriodicnog)

                ' SingleRow means only the first matching row is read. If no row matches, the
                ' fields keep their values and IDPeriodicni stays 0, so items are looked up for ID
                ' 0.
                citac = naredba.ExecuteReader(CommandBehavior.SingleRow)
                Dim IDPeriodicni As Integer

                If citac.Read Then
                    With citac
                        m_Partner = .GetInt32(0)
                        m_Odgoda = .GetInt32(1)
                        IDPeriodicni = .GetInt32(2)
                        ' BoolArtikliTekst counts as on only when it is a number above zero; NULL
                        ' or non-numeric values leave bArtikliNaziv untouched.
                        If Not .IsDBNull(3) Then
                            If IsNumeric(.Item(3)) Then
                                If CInt(.Item(3)) > 0 Then
                                    bArtikliNaziv = True
                                    If Not .IsDBNull(4) Then
                                        strArtikliNaziv = .Item(4).ToString
                                    End If
                                End If
                            End If
                        End If
                        ' Example: two recorded executions give _RataBroj 3.
                        If Not .IsDBNull(5) Then _RataBroj = CInt(.Item(5)) + 1
                        If Not .IsDBNull(6) Then _UkupnoBrojRata = CInt(.Item(6))
                    End With
                End If
                citac.Close()
                ' Each column is picked by the item's artikal type: 0 reads Usluge, 1 reads
                ' Artikli and 2 reads NormativPravi. For type 2, Mjera and TBP come from IDMjera
                ' and IDPorez, and CijenaNabava is 0 for types 0 and 2.
                sSQL = "SELECT IDArtikal, " &
                "CASE artikal WHEN 0 THEN (SELECT Sifra FROM Usluge WHERE ID = IDArtikal) WHEN 1 THEN (SELECT Sifra FROM Artikli WHERE ID = IDArtikal) WHEN 2 THEN (SELECT Sifra FROM NormativPravi WHERE ID = IDArtikal) END AS Sifra, " &
                "CASE artikal WHEN 0 THEN (SELECT Naziv FROM Usluge WHERE ID = IDArtikal) WHEN 1 THEN (SELECT Naziv FROM Artikli WHERE ID = IDArtikal) WHEN 2 THEN (SELECT Naziv FROM NormativPravi WHERE ID = IDArtikal) END AS Naziv, " &
                "CASE artikal WHEN 0 THEN (SELECT Mjera FROM Usluge WHERE ID = IDArtikal) WHEN 1 THEN (SELECT Mjera FROM Artikli WHERE ID = IDArtikal) WHEN 2 THEN (SELECT IDMjera FROM NormativPravi WHERE ID = IDArtikal) END AS Mjera, " &
                "CASE artikal WHEN 0 THEN (SELECT tbp FROM Usluge WHERE ID = IDArtikal) WHEN 1 THEN (SELECT TBP FROM Artikli WHERE ID = IDArtikal) WHEN 2 THEN (SELECT IDPorez FROM NormativPravi WHERE ID = IDArtikal) END AS TBP, " &
                "CASE artikal WHEN 0 THEN (SELECT Stopa FROM Usluge INNER JOIN Porezi ON Usluge.tbp = Porezi.ID WHERE Usluge.ID = IDArtikal) WHEN 1 THEN (SELECT Stopa FROM Artikli INNER JOIN Porezi ON Artikli.TBP = Porezi.ID WHERE Artikli.ID = IDArtikal) WHEN 2 THEN (SELECT Stopa FROM NormativPravi INNER JOIN Porezi ON NormativPravi.IDPorez = Porezi.ID WHERE NormativPravi.ID = IDArtikal) END AS PorezStopa, " &
                "CASE artikal WHEN 0 THEN 0 WHEN 1 THEN (SELECT NabCijena FROM Artikli INNER JOIN Porezi ON Artikli.TBP = Porezi.ID WHERE Artikli.ID = IDArtikal) WHEN 2 THEN 0 END AS CijenaNabava, " &
                "CASE artikal WHEN 0 THEN (SELECT Cijena FROM Usluge WHERE ID = IDArtikal) WHEN 1 THEN (SELECT Cijena FROM Artikli WHERE ID = IDArtikal) WHEN 2 THEN (SELECT Cijena FROM NormativPravi WHERE ID = IDArtikal) END AS Cijena, Kolicina, RabatPosto, " &
                "artikal, rbr, DodatniTekst " &
                " FROM PeriodOsnovniArtikli WHERE IDPeriodOsnovni = @IDPeriodZaArtikle ORDER BY rbr"

                naredba.CommandText = sSQL
                naredba.Parameters.Clear()
                naredba.Parameters.AddWithValue("@IDPeriodZaArtikle", IDPeriodicni)

                ' CloseConnection makes closing this reader close veza as well.
                citac = naredba.ExecuteReader(CommandBehavior.CloseConnection)
                Dim Red As DataRow = Nothing
                Dim i As Integer = 1
                With citac
                    Do While .Read
                        Red = m_Tablica.NewRow
                        Red("IDArtikal") = .Item("IDArtikal")
                        Red("Sifra") = .Item("Sifra")
                        Red("Naziv") = .Item("Naziv")
                        Red("DodatniTekst") = .Item("DodatniTekst")
                        Red("Mjera") = .Item("Mjera")
                        Red("TBP") = .Item("TBP")
                        Red("PorezStopa") = .Item("PorezStopa")

                        Red("CijenaNabava") = .Item("CijenaNabava")

                        ' The catalogue Cijena goes into NabCijena, the price before discount,
                        ' while the purchase price goes into CijenaNabava.
                        Red("NabCijena") = .Item("Cijena")
                        Red("Kolicina") = .Item("Kolicina")
                        Red("RabatPosto") = .Item("RabatPosto")

                        ' Worked example: NabCijena 200 and RabatPosto 10 give Rabat 20 and Cijena
                        ' 180. Kolicina 3 then gives Iznos 540, RabatIznos 60 and NabavaIznos 600,
                        ' and PorezStopa 25 gives PorezIznos 135. A NULL RabatPosto or PorezStopa
                        ' makes CDec throw, which ends the load through the Catch.
                        If CDec(Red("RabatPosto")) > 0 Then
                            Red("Rabat") = CDec(Red("NabCijena")) / 100 * CDec(Red("RabatPosto"))
                        Else
                            Red("Rabat") = 0
                        End If
                        ' With StriktnoRacunanje, Cijena, Iznos, RabatIznos and NabavaIznos are
                        ' rounded to PonudaCijenaDecimala places using ZaokruzivanjeDecimala;
                        ' otherwise full decimal precision is kept. PorezIznos is not rounded
                        ' here.
                        If bOpcijeTvrtka.StriktnoRacunanje Then
                            Red("Cijena") = Math.Round(CDec(Red("NabCijena")) - CDec(Red("Rabat")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            Red("Iznos") = Math.Round(CDec(Red("Cijena")) * CDec(Red("Kolicina")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        Else
                            Red("Cijena") = CDec(Red("NabCijena")) - CDec(Red("Rabat"))
                            Red("Iznos") = CDec(Red("Cijena")) * CDec(Red("Kolicina"))
                        End If
                        If CDec(Red("PorezStopa")) > 0 Then
                            Red("PorezIznos") = CDec(Red("Iznos")) / 100 * CDec(Red("PorezStopa"))
                        Else
                            Red("PorezIznos") = 0
                        End If

                        Red("rbr") = .Item("rbr")
                        Red("artikal") = .Item("artikal")

                        If bOpcijeTvrtka.StriktnoRacunanje Then
                            Red("RabatIznos") = Math.Round(CDec(Red("Rabat")) * CDec(Red("Kolicina")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            Red("NabavaIznos") = Math.Round(CDec(Red("NabCijena")) * CDec(Red("Kolicina")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        Else
                            Red("RabatIznos") = CDec(Red("Rabat")) * CDec(Red("Kolicina"))
                            Red("NabavaIznos") = CDec(Red("NabCijena")) * CDec(Red("Kolicina"))
                        End If
                        ' Overwrites the stored rbr, so rows are numbered 1, 2, 3 and so on in
                        ' ORDER BY rbr sequence, closing any gaps.
                        Red("rbr") = i
                        i += 1
                        m_Tablica.Rows.Add(Red)
                    Loop
                    .Close()
                End With
            Catch ex As Exception
                MsgBox(ex.Message)
                Exit Function
            Finally
                mjenjam = False
                m_TablaArtikli_RowChanged(Nothing, New DataRowChangeEventArgs(Nothing, DataRowAction.Add))

            End Try
        End Using
    End Function

    ''' <summary>
    ''' Appends a space and the placeholder-filled strArtikliNaziv to every row's Naziv, and does
    ''' nothing unless bArtikliNaziv is set and the text is non-empty. It needs the rows and
    ''' counters from UcitajPeriodicni. Example: the text "rata &lt;RATA&gt;/&lt;BROJ_RATA&gt;" with
    ''' _RataBroj 3 and _UkupnoBrojRata 12 turns "Najam" into "Najam rata 3/12".
    ''' </summary>
    Private Function PostelajArtikleZaPeriodicni() As Byte
        If bArtikliNaziv And strArtikliNaziv.Length > 0 Then
            For i As Integer = 0 To m_Tablica.Rows.Count - 1
                ' <RATA> is replaced first and cannot match inside <RATA_UKUPNO>, because that tag
                ' has no > right after RATA.
                Dim naziv_s_ratom As String = strArtikliNaziv.Replace("<RATA>", _RataBroj.ToString).Replace("<RATA_UKUPNO>", _UkupnoBrojRata.ToString).Replace("<BROJ_RATA>", _UkupnoBrojRata.ToString)
                m_Tablica.Rows(i).Item("Naziv") = m_Tablica.Rows(i).Item("Naziv").ToString & " " & naziv_s_ratom
            Next
        End If
    End Function

    ''' <summary>
    ''' Rescales every row's NabCijena by _Tecaj / _TecajJedinica and recomputes discount, price,
    ''' amount, extra discount, tax and totals, rounding them to two decimals. NabCijena is changed
    ''' in place, so each call applies the factor again. An exception stops the loop and shows a
    ''' message, and rows handled before it stay converted.
    ''' </summary>
    Private Function PostelajIDValuteZaArtikle() As Byte

        Try

            If m_Tablica.Rows.Count > 0 Then
                For i As Integer = 0 To m_Tablica.Rows.Count - 1


                    Dim red As DataRow = m_Tablica.Rows(i)
                    Dim kol, nabCijena, porez, iznos, rp, rabat, rf, df, cijena As Decimal

                    If red("NabCijena").ToString.Length > 0 Then


                        ' Direction: when the item currency is not the base currency the factor
                        ' divides, otherwise it multiplies, and _ValutaJeManjaOdOsnovne swaps both
                        ' cases. Example: factor 7.5, base currency and the flag False turn 10
                        ' into 75.
                        If kGlavna.IDOsnovneValute <> _IDValuteZaArtikle Then
                            'ako smo odabrali valutu za artikle koja nije ni osnovna ni valuta ove ponude
                            If Not _ValutaJeManjaOdOsnovne Then
                                red("NabCijena") = CDec(red("NabCijena")) / (_Tecaj / _TecajJedinica)
                            Else
                                red("NabCijena") = CDec(red("NabCijena")) * (_Tecaj / _TecajJedinica)
                            End If

                        Else

                            If Not _ValutaJeManjaOdOsnovne Then
                                red("NabCijena") = CDec(red("NabCijena")) * (_Tecaj / _TecajJedinica)
                            Else
                                red("NabCijena") = CDec(red("NabCijena")) / (_Tecaj / _TecajJedinica)
                            End If



                        End If

                    Else
                        ' An empty NabCijena becomes 0, so the arithmetic below still runs.
                        red("NabCijena") = 0
                    End If

                    If red("Kolicina").ToString.Length > 0 Then
                        kol = CDec(red("Kolicina"))
                    Else
                        kol = 0
                    End If
                    nabCijena = CDec(red("NabCijena"))

                    If red("PorezStopa").ToString.Length > 0 Then
                        porez = CDec(red("PorezStopa"))
                    Else
                        porez = 0
                    End If
                    ' df is one percent of the price. Example: NabCijena 75, RabatPosto 10 and
                    ' Kolicina 2 give Rabat 7.5, Cijena 67.5 and Iznos 135. With no PopustPosto
                    ' and PorezStopa 25, PorezIznos is 33.75 and Ukupno 168.75.
                    df = nabCijena / 100

                    If Not red("RabatPosto").Equals(DBNull.Value) Then
                        rp = CDec(red("RabatPosto"))
                        rabat = Math.Round(rp * df, 2)
                    Else
                        rp = 0
                        rabat = 0
                    End If

                    cijena = nabCijena - rabat
                    red("Rabat") = rabat
                    red("RabatPosto") = rp
                    red("RabatIznos") = Math.Round(rabat * kol, 2)

                    red("Cijena") = cijena
                    red("Iznos") = Math.Round(cijena * kol, 2)
                    rf = CDec(red("Iznos")) / 100

                    ' PopustPosto is a second percentage taken off the line amount Iznos, not off
                    ' the unit price; NULL counts as 0 and is written back as 0.
                    If Not red("PopustPosto").Equals(DBNull.Value) Then
                        rp = CDec(red("PopustPosto"))
                        rabat = Math.Round(rp * rf, 2)
                    Else
                        rp = 0
                        rabat = 0
                    End If
                    red("Popust") = rabat
                    red("PopustPosto") = rp

                    red("IznosMinusPopust") = CDec(red("Iznos")) - rabat
                    ' Tax is computed on the amount after Popust.
                    rf = CDec(red("IznosMinusPopust")) / 100

                    iznos = Math.Round(rf * porez, 2)
                    red("PorezIznos") = iznos

                    red("Ukupno") = iznos + CDec(red("IznosMinusPopust"))
                    ' NabavaIznos is NabCijena times quantity, before any discount.
                    red("NabavaIznos") = Math.Round(nabCijena * kol, 2)


                Next
            End If

        Catch ex As Exception
            MsgBox(ex.Message, vbCritical, "Promjena valute")
        End Try

    End Function
    ''' <summary>
    ''' Creates a new quote. When prodajaRate is set, it loads installment rata_broj of
    ''' id_prodaja_rate through UcitajRatu and throws if that returns False. Numbering settings come
    ''' from bOpcijeTvrtka here, not from parameters, and mjenjam is cleared before the installment
    ''' items are loaded.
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

        'Datum opcija već ima broj dana za valutu ugrađen!

        m_Odgoda = bOpcijeTvrtka.PonudaVrijediDo
        NoviBroj()

        ' The key is the number followed by the year. While kGlavna.IntegeriPonude already holds
        ' it, Broj is advanced, and advanced further while BrojPostoji reports the number taken;
        ' the key is then rebuilt. The free key is registered last.
        _MojID = m_Broj.ToString & _Datum.Year.ToString
        While kGlavna.IntegeriPonude.Contains(_MojID)
            Broj += 1
            While BrojPostoji()
                Broj += 1
            End While
            _MojID = m_Broj.ToString & _Datum.Year.ToString
        End While
        kGlavna.IntegeriPonude.Add(_MojID)

        mjenjam = False
        If _JeProdajaRate Then
            If Not UcitajRatu() Then Throw New Exception("Greška kod učitavanja rate !!!")
            PostelajArtikleZaProdajuNaRate()
        End If

        ' Set last, so it uses m_Odgoda as it stands after loading.
        _DatumValute = _Datum.AddDays(m_Odgoda)

    End Sub

    ''' <summary>
    ''' Creates a blank quote with the given numbering. Here _DatumValute equals _Datum with no
    ''' delay added, and tables are initialised only after the number is registered.
    ''' </summary>
    Public Sub New(numer As Integer, start As Integer)

        _Datum = Now
        _StariDatum = _Datum

        _Numeriranje = numer
        _NumerStart = start
        _DatumValute = _Datum
        'Datum opcija već ima broj dana za valutu ugrađen!

        m_Odgoda = bOpcijeTvrtka.PonudaVrijediDo
        NoviBroj()

        _MojID = m_Broj.ToString & _Datum.Year.ToString
        While kGlavna.IntegeriPonude.Contains(_MojID)
            Broj += 1
            While BrojPostoji()
                Broj += 1
            End While
            _MojID = m_Broj.ToString & _Datum.Year.ToString
        End While
        kGlavna.IntegeriPonude.Add(_MojID)

        InicijalizirajTablice()

    End Sub

    ''' <summary>
    ''' Quote from a recurring template. The number is registered in IntegeriPonude, like
    ''' other new quotes.
    ''' </summary>
    Public Sub New(numer As Integer, start As Integer, ID_PERIODICNOG As Integer, nesto As Byte, jOSnesto As Byte)
        ' Tables must exist before UcitajPeriodicni adds rows to m_Tablica. The bytes nesto and
        ' jOSnesto only select this overload.
        mjenjam = True
        InicijalizirajTablice()
        _IDPeriodicnog = ID_PERIODICNOG
        _JePeriodcni = True
        _Numeriranje = numer
        _NumerStart = start

        _Datum = Now
        _StariDatum = _Datum
        'Datum opcija već ima broj dana za valutu ugrađen!
        m_Odgoda = bOpcijeTvrtka.PonudaVrijediDo

        NoviBroj()
        _MojID = m_Broj.ToString & _Datum.Year.ToString
        While kGlavna.IntegeriPonude.Contains(_MojID)
            Broj += 1
            While BrojPostoji()
                Broj += 1
            End While
            _MojID = m_Broj.ToString & _Datum.Year.ToString
        End While
        kGlavna.IntegeriPonude.Add(_MojID)

        ' Order matters: UcitajPeriodicni sets m_Odgoda and the installment counters,
        ' PostelajArtikleZaPeriodicni needs those rows and counters, and the due date uses the
        ' template delay. Example: Odgoda 15 puts _DatumValute 15 days after _Datum.
        UcitajPeriodicni()
        PostelajArtikleZaPeriodicni()
        _DatumValute = _Datum.AddDays(m_Odgoda)
        mjenjam = False

    End Sub

    ''' <summary>
    ''' Setting MojID replaces the key without touching kGlavna.IntegeriPonude.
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
    ''' Opens an existing quote by ID through UcitajPonudu. No new number is drawn or registered,
    ''' and the due date is derived from the loaded _Datum and m_Odgoda.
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
    ''' Draws and registers a new number, then calls UcitajPonuduLIKE with IDLIKE; the byte nesto
    ''' only selects this overload.
    ''' </summary>
    Public Sub New(numer As Integer, start As Integer, IDLIKE As Integer, nesto As Byte)

        mjenjam = True
        InicijalizirajTablice()

        _Numeriranje = numer
        _NumerStart = start

        _Datum = Now
        _StariDatum = _Datum

        'Datum opcija već ima broj dana za valutu ugrađen!

        m_Odgoda = bOpcijeTvrtka.PonudaVrijediDo
        NoviBroj()
        _MojID = m_Broj.ToString & _Datum.Year.ToString
        While kGlavna.IntegeriPonude.Contains(_MojID)
            Broj += 1
            While BrojPostoji()
                Broj += 1
            End While
            _MojID = m_Broj.ToString & _Datum.Year.ToString
        End While
        kGlavna.IntegeriPonude.Add(_MojID)

        UcitajPonuduLIKE(IDLIKE)

        _DatumValute = _Datum.AddDays(m_Odgoda)

        mjenjam = False
    End Sub

    ''' <summary>
    ''' Raises PropertyChanged with info as the property name.
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(info))
    End Sub

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Public Delegate Sub PromijeniJezikEventHandler()

End Class
