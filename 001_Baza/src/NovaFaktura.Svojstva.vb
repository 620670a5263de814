' Loads one installment and its base document's line items from SQLite into the invoice, and
' exposes the invoice's fields through setters that update other fields when they change. Datum,
' Odgoda and DatumValute keep each other in step, and the _MjenjamDatumValute flag stops them from
' calling each other forever. When Uredi is 0, changing Datum or Sustav renumbers the document and
' replaces its key in kGlavna.IntegeriFakture. Changing the rebate or discount, as an amount or a
' percent, recomputes every row of m_Tablica through Racunaj_RabatPosto and then calls
' m_TablaArtikli_RowChanged. Each step is rounded to the configured decimals only when
' bOpcijeTvrtka.StriktnoRacunanje is set.
Option Compare Text
Imports System.Data.SQLite
Partial Public Class NovaFaktura
    Implements System.ComponentModel.INotifyPropertyChanged, IDisposable

    ''' <summary>
    ''' Reads the installment picked by _IDProdajaRate and _RataBroj, fills the amount, partner,
    ''' delay and count fields, then appends that installment's base document items to m_Tablica.
    ''' Returns True on success; on any exception it shows a message box and returns the default
    ''' False. The two queries must run in this order because the second needs iRateOsnovniID from
    ''' the first.
    ''' </summary>
    Private Function UcitajRatu() As Boolean

        Using konekcija As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                konekcija.Open()

                ' The inner joins need matching rows in all three tables; if any is missing, no
                ' row comes back and the Else branch throws.
                Dim komanda As New SQLiteCommand("SELECT BoolArtikliTekst, DodatniTekstArtikli, ProdajaRate.VrstaDokumenta, " &
                    "Rate.Iznos, IDPartner, Odgoda, RateOsnovni.Sveukupno, RateOsnovni.ID, BrojRata FROM ProdajaRate INNER JOIN " &
                    " Rate ON ProdajaRate.ID = Rate.IDProdajaRate INNER JOIN RateOsnovni ON ProdajaRate.ID = RateOsnovni.IDProdajaRate WHERE ProdajaRate.ID = @IDProdajaRate AND Rata = @Rata", konekcija)

                With komanda.Parameters
                    .Clear()
                    .AddWithValue("@IDProdajaRate", _IDProdajaRate)
                    .AddWithValue("@Rata", _RataBroj)

                End With

                Dim iRateOsnovniID As Integer

                ' SingleRow means only the first matching row is read even if several match.
                Dim citac As SQLiteDataReader = komanda.ExecuteReader(CommandBehavior.SingleRow)

                If citac.Read Then

                    ' Custom item text is switched on only when the flag column is non-null,
                    ' numeric and greater than zero; a null or zero leaves bArtikliNaziv and
                    ' strArtikliNaziv unchanged.
                    If Not citac.IsDBNull(0) AndAlso IsNumeric(citac.Item(0)) AndAlso CInt(citac.Item(0)) > 0 Then
                        bArtikliNaziv = True
                        If Not citac.IsDBNull(1) Then strArtikliNaziv = citac.Item(1).ToString

                    End If

                    ' CDec and CInt throw on a DBNull column, so a null amount, partner, delay,
                    ' total, id or count ends in the Catch below.
                    _RataIznos = CDec(citac.Item(3))
                    m_Partner = CInt(citac.Item(4))
                    m_Odgoda = CInt(citac.Item(5))
                    _IznosDokumentaZaRatu = CDec(citac.Item(6))
                    iRateOsnovniID = CInt(citac.Item(7))
                    _UkupnoBrojRata = CInt(citac.Item(8))

                Else

                    Throw New Exception("Učitavanje parametara rate nije uspjelo !!!")

                End If

                ' The first reader is closed before the same command is given new text and
                ' parameters for the item query.
                citac.Close()
                citac = Nothing

                ' Each CASE chooses the lookup table by the row's artikal type: 0 reads Usluge, 1
                ' reads Artikli, 2 reads NormativPravi, which gives its measure from IDMjera. Any
                ' other type yields NULL code, name and measure. Rows come back sorted by rbr.
                komanda.CommandText = "SELECT IDArtikal, " &
                    "CASE artikal WHEN 0 THEN (SELECT Sifra FROM Usluge WHERE ID = IDArtikal) " &
                    "WHEN 1 THEN (SELECT Sifra FROM Artikli WHERE ID = IDArtikal) " &
                    "WHEN 2 THEN (SELECT Sifra FROM NormativPravi WHERE ID = IDArtikal) " &
                    "END, " &
                    "CASE artikal WHEN 0 THEN (SELECT Naziv FROM Usluge WHERE ID = IDArtikal) " &
                    "WHEN 1 THEN (SELECT Naziv FROM Artikli WHERE ID = IDArtikal) " &
                    "WHEN 2 THEN (SELECT Naziv FROM NormativPravi WHERE ID = IDArtikal) " &
                    "END, " &
                    "CASE artikal WHEN 0 THEN (SELECT Mjera FROM Usluge WHERE ID = IDArtikal) " &
                    "WHEN 1 THEN (SELECT Mjera FROM Artikli WHERE ID = IDArtikal) " &
                    "WHEN 2 THEN (SELECT IDMjera FROM NormativPravi WHERE ID = IDArtikal) " &
                    "END, TBP, PorezPosto, " &
                    "CijenaNabava, NabCijena, Cijena, Rabat, RabatPosto, " &
                    "Kolicina, rbr, artikal, PorezIznos, Ukupno, DodatniTekst, SkontoPosto, Skonto " &
                    "FROM RateOsnovniArtikli WHERE IDRateOsnovni = @IDRateOsnovni ORDER BY rbr"

                komanda.Parameters.Clear()
                komanda.Parameters.AddWithValue("@IDRateOsnovni", iRateOsnovniID)

                ' CloseConnection closes the connection together with this reader; the Finally
                ' block closes it again in any case.
                Dim citacArtikli As SQLiteDataReader = komanda.ExecuteReader(CommandBehavior.CloseConnection)
                Dim datRed As DataRow = Nothing
                ' Rows are renumbered from 1 in read order, so gaps in the stored rbr values
                ' disappear. For example, stored 1, 3, 7 become 1, 2, 3.
                Dim iRbr As Integer = 1

                With citacArtikli

                    While .Read

                        datRed = m_Tablica.NewRow

                        datRed.Item("IDArtikal") = .Item("IDArtikal")
                        ' Code, name and measure are read by position because the CASE columns
                        ' have no alias.
                        datRed.Item("Sifra") = .Item(1)
                        datRed.Item("Naziv") = .Item(2)
                        datRed.Item("DodatniTekst") = .Item("DodatniTekst")
                        datRed.Item("Mjera") = .Item(3)
                        datRed.Item("TBP") = .Item("TBP")
                        datRed.Item("PorezStopa") = .Item("PorezPosto")
                        datRed.Item("CijenaNabava") = .Item("CijenaNabava")
                        datRed.Item("Kolicina") = .Item("Kolicina")
                        datRed.Item("NabCijena") = .Item("NabCijena")
                        datRed.Item("Rabat") = .Item("Rabat")
                        datRed.Item("RabatPosto") = .Item("RabatPosto")
                        datRed.Item("Cijena") = .Item("Cijena")
                        datRed.Item("PopustPosto") = .Item("SkontoPosto")
                        datRed.Item("Popust") = .Item("Skonto")
                        datRed.Item("PorezIznos") = .Item("PorezIznos")

                        ' In strict mode each product is rounded to FakturaCijenaDecimala. For
                        ' example, Cijena 0.333 times Kolicina 3 gives 0.999, which becomes 1.00
                        ' with two decimals.
                        If bOpcijeTvrtka.StriktnoRacunanje Then
                            datRed.Item("Iznos") = Math.Round(CDec(datRed.Item("Cijena")) * CDec(datRed.Item("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            ' The net amount is derived backwards as stored Ukupno minus stored
                            ' tax, so the rebuilt Ukupno matches the stored total. For example,
                            ' Ukupno 125 and PorezIznos 25 give IznosMinusPopust 100 and Ukupno
                            ' 125.
                            datRed.Item("IznosMinusPopust") = Math.Round(CDec(.Item("Ukupno")) - CDec(.Item("PorezIznos")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            datRed.Item("Ukupno") = CDec(datRed.Item("IznosMinusPopust")) + CDec(datRed.Item("PorezIznos"))
                            ' This copied rbr is replaced by the sequential number set after the
                            ' If block.
                            datRed.Item("rbr") = .Item("rbr")
                            datRed.Item("artikal") = .Item("artikal")
                            datRed.Item("RabatIznos") = Math.Round(CDec(datRed.Item("Rabat")) * CDec(datRed.Item("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            datRed.Item("NabavaIznos") = Math.Round(CDec(datRed.Item("NabCijena")) * CDec(datRed.Item("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        Else
                            ' Non-strict mode keeps the full Decimal precision of each product and
                            ' difference.
                            datRed.Item("Iznos") = CDec(datRed.Item("Cijena")) * CDec(datRed.Item("Kolicina"))
                            datRed.Item("IznosMinusPopust") = CDec(.Item("Ukupno")) - CDec(.Item("PorezIznos"))
                            datRed.Item("Ukupno") = CDec(datRed.Item("PorezIznos")) + CDec(datRed.Item("IznosMinusPopust"))
                            datRed.Item("rbr") = .Item("rbr")
                            datRed.Item("artikal") = .Item("artikal")
                            datRed.Item("RabatIznos") = CDec(datRed.Item("Rabat")) * CDec(datRed.Item("Kolicina"))
                            datRed.Item("NabavaIznos") = CDec(datRed.Item("NabCijena")) * CDec(datRed.Item("Kolicina"))

                        End If

                        datRed.Item("rbr") = iRbr

                        iRbr += 1

                        m_Tablica.Rows.Add(datRed)

                    End While

                    .Close()

                End With
                ' Return runs inside Try, and the Finally block still closes the connection before
                ' the function returns.
                Return True

            Catch exc As Exception

                MsgBox("Greška kod učitavanja rate !!!" & vbNewLine & "Opis greške : " & exc.Message)

            Finally

                konekcija.Close()

            End Try

        End Using

    End Function

    Public Property NacinPlacanja As Integer
        Get
            Return _NacinPlacanja
        End Get
        Set(value As Integer)
            _NacinPlacanja = value
        End Set
    End Property

    Public Property RataBroj As Integer
        Get
            Return _RataBroj
        End Get
        Set(value As Integer)
            _RataBroj = value
        End Set
    End Property

    Public Property JeProdajaRate As Boolean
        Get
            Return _JeProdajaRate
        End Get
        Set(value As Boolean)
            _JeProdajaRate = value
        End Set
    End Property

    ''' <summary>
    ''' Setting the due date recomputes Odgoda as the day difference from _Datum. For example, a due
    ''' date 30 days after Datum gives Odgoda 30. The flag makes the nested Odgoda setter skip
    ''' writing DatumValute back.
    ''' </summary>
    Public Property DatumValute As Date
        Get
            Return _DatumValute
        End Get
        Set(value As Date)
            _DatumValute = value
            If Not _MjenjamDatumValute Then
                _MjenjamDatumValute = True
                Odgoda = DateDiff(DateInterval.Day, _Datum, _DatumValute)
                _MjenjamDatumValute = False
            End If
            NotifyPropertyChanged("DatumValute")
        End Set
    End Property

    Public Property DatumOtpreme As Date
        Get
            Return _DatumOtpreme
        End Get
        Set(value As Date)
            _DatumOtpreme = value
            NotifyPropertyChanged("DatumOtpreme")
        End Set
    End Property

    ''' <summary>
    ''' Setting the delay moves the due date to _Datum plus the delay. The nested DatumValute setter
    ''' sees the flag and does not recompute Odgoda. A negative delay puts the due date before
    ''' Datum.
    ''' </summary>
    Public Property Odgoda As Integer
        Get
            Return m_Odgoda
        End Get
        Set(value As Integer)
            m_Odgoda = value
            If Not _MjenjamDatumValute Then
                _MjenjamDatumValute = True
                DatumValute = _Datum.AddDays(m_Odgoda)
                _MjenjamDatumValute = False
            End If
            NotifyPropertyChanged("Odgoda")
        End Set
    End Property

    ''' <summary>
    ''' A new document date reapplies the current delay, so the due date moves with it. For example,
    ''' with Odgoda 15 the due date becomes 15 days after the new Datum.
    ''' </summary>
    Public Property Datum As Date
        Get
            Return _Datum
        End Get
        Set(value As Date)
            _Datum = value

            If Not _MjenjamDatumValute Then
                _MjenjamDatumValute = True
                DatumValute = _Datum.AddDays(m_Odgoda)
                _MjenjamDatumValute = False
            End If

            ' Only a change of calendar day counts, because both sides use .Date, and only while
            ' Uredi is 0. And evaluates both operands.
            If (Not _StariDatum.Date = _Datum.Date) And Uredi = 0 Then
                ' NoviBroj runs first. The key check below runs only when kGlavna.Fiskalizacija is
                ' off and kFiskalizacija has no business unit set.
                Me.NoviBroj()

                If Not kGlavna.Fiskalizacija Then
                    If kFiskalizacija Is Nothing OrElse Not kFiskalizacija.JePoslovnaJedinicaPostavljena Then

                        ' The key joins the number, the year of _Datum and _Sustav as text. For
                        ' example, Broj 12 with Sustav 1 gives "12", then the four-digit year,
                        ' then "1".
                        Dim iMojIntegerID As String = m_Broj.ToString & _Datum.Year.ToString & _Sustav.ToString

                        ' The search stops at a key equal to this invoice's own _MojID, so the
                        ' invoice does not clash with itself. Each step raises Broj past numbers
                        ' that BrojPostoji reports as taken. Each Broj assignment also notifies
                        ' listeners and re-checks the payment reference.
                        If MojID IsNot Nothing Then
                            While iMojIntegerID <> _MojID AndAlso kGlavna.IntegeriFakture.Contains(iMojIntegerID)
                                Me.Broj += 1
                                While Me.BrojPostoji
                                    Me.Broj += 1
                                End While
                                iMojIntegerID = m_Broj.ToString & _Datum.Year.ToString & _Sustav.ToString
                            End While
                        End If

                        ' The old key in the shared list is replaced only if it is still there.
                        ' Otherwise _MojID and _StariBroj keep their earlier values.
                        If kGlavna.IntegeriFakture.IndexOf(_MojID) > -1 Then
                            kGlavna.IntegeriFakture.Item(kGlavna.IntegeriFakture.IndexOf(_MojID)) = iMojIntegerID
                            _StariBroj = m_Broj
                            _MojID = iMojIntegerID
                        End If
                    End If
                End If
            End If
            ' _StariDatum is updated on every set, so the next comparison is made against this
            ' date.
            _StariDatum = _Datum
        End Set
    End Property

    Public Property Komentar As String
        Get
            Return _Komentar
        End Get
        Set(value As String)
            _Komentar = value
        End Set
    End Property

    ''' <summary>
    ''' A change of system renumbers the document the same way a date change does, but only when
    ''' Uredi is 0.
    ''' </summary>
    Public Property Sustav As Integer
        Get
            Return _Sustav
        End Get
        Set(value As Integer)
            _Sustav = value

            If _StariSustav <> _Sustav And Uredi = 0 Then

                Me.NoviBroj()
                If Not kGlavna.Fiskalizacija Then
                    If kFiskalizacija Is Nothing OrElse Not kFiskalizacija.JePoslovnaJedinicaPostavljena Then

                        Dim iMojIntegerID As String = m_Broj.ToString & _Datum.Year.ToString & _Sustav.ToString

                        ' Unlike the Datum setter, this search does not stop at this invoice's
                        ' own key.
                        While kGlavna.IntegeriFakture.Contains(iMojIntegerID)
                            Me.Broj += 1
                            While Me.BrojPostoji
                                Me.Broj += 1
                            End While
                            iMojIntegerID = m_Broj.ToString & _Datum.Year.ToString & _Sustav.ToString
                        End While

                        If kGlavna.IntegeriFakture.IndexOf(_MojID) > -1 Then
                            kGlavna.IntegeriFakture.Item(kGlavna.IntegeriFakture.IndexOf(_MojID)) = iMojIntegerID
                            _StariBroj = m_Broj
                            _MojID = iMojIntegerID
                        End If
                    End If
                End If
                ' _StariSustav is updated only inside this If. While Uredi is non-zero it keeps
                ' the earlier value, so a later change is compared against that value.
                _StariSustav = _Sustav
            End If
        End Set
    End Property

    Public Property BrojDodatno As String
        Get
            Return _BrojDodatno
        End Get
        Set(value As String)
            _BrojDodatno = value
        End Set
    End Property

    Public Property StariBroj As Integer
        Get
            Return _StariBroj
        End Get
        Set(value As Integer)
            _StariBroj = value
        End Set
    End Property

    Public Property PonudaID As Integer
        Get
            Return m_PonudaID
        End Get
        Set(value As Integer)
            m_PonudaID = value
        End Set
    End Property

    Public Property Tablica() As DataTable
        Get
            Return m_Tablica
        End Get
        Set(value As DataTable)
        End Set
    End Property

    ''' <summary>
    ''' TraziRabat runs for any partner value of 0 or more. A value of -1 or lower skips the rebate
    ''' lookup but still raises the notification.
    ''' </summary>
    Public Property Partner() As Integer
        Get
            Return m_Partner
        End Get
        Set(value As Integer)
            m_Partner = value

            If m_Partner > -1 Then Me.TraziRabat()

            NotifyPropertyChanged("Partner")
        End Set
    End Property

    ''' <summary>
    ''' provjeriPozivNaBroj must run before m_Broj_stari is overwritten, because it compares the
    ''' reference against the previous number.
    ''' </summary>
    Public Property Broj() As Integer
        Get
            Return m_Broj
        End Get
        Set(value As Integer)
            m_Broj = value
            NotifyPropertyChanged("Broj")

            'provjera poziva na broj
            provjeriPozivNaBroj()
            m_Broj_stari = m_Broj
        End Set
    End Property

    ''' <summary>
    ''' The reference is rewritten to the "number-year" form only when it is empty or still equals
    ''' that form built from the previous number. For example, with a previous number of 7 and a new
    ''' number of 8, a reference of "7-" plus the year becomes "8-" plus the year. A hand-entered
    ''' reference is left as it is.
    ''' </summary>
    Private Function provjeriPozivNaBroj() As Byte
        'ovo znaci da je ponuda ima poziv na broj, koji je istog broja kao dokument
        If _PozivNaBroj.Length = 0 OrElse _PozivNaBroj = m_Broj_stari.ToString & "-" & _Datum.Year.ToString Then
            'onda poziv na broj treba mijenjati kada podijenimo dokumentu broj
            Me.PozivNaBroj = m_Broj.ToString & "-" & _Datum.Year.ToString
        End If
    End Function
    ''' <summary>
    ''' IznosPrvi is the base that Racunaj_RabatIznos uses to turn a rebate amount into a percent.
    ''' </summary>
    Public Property IznosPrvi() As Decimal
        Get
            Return m_IznosPrvi
        End Get
        Set(value As Decimal)
            m_IznosPrvi = value
            NotifyPropertyChanged("IznosPrvi")
        End Set
    End Property

    ''' <summary>
    ''' Iznos is the base that Racunaj_PopustIznos uses to turn a discount amount into a percent.
    ''' </summary>
    Public Property Iznos() As Decimal
        Get
            Return m_Iznos
        End Get
        Set(value As Decimal)
            m_Iznos = value
            NotifyPropertyChanged("Iznos")
        End Set
    End Property

    Public Property RUC As Decimal
        Get
            Return _RUC
        End Get
        Set(value As Decimal)
            _RUC = value
            NotifyPropertyChanged("RUC")
        End Set
    End Property

    Public Property Ukupno() As Decimal
        Get
            Return m_Ukupno
        End Get
        Set(value As Decimal)
            m_Ukupno = value
            NotifyPropertyChanged("Ukupno")
        End Set
    End Property

    Public Property Porez() As Decimal
        Get
            Return m_Porez
        End Get
        Set(value As Decimal)
            m_Porez = value
            NotifyPropertyChanged("Porez")
        End Set
    End Property

    Public Property SveUkupno() As Decimal
        Get
            Return m_SveUkupno
        End Get
        Set(value As Decimal)
            m_SveUkupno = value
            NotifyPropertyChanged("SveUkupno")
        End Set
    End Property

    ''' <summary>
    ''' In manual amount mode a changed value swaps the two flags. The RabatPosto assignment inside
    ''' Racunaj_RabatIznos then takes the manual-percent branch and recomputes the rows. The same
    ''' value, or a value set while not in manual amount mode, is only stored and announced.
    ''' </summary>
    Public Property Rabat() As Decimal
        Get
            Return m_Rabat
        End Get
        Set(value As Decimal)
            If m_RucnoMjenjamRabatIznos Then
                'true - postavlja se rucno
                If value <> m_Rabat Then
                    m_Rabat = value
                    m_RucnoMjenjamRabatIznos = False
                    m_RucnoMjenjamRabatPosto = True
                    Racunaj_RabatIznos()
                    NotifyPropertyChanged("Rabat")
                    ' The flags are restored to amount on and percent off, whatever the percent
                    ' flag was before this set.
                    m_RucnoMjenjamRabatIznos = True
                    m_RucnoMjenjamRabatPosto = False
                Else
                    m_Rabat = value
                    NotifyPropertyChanged("Rabat")
                End If
            Else
                'ovo dolje se javlja iz funkcije
                m_Rabat = value
                NotifyPropertyChanged("Rabat")
            End If
        End Set
    End Property

    ''' <summary>
    ''' This flag and MjenjamRucnoRabatPosto choose which setter branch runs. The Rabat, RabatPosto,
    ''' Popust and PopustPosto setters all share them.
    ''' </summary>
    Public Property MjenjamRucnoRabatIznos As Boolean
        Get
            Return m_RucnoMjenjamRabatIznos
        End Get
        Set(value As Boolean)
            m_RucnoMjenjamRabatIznos = value
        End Set
    End Property

    Public Property MjenjamRucnoRabatPosto As Boolean
        Get
            Return m_RucnoMjenjamRabatPosto
        End Get
        Set(value As Boolean)
            m_RucnoMjenjamRabatPosto = value
        End Set
    End Property

    ''' <summary>
    ''' Only in manual percent mode does a changed value recompute every row. The totals are then
    ''' refreshed, unless ChengamTablicu is set.
    ''' </summary>
    Public Property RabatPosto() As Decimal
        Get
            Return m_RabatPosto
        End Get
        Set(value As Decimal)
            If m_RucnoMjenjamRabatPosto Then
                If value <> m_RabatPosto Then
                    m_RabatPosto = value
                    Racunaj_RabatPosto()
                    If Not ChengamTablicu Then m_TablaArtikli_RowChanged(Nothing, Nothing)
                Else
                    m_RabatPosto = value
                    NotifyPropertyChanged("RabatPosto")
                End If
            Else 'ovo ide iz funkcije, pa se ne diraju polja...
                m_RabatPosto = value
                NotifyPropertyChanged("RabatPosto")
            End If
        End Set
    End Property

    ''' <summary>
    ''' For each row, the price is derived from the purchase price NabCijena minus the rebate
    ''' percent. Then Iznos is price times quantity, the discount is taken from Iznos, and the tax
    ''' is charged on the remainder. For example, NabCijena 100, RabatPosto 10, Kolicina 2,
    ''' PopustPosto 5 and PorezStopa 25 give Rabat 10, Cijena 90, Iznos 180, Popust 9,
    ''' IznosMinusPopust 171, PorezIznos 42.75, Ukupno 213.75, RabatIznos 20 and NabavaIznos 200.
    ''' </summary>
    Public Function Racunaj_RabatPosto() As Byte
        'ovo mora biti ovako, ne radaju pozivi Racunaj_Rabat funkcija kad se mjenja tablica

        Try
            ' mjenjam stays True while rows are rewritten, and the Finally block resets it even
            ' when a row throws.
            mjenjam = True

            Dim Kolicina As Decimal
            Dim iCijena As Decimal
            Dim iStopaPoreza As Decimal
            Dim RabatPosto As Decimal
            Dim RabatIznos As Decimal
            Dim iPorez As Decimal
            Dim iPosto As Decimal
            Dim NabavnaCijena As Decimal
            Dim iPopustPosto As Decimal
            Dim iPopustIznos As Decimal

            For j As Integer = 0 To m_Tablica.Rows.Count - 1

                Kolicina = m_Tablica.Rows(j).Item("Kolicina")
                If bOpcijeTvrtka.StriktnoRacunanje Then

                    ' In strict mode the purchase price and every later step are rounded. For
                    ' example, with two decimals, NabCijena 9.99 and 3 percent give a rebate of
                    ' 0.2997, rounded to 0.30, so Cijena is 9.69.
                    NabavnaCijena = Math.Round(CDec(m_Tablica.Rows(j).Item("NabCijena")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    iStopaPoreza = CDec(m_Tablica.Rows(j).Item("PorezStopa"))
                    ' iPosto is one percent of the current base. It is reused for three bases in
                    ' turn: the purchase price, then Iznos, then IznosMinusPopust.
                    iPosto = NabavnaCijena / 100

                    If m_RabatPosto = 0 Then
                        RabatPosto = 0
                        RabatIznos = 0
                    Else
                        RabatPosto = m_RabatPosto
                        RabatIznos = Math.Round(RabatPosto * iPosto, bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    End If
                    RabatIznos = Math.Round(RabatIznos, bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    iCijena = NabavnaCijena - RabatIznos

                    m_Tablica.Rows(j).Item("RabatPosto") = RabatPosto
                    m_Tablica.Rows(j).Item("Rabat") = RabatIznos
                    iCijena = Math.Round(iCijena, bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    m_Tablica.Rows(j).Item("Cijena") = iCijena
                    m_Tablica.Rows(j).Item("Iznos") = Math.Round(iCijena * Kolicina, bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

                    iPosto = CDec(m_Tablica.Rows(j).Item("Iznos")) / 100

                    ' The discount percent comes from the invoice-wide _PopustPosto, not from the
                    ' row. A zero percent gives a zero discount amount.
                    If Me._PopustPosto = 0 Then
                        iPopustPosto = 0
                        iPopustIznos = 0
                    Else
                        iPopustPosto = _PopustPosto
                        iPopustIznos = Math.Round(iPopustPosto * iPosto, bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    End If
                    m_Tablica.Rows(j).Item("PopustPosto") = iPopustPosto
                    m_Tablica.Rows(j).Item("Popust") = iPopustIznos

                    m_Tablica.Rows(j).Item("IznosMinusPopust") = Math.Round(CDec(m_Tablica.Rows(j).Item("Iznos")) - iPopustIznos, bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    iPosto = CDec(m_Tablica.Rows(j).Item("IznosMinusPopust")) / 100
                    iPorez = Math.Round(iPosto * iStopaPoreza, bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    m_Tablica.Rows(j).Item("PorezIznos") = iPorez

                    m_Tablica.Rows(j).Item("Ukupno") = iPorez + CDec(m_Tablica.Rows(j).Item("IznosMinusPopust"))

                    ' RabatIznos and NabavaIznos are per-unit values times quantity, so they are
                    ' row totals.
                    m_Tablica.Rows(j).Item("RabatIznos") = Math.Round((RabatIznos * Kolicina), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    m_Tablica.Rows(j).Item("NabavaIznos") = Math.Round((NabavnaCijena * Kolicina), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

                Else
                    ' Non-strict mode follows the same chain without rounding any step.
                    NabavnaCijena = CDec(m_Tablica.Rows(j).Item("NabCijena"))
                    iStopaPoreza = CDec(m_Tablica.Rows(j).Item("PorezStopa"))
                    iPosto = NabavnaCijena / 100

                    If m_RabatPosto = 0 Then
                        RabatPosto = 0
                        RabatIznos = 0
                    Else
                        RabatPosto = m_RabatPosto
                        RabatIznos = RabatPosto * iPosto
                    End If

                    iCijena = NabavnaCijena - RabatIznos

                    m_Tablica.Rows(j).Item("RabatPosto") = RabatPosto
                    m_Tablica.Rows(j).Item("Rabat") = RabatIznos
                    iCijena = iCijena
                    m_Tablica.Rows(j).Item("Cijena") = iCijena
                    m_Tablica.Rows(j).Item("Iznos") = iCijena * Kolicina

                    iPosto = CDec(m_Tablica.Rows(j).Item("Iznos")) / 100

                    If Me._PopustPosto = 0 Then
                        iPopustPosto = 0
                        iPopustIznos = 0
                    Else
                        iPopustPosto = _PopustPosto
                        iPopustIznos = iPopustPosto * iPosto
                    End If
                    m_Tablica.Rows(j).Item("PopustPosto") = iPopustPosto
                    m_Tablica.Rows(j).Item("Popust") = iPopustIznos

                    m_Tablica.Rows(j).Item("IznosMinusPopust") = CDec(m_Tablica.Rows(j).Item("Iznos")) - iPopustIznos
                    iPosto = CDec(m_Tablica.Rows(j).Item("IznosMinusPopust")) / 100
                    iPorez = iPosto * iStopaPoreza
                    m_Tablica.Rows(j).Item("PorezIznos") = iPorez
                    m_Tablica.Rows(j).Item("Ukupno") = iPorez + CDec(m_Tablica.Rows(j).Item("IznosMinusPopust"))

                    m_Tablica.Rows(j).Item("RabatIznos") = RabatIznos * Kolicina
                    m_Tablica.Rows(j).Item("NabavaIznos") = NabavnaCijena * Kolicina
                End If

            Next

        Catch ex As Exception

        Finally
            mjenjam = False
        End Try
    End Function

    ''' <summary>
    ''' Turns the absolute rebate m_Rabat into a percent of IznosPrvi. For example, Rabat 50 with
    ''' IznosPrvi 1000 gives 5. When IznosPrvi is 0 the division throws, the Catch swallows it, and
    ''' the rows are not recomputed, but the totals are still refreshed.
    ''' </summary>
    Public Function Racunaj_RabatIznos() As Byte
        Try
            Me.RabatPosto = Math.Round((m_Rabat / (Me.IznosPrvi / 100)), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
            ' The rows are recomputed here whichever branch the RabatPosto setter took, so they
            ' reflect the new percent even when the flags were not in manual percent mode.
            Racunaj_RabatPosto()

        Catch ex As Exception

        Finally
            ' The Finally block always refreshes the totals, passing Nothing for both handler
            ' arguments.
            m_TablaArtikli_RowChanged(Nothing, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Turns the absolute discount _Popust into a percent of Iznos. For example, Popust 30 with
    ''' Iznos 600 gives 5. A zero Iznos throws, the Catch swallows it, and only the refresh in the
    ''' Finally block runs.
    ''' </summary>
    Public Function Racunaj_PopustIznos() As Byte
        Try
            Me.PopustPosto = Math.Round((Me._Popust / (Me.Iznos / 100)), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
            Racunaj_RabatPosto()

        Catch ex As Exception

        Finally
            m_TablaArtikli_RowChanged(Nothing, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Mirrors the Rabat setter and uses the same two manual-edit flags, so an amount edit goes
    ''' through the manual-percent branch of PopustPosto.
    ''' </summary>
    Public Property Popust As Decimal
        Get
            Return _Popust
        End Get
        Set(value As Decimal)
            If m_RucnoMjenjamRabatIznos Then
                'true - postavlja se rucno
                If value <> _Popust Then
                    _Popust = value
                    m_RucnoMjenjamRabatIznos = False
                    m_RucnoMjenjamRabatPosto = True
                    Racunaj_PopustIznos()
                    NotifyPropertyChanged("Popust")
                    m_RucnoMjenjamRabatIznos = True
                    m_RucnoMjenjamRabatPosto = False
                Else
                    _Popust = value
                    NotifyPropertyChanged("Popust")
                End If
            Else
                'ovo dolje se javlja iz funkcije
                _Popust = value
                NotifyPropertyChanged("Popust")
            End If
        End Set
    End Property

    Public Property PopustPosto As Decimal
        Get
            Return _PopustPosto
        End Get
        Set(value As Decimal)
            ' The old value is kept because _PopustPosto is assigned before the comparison. It
            ' must be assigned before Racunaj_RabatPosto runs, because the row loop reads the
            ' field directly.
            Dim stariPopustPosto As Decimal = _PopustPosto
            _PopustPosto = value
            If m_RucnoMjenjamRabatPosto Then
                If value <> stariPopustPosto Then
                    _PopustPosto = value
                    Me.Racunaj_RabatPosto()
                    If Not ChengamTablicu Then m_TablaArtikli_RowChanged(Nothing, Nothing)
                Else
                    _PopustPosto = value
                    NotifyPropertyChanged("PopustPosto")
                End If
            Else 'ovo ide iz funkcije, pa se ne diraju polja...
                _PopustPosto = value
                NotifyPropertyChanged("PopustPosto")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Must follow DajKlasuZaProdajuNaRate, because it disposes _UnosProdajeRate without checking
    ''' for Nothing.
    ''' </summary>
    Public Function RazoriKlasuZaProdajuNaRate() As Byte
        _JeProdajaRate = False
        _UnosProdajeRate.Dispose()
        _UnosProdajeRate = Nothing
    End Function

    ''' <summary>
    ''' Builds a new installment helper from the current Datum, SveUkupno and Sustav, marks the
    ''' invoice as an installment sale and returns the helper. RazoriKlasuZaProdajuNaRate undoes
    ''' both steps.
    ''' </summary>
    Public Function DajKlasuZaProdajuNaRate() As NovaProdajaRate
        _UnosProdajeRate = New NovaProdajaRate(_Datum, m_SveUkupno, _Sustav)
        _JeProdajaRate = True
        Return _UnosProdajeRate
    End Function

    ''' <summary>
    ''' Returns the next line number, which is the largest rbr plus 1. For example, rows numbered 1,
    ''' 2 and 5 give 6. It returns 1 for a missing or empty table, and also when Compute or the
    ''' conversion fails, such as when every rbr is null.
    ''' </summary>
    Public Function MaxRbrArtikli() As Integer
        Dim iBrojRedova As Integer = 1

        If Not m_Tablica Is Nothing AndAlso m_Tablica.Rows.Count > 0 Then
            Try
                iBrojRedova = CInt(m_Tablica.Compute("MAX(rbr)", String.Empty)) + 1
            Catch exc As Exception

            End Try
        End If

        Return iBrojRedova

    End Function


End Class
