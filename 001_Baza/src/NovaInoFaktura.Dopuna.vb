Imports System.Data.SQLite

''' <summary>
''' Members of NovaInoFaktura that follow their twins in NovaFaktura.
''' </summary>
Partial Public Class NovaInoFaktura

    ''' <summary>
    ''' Releases the line table once, and takes this invoice's number off kGlavna.IntegeriFakture.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The guard makes a second Dispose call do nothing: the table is disposed, the invoice ID
        ' removed and the instalment entry disposed at most once, because disposedValue is set
        ' right after the block.
        If Not disposedValue Then
            m_Tablica.Dispose()
            ' Contains is checked before Remove, so disposing an invoice whose ID is not in
            ' kGlavna.IntegeriFakture leaves that collection untouched.
            If kGlavna.IntegeriFakture.Contains(_MojID) Then kGlavna.IntegeriFakture.Remove(_MojID)
            ' _UnosProdajeRate may never have been created, so it is disposed only when it is set.
            If _UnosProdajeRate IsNot Nothing Then _UnosProdajeRate.Dispose()
        End If
        disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' Tells the runtime not to run a finalizer for this object, since the disposing work above
        ' has already been done.
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Returns the stored array reference itself, so a caller that changes an element changes this
    ''' invoice's array.
    ''' </summary>
    ReadOnly Property IndexiDostavnice As Integer()
        Get
            Return _IndexiDostavnice
        End Get
    End Property

    ''' <summary>
    ''' Opens a saved invoice for editing (Uredi = 1): its header with the currency, its lines with
    ''' their base-language names, its e-invoice data and its attachments, as NovaFaktura and
    ''' UcitajFakturuIzPonude do. Sustav 1 reads the retail tables.
    ''' </summary>
    Public Function UcitajFakturu(ByVal ID_Fakture As Integer) As Integer
        ' Uredi = 1 makes UcitajStavkeFakture copy each line's database ID into its row; the copy
        ' loaders set 0 and get rows without IDs.
        Uredi = 1
        m_IDFakture = ID_Fakture
        Using veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                ' mjenjam stays True for the whole load and is cleared in Finally before the
                ' single RowChanged call, so that call runs with it off, even after an error.
                mjenjam = True
                veza.Open()
                ' The reader below reads columns by position, so this column order must stay in
                ' step with the ordinals 0 to 17. Column 9 counts the delivery notes linked to
                ' this invoice.
                Dim sql As String = "SELECT Datum, Broj, Partner, Odgoda, BrojDodatno, Komentar, IDNacPlac, IDPonuda, DatumOtpreme, (SELECT COUNT(*) FROM Dostavnice WHERE IDFaktura = @ID), Izradio, Model, PozivBroj, IDOperater, IspisJezik, IDValuta, Jedinica, Tecaj FROM Fakture WHERE ID = @ID"
                ' Retail uses parallel tables, so both table names in the text are swapped;
                ' "IDFaktura" is not touched because it does not contain "Fakture".
                If _Sustav = Enumi.iSustav.Maloprodaja Then sql = sql.Replace("Fakture", "FaktureMalo").Replace("Dostavnice", "DostavniceMalo")
                Dim naredba As New SQLiteCommand(sql, veza)
                naredba.Parameters.AddWithValue("@ID", m_IDFakture)
                ' With no matching row, Read is False and every header field keeps the value it
                ' had before the call.
                Using dr As SQLiteDataReader = naredba.ExecuteReader(CommandBehavior.SingleRow)
                    If dr.Read() Then
                        With dr
                            _Datum = .GetDateTime(0)
                            ' Old-value copies are taken right after the loaded values are set.
                            _StariDatum = _Datum
                            m_Broj = .GetInt32(1)
                            Partner = .GetInt32(2)
                            m_StariPartner = m_Partner
                            m_Odgoda = .GetInt32(3)
                            If Not .IsDBNull(4) Then _BrojDodatno = .GetString(4)
                            If Not .IsDBNull(5) Then _Komentar = .GetString(5)
                            If Not .IsDBNull(6) Then _NacinPlacanja = .GetInt32(6)
                            If Not .IsDBNull(7) Then m_PonudaID = .GetInt32(7)
                            ' CDate converts whatever type the column holds, where GetDateTime
                            ' would need a real date value.
                            If Not .IsDBNull(8) Then _DatumOtpreme = CDate(.Item(8))
                            ' Any count above zero marks the invoice as having a delivery note; a
                            ' count of 0 leaves _JeDostavnica unchanged.
                            If Not .IsDBNull(9) AndAlso CInt(.Item(9)) > 0 Then _JeDostavnica = True
                            If Not .IsDBNull(10) Then _Izradio = .GetString(10)
                            If Not .IsDBNull(11) Then _Model = .GetString(11)
                            If Not .IsDBNull(12) Then _PozivNaBroj = .GetString(12)
                            If Not .IsDBNull(13) Then _IDOperater = .GetInt32(13)
                            If Not .IsDBNull(14) Then _IspisJezik = .GetInt32(14)
                            If Not .IsDBNull(15) Then _IDValuta = .GetInt32(15)
                            If Not .IsDBNull(16) Then _TecajJedinica = .GetDecimal(16)
                            If Not .IsDBNull(17) Then _Tecaj = .GetDecimal(17)
                        End With
                    End If
                End Using

                ' The header command is reused; UcitajStavkeFakture replaces its text and
                ' parameters. False means amounts are taken as stored, with no division.
                UcitajStavkeFakture(naredba, m_IDFakture, False)
                ' Receives the same command and the invoice ID after the line query has used it.
                UcitajERacunDodatno(naredba, m_IDFakture)

                ' The ID is an Integer and is written into the text, so the @ID parameter left by
                ' the line query is not referenced here.
                sql = "SELECT ID, [FileName] FROM FakturePrivitci WHERE IDFaktura = " & m_IDFakture.ToString
                If _Sustav = Enumi.iSustav.Maloprodaja Then sql = sql.Replace("FakturePrivitci", "FaktureMaloPrivitci")
                naredba.CommandText = sql
                Using dr As SQLiteDataReader = naredba.ExecuteReader()
                    While dr.Read
                        ' Columns 0 and 1 of _TablicaDatoteke take the attachment ID and file
                        ' name. Rows are appended, and nothing clears rows loaded earlier.
                        Dim red As DataRow = _TablicaDatoteke.NewRow
                        red(0) = dr.Item(0)
                        red(1) = dr.Item(1)
                        _TablicaDatoteke.Rows.Add(red)
                    End While
                End Using
                ' -1 stands for no currency set, and then the flag is not recomputed.
                If _IDValuta > -1 Then _ValutaJeManjaOdOsnovne = kGlavna.ValutaJeManjaOdOSnovne(_IDValuta)
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                mjenjam = False
                ' A single call with a null row and the Add action follows all the rows added
                ' while mjenjam was True.
                m_TablaArtikli_RowChanged(Nothing, New DataRowChangeEventArgs(Nothing, DataRowAction.Add))
                RedoviValuteZaArtikle()
                ' Taken last, after the two calls above have run on the loaded lines.
                m_StariSveUkupno = m_SveUkupno
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Copies the partner, delay, comment, currency and lines of invoice ID_LIKE into this new
    ''' invoice (Uredi = 0); kuna amounts of an invoice before 2023 become euro when
    ''' kGlavna.UcitajEuroIzKune says so.
    ''' </summary>
    Public Function UcitajFakturuLIKE(ByVal ID_LIKE As Integer) As Integer
        ' Uredi = 0 makes the copied lines carry no IDs, so they are not tied to the source
        ' invoice's lines.
        Uredi = 0
        Using veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                mjenjam = True
                veza.Open()
                Dim zaEuro As Boolean
                ' Datum is read only to decide the conversion; the new invoice keeps its own
                ' _Datum.
                Dim sql As String = "SELECT Partner, Odgoda, Komentar, IspisJezik, IDValuta, Jedinica, Tecaj, IDNacPlac, Datum FROM Fakture WHERE ID = @ID"
                If _Sustav = Enumi.iSustav.Maloprodaja Then sql = sql.Replace("Fakture", "FaktureMalo")
                Dim naredba As New SQLiteCommand(sql, veza)
                naredba.Parameters.AddWithValue("@ID", ID_LIKE)
                Using dr As SQLiteDataReader = naredba.ExecuteReader(CommandBehavior.SingleRow)
                    If dr.Read Then
                        With dr
                            Partner = .GetInt32(0)
                            m_Odgoda = .GetInt32(1)
                            If Not .IsDBNull(2) Then _Komentar = .GetString(2)
                            If Not .IsDBNull(3) Then _IspisJezik = .GetInt32(3)
                            If Not .IsDBNull(4) Then _IDValuta = .GetInt32(4)
                            If Not .IsDBNull(5) Then _TecajJedinica = .GetDecimal(5)
                            If Not .IsDBNull(6) Then _Tecaj = .GetDecimal(6)
                            If Not .IsDBNull(7) Then _NacinPlacanja = .GetInt32(7)
                            ' And does not short-circuit, so kGlavna.UcitajEuroIzKune is read in
                            ' every case. A source from 2022, a new invoice dated 2023 and the
                            ' flag True give zaEuro True; a 2023 source gives False. With no
                            ' source row zaEuro stays False.
                            zaEuro = CDate(.Item("Datum")).Year < 2023 And _Datum.Year > 2022 And kGlavna.UcitajEuroIzKune
                        End With
                    End If
                End Using

                UcitajStavkeFakture(naredba, ID_LIKE, zaEuro)
                If _IDValuta > -1 Then _ValutaJeManjaOdOsnovne = kGlavna.ValutaJeManjaOdOSnovne(_IDValuta)
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                mjenjam = False
                m_TablaArtikli_RowChanged(Nothing, New DataRowChangeEventArgs(Nothing, DataRowAction.Add))
                RedoviValuteZaArtikle()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Appends the lines of invoice ID to m_Tablica, numbered from 1, with their base-language names
    ''' (FakturaArtikliIno, else the name itself), as UcitajFakturuIzPonude reads an offer's lines.
    ''' A copy (zaEuro or not) keeps no line IDs.
    ''' </summary>
    Private Sub UcitajStavkeFakture(ByVal naredba As SQLiteCommand, ByVal ID As Integer, ByVal zaEuro As Boolean)
        ' Rows are filled by column name, so the aliases (ID, OriginalNaziv, OriginalDodatniTekst)
        ' must match the names used below. The LEFT JOIN keeps lines that have no
        ' FakturaArtikliDodatno row; their Dodatno columns come back as DBNull.
        Dim sql As String = "SELECT IDArtikal, Sifra, Naziv, Mjera, TBP, PorezStopa, CijenaNabava, NabCijena, Cijena, Rabat, RabatPosto, PorezIznos, Kolicina, Ukupno, rbr, artikal, DodatniTekst, Skonto, SkontoPosto, FakturaArtikli.ID AS ID, " &
            "(SELECT Naziv FROM FakturaArtikliIno WHERE IDFakturaArtikal = FakturaArtikli.ID) AS OriginalNaziv, (SELECT DodatniTekst FROM FakturaArtikliIno WHERE IDFakturaArtikal = FakturaArtikli.ID) AS OriginalDodatniTekst, " &
            "Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Dodatno7, Dodatno8, Dodatno9, Dodatno10 FROM FakturaArtikli LEFT OUTER JOIN FakturaArtikliDodatno ON FakturaArtikli.ID = FakturaArtikliDodatno.ID WHERE IDFaktura = @ID ORDER BY rbr"
        If zaEuro Then
            ' Each listed amount column is divided by 7.5345 and rounded to 2 decimals, so 75.35
            ' becomes round(10.0006, 2) = 10.00. The pattern includes the comma after the name, so
            ' RabatPosto and SkontoPosto are not matched by Rabat and Skonto.
            For Each kolona As String In {"CijenaNabava", "NabCijena", "Cijena", "Rabat", "PorezIznos", "Ukupno", "Skonto"}
                sql = sql.Replace(", " & kolona & ",", ", round((" & kolona & "/7.5345),2) AS " & kolona & ",")
            Next
        End If
        ' Runs after the euro replacement, so the rewritten amount columns also point at the
        ' retail tables.
        If _Sustav = Enumi.iSustav.Maloprodaja Then sql = sql.Replace("FakturaArtikli", "FakturaArtikliMalo")
        naredba.CommandText = sql
        ' The caller's command may still hold parameters from its header query, so they are
        ' cleared and @ID is bound again to this ID.
        naredba.Parameters.Clear()
        naredba.Parameters.AddWithValue("@ID", ID)
        ' Lines are renumbered 1, 2, 3 in rbr order, whatever numbers were stored.
        Dim brojac As Integer = 1
        Using dr As SQLiteDataReader = naredba.ExecuteReader()
            While dr.Read
                Dim red As DataRow = m_Tablica.NewRow
                ' These columns are copied as read; with zaEuro the amounts among them arrive
                ' already divided.
                For Each kolona As String In {"IDArtikal", "Sifra", "Naziv", "Mjera", "TBP", "PorezStopa", "CijenaNabava", "DodatniTekst", "PorezIznos", "Kolicina", "Rabat", "RabatPosto", "Ukupno", "artikal"}
                    red(kolona) = dr(kolona)
                Next
                If Uredi = 1 Then red("ID") = dr("ID")
                red("Cijena") = CDec(dr("Cijena"))
                ' The list price is rebuilt from the net unit price plus the per-unit discount:
                ' Cijena 180 and Rabat 20 give NabCijena 200.
                red("NabCijena") = CDec(dr("Cijena")) + CDec(dr("Rabat"))
                ' Amount before tax at the net price: 180 × 3 gives 540.
                red("Iznos") = CDec(dr("Cijena")) * CDec(dr("Kolicina"))
                ' The stored Skonto columns feed the row's Popust columns under different names.
                red("PopustPosto") = dr("SkontoPosto")
                red("Popust") = dr("Skonto")
                ' The net of tax is the stored total minus its tax: 675 − 135 gives 540.
                red("IznosMinusPopust") = CDec(dr("Ukupno")) - CDec(dr("PorezIznos"))
                If bOpcijeTvrtka.StriktnoRacunanje Then
                    ' In strict mode both totals are rounded to the company's invoice price
                    ' decimals with its rounding mode; otherwise they keep full decimal precision.
                    red("RabatIznos") = Math.Round(CDec(red("Rabat")) * CDec(red("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    red("NabavaIznos") = Math.Round(CDec(red("NabCijena")) * CDec(red("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                Else
                    red("RabatIznos") = CDec(red("Rabat")) * CDec(red("Kolicina"))
                    red("NabavaIznos") = CDec(red("NabCijena")) * CDec(red("Kolicina"))
                End If
                ' A line with no FakturaArtikliIno row uses its own name and text as the
                ' base-language values.
                red("NazivOsnovni") = If(IsDBNull(dr("OriginalNaziv")), red("Naziv"), dr("OriginalNaziv"))
                red("DodatniTekstOsnovni") = If(IsDBNull(dr("OriginalDodatniTekst")), red("DodatniTekst"), dr("OriginalDodatniTekst"))
                red("rbr") = brojac
                brojac += 1
                ' Copies Dodatno1 to Dodatno10, DBNull included, so the row columns must exist
                ' under these names.
                For i As Integer = 1 To 10
                    red("Dodatno" & i.ToString) = dr("Dodatno" & i.ToString)
                Next
                m_Tablica.Rows.Add(red)
            End While
        End Using
    End Sub

    ''' <summary>
    ''' Loads partner, delay and instalment data of the recurring template _IDPeriodicnog, then
    ''' appends one invoice line per template article in rbr order. On error it shows the message
    ''' and returns 0.
    ''' </summary>
    Public Function UcitajPeriodicni() As Byte
        ' A new invoice built from the template, so its lines carry no IDs.
        Uredi = 0
        Using veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                mjenjam = True
                veza.Open()

                ' PutaIzvrseno counts the execution records for this template and gives the
                ' instalment number below.
                Dim sSQL As String = "SELECT IDPartner, Odgoda, PeriodOsnovni.ID, BoolArtikliTekst, DodatniTekstArtikli,(SELECT COUNT(*) FROM PeriodicniIzvrseno WHERE IDPeriodicni=Periodicni.ID) AS PutaIzvrseno, BrojIzvrsiti FROM Periodicni INNER JOIN PeriodOsnovni ON Periodicni.ID = IDPeriod WHERE Periodicni.ID = @IDPeriod"
                Dim naredba As New SQLiteCommand(sSQL, veza)
                Dim citac As SQLiteDataReader
                naredba.Parameters.AddWithValue("@IDPeriod", _IDPeriodicnog)

                ' This reader must be closed before the same command and connection run the
                ' article query.
                citac = naredba.ExecuteReader(CommandBehavior.SingleRow)
                Dim IDPeriodicni As Integer

                ' If the template row is missing, m_Partner stays -1 and IDPeriodicni stays 0,
                ' so the article query then matches IDPeriodOsnovni = 0.
                If citac.Read Then
                    With citac
                        m_Partner = .GetInt32(0)
                        ' This replaces the delay taken from the options, so the due date set
                        ' after loading uses the template's delay.
                        m_Odgoda = .GetInt32(1)
                        ' Column 2 is PeriodOsnovni.ID, not Periodicni.ID; the article query is
                        ' keyed on it.
                        IDPeriodicni = .GetInt32(2)
                        ' The flag is set only when BoolArtikliTekst is numeric and above 0;
                        ' nothing here sets it back to False, and the text is used later by
                        ' PostelajArtikleZaPeriodicni.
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
                        ' The number of past executions plus one is this invoice's instalment:
                        ' after 2 executions it is instalment 3.
                        If Not .IsDBNull(5) Then _RataBroj = CInt(.Item(5)) + 1
                        If Not .IsDBNull(6) Then _UkupnoBrojRata = CInt(.Item(6))
                    End With
                End If
                citac.Close()
                ' Each CASE picks the source table by artikal: 0 services, 1 articles, 2
                ' NormativPravi, which supplies IDMjera and IDPorez as Mjera and TBP. Only artikal
                ' 1 has a purchase price; 0 and 2 get 0. Any other artikal value yields NULL in
                ' these columns.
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
                ' The article query uses a different parameter name, so the old parameter is
                ' dropped.
                naredba.Parameters.Clear()
                naredba.Parameters.AddWithValue("@IDPeriodZaArtikle", IDPeriodicni)

                ' Closing this reader also closes the connection.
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

                        ' The catalogue price becomes the list price; Cijena is derived from it
                        ' after the discount.
                        Red("NabCijena") = .Item("Cijena")
                        Red("Kolicina") = .Item("Kolicina")
                        Red("RabatPosto") = .Item("RabatPosto")

                        If CDec(Red("RabatPosto")) > 0 Then
                            ' Per-unit discount: 200 at 10 % gives 20.
                            Red("Rabat") = CDec(Red("NabCijena")) / 100 * CDec(Red("RabatPosto"))
                        Else
                            Red("Rabat") = 0
                        End If
                        If bOpcijeTvrtka.StriktnoRacunanje Then
                            ' In strict mode the unit price is rounded first and the amount is
                            ' computed from the rounded price.
                            Red("Cijena") = Math.Round(CDec(Red("NabCijena")) - CDec(Red("Rabat")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            Red("Iznos") = Math.Round(CDec(Red("Cijena")) * CDec(Red("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        Else
                            Red("Cijena") = CDec(Red("NabCijena")) - CDec(Red("Rabat"))
                            Red("Iznos") = CDec(Red("Cijena")) * CDec(Red("Kolicina"))
                        End If
                        ' The tax is a percentage of Iznos and is not rounded in either mode: 540
                        ' at 25 % gives 135.
                        If CDec(Red("PorezStopa")) > 0 Then
                            Red("PorezIznos") = CDec(Red("Iznos")) / 100 * CDec(Red("PorezStopa"))
                        Else
                            Red("PorezIznos") = 0
                        End If

                        ' This template number is replaced by the running index before the row is
                        ' added.
                        Red("rbr") = .Item("rbr")
                        Red("artikal") = .Item("artikal")

                        If bOpcijeTvrtka.StriktnoRacunanje Then
                            Red("RabatIznos") = Math.Round(CDec(Red("Rabat")) * CDec(Red("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            Red("NabavaIznos") = Math.Round(CDec(Red("NabCijena")) * CDec(Red("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        Else
                            Red("RabatIznos") = CDec(Red("Rabat")) * CDec(Red("Kolicina"))
                            Red("NabavaIznos") = CDec(Red("NabCijena")) * CDec(Red("Kolicina"))
                        End If
                        ' Overwrites the template rbr with a running index from 1, so gaps in
                        ' the template numbering disappear while its order is kept.
                        Red("rbr") = i
                        i += 1
                        m_Tablica.Rows.Add(Red)
                    Loop
                    ' Closing the reader also closes the connection, because of
                    ' CommandBehavior.CloseConnection.
                    .Close()
                End With
            Catch ex As Exception
                MsgBox(ex.Message)
                ' The Byte result is never assigned, so this returns 0; Finally still runs first
                ' and resets mjenjam.
                Exit Function
            Finally
                mjenjam = False
                ' Runs once after all rows are added, also after an error, and only after
                ' mjenjam is reset.
                m_TablaArtikli_RowChanged(Nothing, New DataRowChangeEventArgs(Nothing, DataRowAction.Add))

            End Try
        End Using
    End Function

    ''' <summary>
    ''' Reads the template flag, text and instalment numbers set by UcitajPeriodicni, and changes
    ''' every row in m_Tablica, so it must run after the lines are loaded.
    ''' </summary>
    Private Function PostelajArtikleZaPeriodicni() As Byte
        ' The text is appended only when the template flag is positive and the text is not
        ' empty.
        If bArtikliNaziv And strArtikliNaziv.Length > 0 Then
            ' Runs over all rows in the table, including any that were in it before the template
            ' lines were added.
            For i As Integer = 0 To m_Tablica.Rows.Count - 1
                ' Fills the placeholders with this instalment and the total, so "rata
                ' <RATA>/<BROJ_RATA>" with 3 and 12 becomes "rata 3/12". <RATA> does not match
                ' inside <RATA_UKUPNO>, so replace order does not matter.
                Dim naziv_s_ratom As String = strArtikliNaziv.Replace("<RATA>", _RataBroj.ToString).Replace("<RATA_UKUPNO>", _UkupnoBrojRata.ToString).Replace("<BROJ_RATA>", _UkupnoBrojRata.ToString)
                ' The text is appended after one space to the current name, so a second call
                ' appends it again: "Najam" becomes "Najam rata 3/12".
                m_Tablica.Rows(i).Item("Naziv") = m_Tablica.Rows(i).Item("Naziv").ToString & " " & naziv_s_ratom
            Next
        End If
    End Function

End Class
