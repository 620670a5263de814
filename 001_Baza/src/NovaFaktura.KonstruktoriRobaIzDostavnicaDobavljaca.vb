' Builds invoice objects in several ways and can fill an invoice's item table from supplier
' delivery notes. Each constructor that creates a new number builds a local identifier from the
' number, the year and the system. It checks that identifier against the shared
' kGlavna.IntegeriFakture set and raises the number until the identifier is free. The constructors
' that load data set mjenjam to True first and back to False at the end, and they call
' InicijalizirajTablice before any loader that fills m_Tablica.
Imports System.Data.SQLite
Partial Public Class NovaFaktura
    Implements IDisposable
    Implements System.ComponentModel.INotifyPropertyChanged

#Region "Property Changed"
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raises PropertyChanged with the given property name so bound controls refresh.
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(info))
    End Sub
#End Region

    'Public PUBLIC FUNCTIONS

    '    END PUBLIC FUNCTION
    'PRIVATE FUNCITON


    Public Function UcitajRobuIzDostavnicaDObavljaca(mIndexi As Integer()) As Byte
        If (Not mIndexi Is Nothing) Then
            Using cnProvjere As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
                Try
                    cnProvjere.Open()
                    ' Only the date of the first delivery note in mIndexi is read, and it decides
                    ' the price conversion for every note in the call.
                    Dim cmdDatum As New SQLiteCommand("SELECT  Datum  FROM DostavniceDobavljaca WHERE ID = " & mIndexi(0).ToString, cnProvjere)
                    Dim dtt As Date = CDate(cmdDatum.ExecuteScalar)
                    ' Conversion applies when the delivery note is dated before 2023, this invoice
                    ' is dated after 2022 and kGlavna.UcitajEuroIzKune is set.
                    Dim jeEUR As Boolean = ((dtt.Year < 2023 And _Datum.Year > 2022 And kGlavna.UcitajEuroIzKune))
                    Dim sSQL As String = "SELECT IDArtikal, Sifra, Naziv, Mjera, tbp, (SELECT Stopa FROM Porezi WHERE ID = tbp), Kolicina, NabCijena, ProdCijena, 0, 0, ProdCijena, DodatniTekst AS Dodatno FROM DostavniceDobavljacaArtikli  WHERE IDDostavnica IN "

                    If (jeEUR = True) Then
                        ' Same columns as the plain query, but both prices are divided by 7.5345
                        ' and rounded to two decimals in SQL, so the row code below handles either
                        ' query unchanged.
                        sSQL = "SELECT IDArtikal, Sifra, Naziv, Mjera, tbp, (SELECT Stopa FROM Porezi WHERE ID = tbp), Kolicina, round((NabCijena/7.5345),2) AS NabCijena, round((ProdCijena/7.5345),2) AS ProdCijena, 0, 0, round((ProdCijena/7.5345),2) , DodatniTekst AS Dodatno FROM DostavniceDobavljacaArtikli  WHERE IDDostavnica IN "
                    End If

                    ' Ordering by delivery note and then by rbr keeps the items in their original
                    ' order, note after note.
                    sSQL = sSQL & DajIndexiSqlIn(mIndexi) & " ORDER BY IDDostavnica, rbr"
                    cmdDatum.CommandText = sSQL
                    ' CloseConnection closes cnProvjere when the reader is closed.
                    Dim dtrArtikli As SQLiteDataReader = cmdDatum.ExecuteReader(CommandBehavior.CloseConnection)
                    ' rbr runs from 1 across all selected notes, so items keep consecutive
                    ' positions even when several notes are merged.
                    Dim cnt As Integer = 1
                    With dtrArtikli
                        Do While .Read
                            Dim row As DataRow = m_Tablica.NewRow
                            row.Item("IDArtikal") = dtrArtikli(0)
                            row.Item("Sifra") = dtrArtikli(1)
                            row.Item("Naziv") = dtrArtikli(2)

                            If (bPredlozakFaktura.FakturaArtikliDodatno = True) Then
                                row.Item("DodatniTekst") = dtrArtikli("Dodatno")
                            End If

                            row.Item("Mjera") = dtrArtikli(3)
                            row.Item("TBP") = dtrArtikli(4)
                            row.Item("PorezStopa") = dtrArtikli(5)
                            row.Item("Kolicina") = dtrArtikli(6)

                            ' Column 7 (NabCijena) goes to CijenaNabava, while the price column
                            ' NabCijena receives column 8, the delivery note's selling price.
                            row.Item("CijenaNabava") = dtrArtikli(7)
                            If bOpcijeTvrtka.StriktnoRacunanje = True Then
                                ' In strict mode the price is rounded to FakturaCijenaDecimala
                                ' places using the midpoint rule in ZaokruzivanjeDecimala.
                                row.Item("NabCijena") = Decimal.Round(CDec(dtrArtikli(8)), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            Else
                                row.Item("NabCijena") = CDec(dtrArtikli(8))
                            End If

                            ' Items from delivery notes start with no rebate or discount, so
                            ' Cijena equals NabCijena.
                            row.Item("RabatPosto") = 0
                            row.Item("Rabat") = 0
                            row.Item("PopustPosto") = 0
                            row.Item("Popust") = 0

                            row.Item("Cijena") = row.Item("NabCijena")

                            ' Tax is computed on the unrounded line value, for example Cijena 10,
                            ' Kolicina 3, Stopa 25 gives 30 / 100 * 25 = 7.5.
                            row.Item("PorezIznos") = CDec(row.Item("Cijena")) * CDec(row.Item("Kolicina")) / 100 * CDec(row.Item("PorezStopa"))

                            If bOpcijeTvrtka.StriktnoRacunanje = True Then
                                row.Item("RabatIznos") = Decimal.Round(CDec(row.Item("Rabat")) * CDec(row.Item("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                                row.Item("NabavaIznos") = Decimal.Round(CDec(row.Item("NabCijena")) * CDec(row.Item("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                                row.Item("Iznos") = Decimal.Round(CDec(row.Item("Cijena")) * CDec(row.Item("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                                row.Item("IznosMinusPopust") = row.Item("Iznos")
                            Else
                                row.Item("RabatIznos") = CDec(row.Item("Rabat")) * CDec(row.Item("Kolicina"))
                                row.Item("NabavaIznos") = CDec(row.Item("NabCijena")) * CDec(row.Item("Kolicina"))
                                row.Item("Iznos") = CDec(row.Item("Cijena")) * CDec(row.Item("Kolicina"))
                            End If
                            row.Item("IznosMinusPopust") = row.Item("Iznos")

                            ' Using the example above, Ukupno = 30 + 7.5 = 37.5.
                            row.Item("Ukupno") = CDec(row.Item("Iznos")) + CDec(row.Item("PorezIznos"))
                            ' Marks the row as an article line.
                            row.Item("artikal") = 1
                            row.Item("rbr") = cnt
                            cnt = cnt + 1


                            m_Tablica.Rows.Add(row)


                        Loop
                        .Close()

                    End With

                Catch ex As Exception

                Finally
                    cnProvjere.Close()
                End Try

            End Using

        End If

    End Function

    Public Property MojID As String
        Get
            Return _MojID
        End Get
        Set(value As String)
            _MojID = value
        End Set
    End Property

    ''' <summary>
    ''' Creates a new invoice dated now with the next number. Its value date and dispatch date both
    ''' equal the invoice date, and no payment delay is added here.
    ''' </summary>
    Public Sub New(numer As Integer, start As Integer, mSustav As Integer)
        _Datum = Now
        _StariDatum = _Datum
        _Numeriranje = numer
        _NumerStart = start
        _Sustav = mSustav
        _StariSustav = _Sustav
        _DatumValute = _Datum
        _DatumOtpreme = _Datum
        m_Odgoda = bOpcijeTvrtka.RacunRokPlacanja

        NoviBroj()

        ' The local identifier is built only when fiscalization is off and no business unit is
        ' configured.
        If kGlavna.Fiskalizacija = False Then
            If (Not kFiskalizacija Is Nothing AndAlso kFiskalizacija.JePoslovnaJedinicaPostavljena = True) Then


            Else
                ' The identifier is the plain concatenation of number, year and system, for
                ' example number 15, year 2024, system 1 gives "1520241".
                _MojID = m_Broj.ToString & _Datum.Year.ToString & _Sustav.ToString
                ' While another open invoice holds the identifier, the number is raised, numbers
                ' that BrojPostoji reports as taken are skipped, and the identifier is rebuilt
                ' from m_Broj.
                While (kGlavna.IntegeriFakture.Contains(_MojID))
                    Broj = Broj + 1

                    While BrojPostoji()
                        Broj = Broj + 1
                    End While

                    _MojID = m_Broj.ToString & _Datum.Year.ToString & _Sustav.ToString
                End While
                ' Registering the identifier reserves this number against later constructors.
                kGlavna.IntegeriFakture.Add(_MojID)
            End If
        End If

        InicijalizirajTablice()

    End Sub

    ''' <summary>
    ''' With ponuda False, loads the existing invoice ID. With ponuda True, creates a new numbered
    ''' invoice from the offer ID and remembers the offer in m_PonudaID.
    ''' </summary>
    Public Sub New(numer As Integer, start As Integer, ID As Integer, mSustav As Integer, Optional ponuda As Boolean = False)
        mjenjam = True
        InicijalizirajTablice()
        _Numeriranje = numer
        _NumerStart = start
        _Sustav = mSustav
        _StariSustav = _Sustav
        If (ponuda = False) Then
            UcitajFakturu(ID)

            If kGlavna.Fiskalizacija = False Then
                If (Not kFiskalizacija Is Nothing AndAlso kFiskalizacija.JePoslovnaJedinicaPostavljena = True) Then


                Else
                    ' A loaded invoice keeps its own number, so its identifier is registered
                    ' without the uniqueness loop.
                    _MojID = m_Broj.ToString & _Datum.Year.ToString & _Sustav.ToString
                    kGlavna.IntegeriFakture.Add(_MojID)
                End If
            End If
        Else
            _Datum = Now
            _StariDatum = _Datum
            NoviBroj()

            If kGlavna.Fiskalizacija = False Then
                If (Not kFiskalizacija Is Nothing AndAlso kFiskalizacija.JePoslovnaJedinicaPostavljena = True) Then


                Else
                    _MojID = m_Broj.ToString & _Datum.Year.ToString & _Sustav.ToString
                    While (kGlavna.IntegeriFakture.Contains(_MojID))
                        Broj = Broj + 1
                        ' CHECK BROJA 
                        While BrojPostoji()
                            Broj = Broj + 1


                        End While

                        _MojID = m_Broj.ToString & _Datum.Year.ToString & _Sustav.ToString
                    End While
                    kGlavna.IntegeriFakture.Add(_MojID)

                End If
            End If
            ' m_Odgoda is set before UcitajFakturuIzPonude so the value date below uses the
            ' company's payment term.
            m_Odgoda = bOpcijeTvrtka.RacunRokPlacanja
            UcitajFakturuIzPonude(ID)
            _DatumOtpreme = _Datum
            m_PonudaID = ID
        End If
        ' In both branches the value date is the invoice date plus m_Odgoda as it stands after
        ' loading.
        _DatumValute = _Datum.AddDays(m_Odgoda)
        mjenjam = False
    End Sub

    ''' <summary>
    ''' Creates a new numbered invoice dated now and fills it from the invoice IDLIKE. The Byte
    ''' parameter only selects this overload.
    ''' </summary>
    Public Sub New(numer As Integer, start As Integer, mSustav As Integer, IDLIKE As Integer, nesto As Byte)
        mjenjam = True
        InicijalizirajTablice()
        _Sustav = mSustav
        _StariSustav = _Sustav
        _Numeriranje = numer
        _NumerStart = start
        _Datum = Now
        _StariDatum = _Datum
        m_Odgoda = bOpcijeTvrtka.RacunRokPlacanja


        NoviBroj()

        If kGlavna.Fiskalizacija = False Then
            If (Not kFiskalizacija Is Nothing AndAlso kFiskalizacija.JePoslovnaJedinicaPostavljena = True) Then


            Else
                _MojID = m_Broj.ToString & _Datum.Year.ToString & _Sustav.ToString
                While (kGlavna.IntegeriFakture.Contains(_MojID))
                    Broj = Broj + 1
                    ' CHECK BROJA 
                    While BrojPostoji()
                        Broj = Broj + 1


                    End While

                    _MojID = m_Broj.ToString & _Datum.Year.ToString & _Sustav.ToString
                End While
                kGlavna.IntegeriFakture.Add(_MojID)

            End If
        End If
        ' Copying runs after the new number and identifier are set, and the dates are fixed
        ' afterwards, so the copy gets today's dates and the company payment term.
        UcitajFakturuLIKE(IDLIKE)
        _DatumValute = _Datum.AddDays(m_Odgoda)
        _DatumOtpreme = _Datum
        mjenjam = False
    End Sub

    ''' <summary>
    ''' Creates a new numbered invoice from the periodic invoice ID_PERIODICNOG and marks it as
    ''' periodic. The two Byte parameters only select this overload.
    ''' </summary>
    Public Sub New(numer As Integer, start As Integer, mSustav As Integer, ID_PERIODICNOG As Integer, nesto As Byte, jOSnesto As Byte)

        mjenjam = True
        InicijalizirajTablice()
        _IDPeriodicnog = ID_PERIODICNOG
        _JePeriodcni = True
        _Sustav = mSustav
        _StariSustav = _Sustav
        _Numeriranje = numer
        _NumerStart = start

        _Datum = Now
        _StariDatum = _Datum
        m_Odgoda = bOpcijeTvrtka.RacunRokPlacanja

        NoviBroj()

        If kGlavna.Fiskalizacija = False Then
            If (Not kFiskalizacija Is Nothing AndAlso kFiskalizacija.JePoslovnaJedinicaPostavljena = True) Then


            Else
                _MojID = m_Broj.ToString & _Datum.Year.ToString & _Sustav.ToString
                While (kGlavna.IntegeriFakture.Contains(_MojID))
                    Broj = Broj + 1
                    ' CHECK BROJA 
                    While BrojPostoji()
                        Broj = Broj + 1


                    End While

                    _MojID = m_Broj.ToString & _Datum.Year.ToString & _Sustav.ToString
                End While
                kGlavna.IntegeriFakture.Add(_MojID)

            End If
        End If

        ' UcitajPeriodicni must run before PostelajArtikleZaPeriodicni, which places the items for
        ' the periodic invoice.
        UcitajPeriodicni()
        PostelajArtikleZaPeriodicni()

        ' Value and dispatch dates are set last, from the date in effect after the periodic data
        ' has loaded.
        _DatumValute = _Datum.AddDays(m_Odgoda)
        _DatumOtpreme = _Datum
        mjenjam = False
    End Sub


End Class
