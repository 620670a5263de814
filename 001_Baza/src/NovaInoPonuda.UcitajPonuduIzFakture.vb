' Fills this quote's header fields and its item table m_Tablica either from an existing invoice or
' from a saved quote in the local SQLite database, and works out the next quote number. Both
' loaders follow the same path: open a connection, read one header row, then read the item rows
' ordered by rbr, renumber them from 1 and add them to m_Tablica while mjenjam is held True. In
' their Finally blocks both clear mjenjam, call m_TablaArtikli_RowChanged once with no row, and
' then call RedoviValuteZaArtikle, even if loading failed. The invoice loader rebuilds unit prices
' from stored totals and can scale money columns by 7.5345, while the quote loader keeps stored
' prices and also loads attachments into _TablicaDatoteke. NoviBroj reads _Datum and _Numeriranje,
' so both must be set before it is called.
Imports PdfSharp
Imports System.Windows.Forms
Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.Rendering
Imports MigraDoc.DocumentObjectModel.Styles
Imports MigraDoc.DocumentObjectModel.Tables
Imports System.Data.SQLite

Partial Public Class NovaInoPonuda
    Implements IDisposable
    Implements System.ComponentModel.INotifyPropertyChanged
#Region "Properties"
    ''' <summary>
    ''' Set together with _Datum when UcitajPonudu reads the quote header, so it keeps that loaded
    ''' date as a separate copy even if _Datum is changed afterwards.
    ''' </summary>
    Private _StariDatum As Date
#End Region
    ''' <summary>
    ''' Copies an invoice into this quote: it takes the header values and the item rows but not the
    ''' invoice's number or date. _Sustav 1 reads the "Malo" tables instead of the default ones. Any
    ''' exception is shown in a message box, and the Finally block still runs.
    ''' </summary>
    Public Function UcitajPonuduIzFakture(ByVal ID_LIKE As Integer, _Sustav As Integer) As Integer
        Using cn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                mjenjam = True
                cn.Open()
                Dim _IDP As String = String.Empty
                Dim upit As String = "SELECT Partner, Odgoda, Komentar, IDNacPlac, IspisJezik, IDValuta, Jedinica, Tecaj, Datum FROM Fakture WHERE ID = @ID"
                ' String.Replace changes only the FROM clause here, because "Fakture" occurs just
                ' once in the query.
                If _Sustav = 1 Then
                    upit = upit.Replace("Fakture", "FaktureMalo")
                End If
                Dim cmd As New SQLiteCommand(upit, cn)
                Dim konvertEuro As Boolean
                cmd.Parameters.AddWithValue("@ID", ID_LIKE)
                ' Only one header row is expected per ID. If no row is found, every header field
                ' keeps its current value and konvertEuro stays False.
                Dim rdr As SQLiteDataReader = cmd.ExecuteReader(CommandBehavior.SingleRow)

                If rdr.Read Then
                    With rdr
                        Partner = .GetInt32(0)
                        m_Odgoda = .GetInt32(1) ' !OVO NE CHECKA!
                        If Not .IsDBNull(2) Then
                            _Komentar = .GetString(2)
                        End If
                        If Not .IsDBNull(4) Then
                            _IspisJezik = .GetInt32(4)
                        End If
                        If Not .IsDBNull(5) Then
                            _IDValuta = .GetInt32(5)
                        End If
                        If Not .IsDBNull(6) Then
                            _TecajJedinica = CDec(.Item(6))
                        End If
                        If Not .IsDBNull(7) Then
                            _Tecaj = CDec(.Item(7))
                        End If

                        ' Datum is read by name and passed through CDate. A NULL value throws
                        ' here, which jumps to the Catch block, so no items are loaded.
                        Dim _DatumFakture As Date = CDate(.Item("Datum"))
                        ' Conversion applies only when the invoice is dated before 2023, this
                        ' quote's _Datum is after 2022, and kGlavna.UcitajEuroIzKune is set.
                        ' Because And is used, all three operands are evaluated.
                        konvertEuro = _DatumFakture.Year < 2023 And _Datum.Year > 2022 And kGlavna.UcitajEuroIzKune
                    End With
                End If
                rdr.Close()

                upit = "SELECT IDArtikal, IDFaktura, Sifra, Naziv, Mjera, TBP, PorezStopa, CijenaNabava, NabCijena, Cijena, Rabat, RabatPosto, PorezIznos, Kolicina, Ukupno, rbr, artikal, DodatniTekst, (SELECT Naziv FROM FakturaArtikliIno WHERE IDFaktura = @ID AND IDFakturaArtikal = IDArtikal) AS OriginalNaziv, (SELECT DodatniTekst FROM FakturaArtikliIno WHERE IDFaktura = @ID AND IDFakturaArtikal = IDArtikal) AS OriginalDodatniTekst, Skonto, SkontoPosto, FakturaArtikli.ID AS ID, Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Dodatno7, Dodatno8, Dodatno9, Dodatno10 " & " FROM  FakturaArtikli LEFT OUTER JOIN FakturaArtikliDodatno ON FakturaArtikli.ID = FakturaArtikliDodatno.ID " & " WHERE IDFaktura = @ID ORDER BY rbr"

                ' This variant divides every money column by 7.5345 and rounds the result to two
                ' decimals in SQL. For example, a Cijena of 100 becomes 13.27232... and is rounded
                ' to 13.27. Percentages, quantities and texts pass through unchanged.
                If konvertEuro Then
                    upit = "SELECT IDArtikal, IDFaktura, Sifra, Naziv, Mjera, TBP, PorezStopa, round((CijenaNabava/7.5345),2) AS CijenaNabava, round((NabCijena/7.5345),2) AS NabCijena, round((Cijena/7.5345),2) AS Cijena, round((Rabat/7.5345),2) AS Rabat, RabatPosto, round((PorezIznos/7.5345),2) AS PorezIznos, Kolicina, round((Ukupno/7.5345),2) AS Ukupno, rbr, artikal, DodatniTekst, (SELECT Naziv FROM FakturaArtikliIno WHERE IDFaktura = @ID AND IDFakturaArtikal = IDArtikal) AS OriginalNaziv, (SELECT DodatniTekst FROM FakturaArtikliIno WHERE IDFaktura = @ID AND IDFakturaArtikal = IDArtikal) AS OriginalDodatniTekst, round((Skonto/7.5345),2) AS Skonto, SkontoPosto, FakturaArtikli.ID AS ID, Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Dodatno7, Dodatno8, Dodatno9, Dodatno10 " & " FROM  FakturaArtikli LEFT OUTER JOIN FakturaArtikliDodatno ON FakturaArtikli.ID = FakturaArtikliDodatno.ID " & " WHERE IDFaktura = @ID ORDER BY rbr"
                End If

                ' Replace changes every occurrence of the text, so the Ino and Dodatno sub-tables
                ' and the qualified FakturaArtikli.ID column all become their "Malo" forms as
                ' well.
                If _Sustav = 1 Then
                    upit = upit.Replace("FakturaArtikli", "FakturaArtikliMalo")
                End If
                Dim _Br As Integer = 1
                cmd.CommandText = upit
                ' The command still carries the @ID parameter from the header query. With
                ' CloseConnection, closing this reader also closes cn.
                rdr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                Dim NoviRed As DataRow = Nothing
                While rdr.Read
                    NoviRed = m_Tablica.NewRow
                    NoviRed("IDArtikal") = rdr.Item("IDArtikal")
                    NoviRed("Sifra") = rdr.Item("Sifra")
                    NoviRed("Naziv") = rdr.Item("Naziv")
                    NoviRed("Mjera") = rdr.Item("Mjera")
                    NoviRed("TBP") = rdr.Item("TBP")
                    NoviRed("PorezStopa") = rdr.Item("PorezStopa")
                    NoviRed("CijenaNabava") = rdr.Item("CijenaNabava")
                    NoviRed("Ukupno") = rdr.Item("Ukupno")
                    NoviRed("PorezIznos") = rdr.Item("PorezIznos")
                    ' In strict mode each derived amount is rounded to PonudaCijenaDecimala using
                    ' the ZaokruzivanjeDecimala rounding mode, and the quantity is rounded to
                    ' PonudaKolicinaDecimala. The non-strict branch computes the same values
                    ' without any rounding.
                    If bOpcijeTvrtka.StriktnoRacunanje Then
                        NoviRed("Kolicina") = Math.Round(CDec(rdr.Item("Kolicina")), bOpcijeTvrtka.PonudaKolicinaDecimala)
                        ' The net amount is rebuilt as Ukupno minus PorezIznos. Skonto is then
                        ' added back to get the gross Iznos, and Cijena is Iznos divided by the
                        ' quantity. For example, Ukupno 125, PorezIznos 25 and Skonto 10 give
                        ' IznosMinusPopust 100 and Iznos 110. With Kolicina 4, that gives Cijena
                        ' 27.5.
                        NoviRed("IznosMinusPopust") = Math.Round(CDec(rdr.Item("Ukupno")) - CDec(rdr.Item("PorezIznos")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        NoviRed("RabatPosto") = rdr.Item("RabatPosto")
                        NoviRed("PopustPosto") = rdr.Item("SkontoPosto")
                        NoviRed("Popust") = Math.Round(CDec(rdr.Item("Skonto")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        NoviRed("DodatniTekst") = rdr.Item("DodatniTekst")
                        NoviRed("Iznos") = Math.Round(CDec(NoviRed("IznosMinusPopust")) + CDec(NoviRed("Popust")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        ' A zero quantity would divide by zero, so in that case the stored Cijena
                        ' is used instead of the derived one.
                        NoviRed("Cijena") = Math.Round(If(CDec(rdr.Item("Kolicina")) = 0D, CDec(rdr.Item("Cijena")), CDec(NoviRed("Iznos")) / CDec(rdr.Item("Kolicina"))), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        NoviRed("Rabat") = Math.Round(CDec(rdr.Item("Rabat")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        ' NabCijena is the derived Cijena plus Rabat, and both extended amounts
                        ' multiply by the quantity. Continuing the example, Rabat 2.5 gives
                        ' NabCijena 30, RabatIznos 10 and NabavaIznos 120.
                        NoviRed("NabCijena") = Math.Round(CDec(NoviRed("Cijena")) + CDec(NoviRed("Rabat")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        NoviRed("rbr") = rdr.Item("rbr")
                        NoviRed("artikal") = rdr.Item("artikal")
                        NoviRed("RabatIznos") = Math.Round(CDec(NoviRed("Rabat")) * CDec(NoviRed("Kolicina")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        NoviRed("NabavaIznos") = Math.Round(CDec(NoviRed("NabCijena")) * CDec(NoviRed("Kolicina")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    Else
                        NoviRed("Kolicina") = CDec(rdr.Item("Kolicina"))
                        NoviRed("IznosMinusPopust") = CDec(rdr.Item("Ukupno")) - CDec(rdr.Item("PorezIznos"))
                        NoviRed("RabatPosto") = rdr.Item("RabatPosto")
                        NoviRed("PopustPosto") = rdr.Item("SkontoPosto")
                        NoviRed("Popust") = rdr.Item("Skonto")
                        NoviRed("Iznos") = CDec(NoviRed("IznosMinusPopust")) + CDec(NoviRed("Popust"))
                        NoviRed("Cijena") = If(CDec(rdr.Item("Kolicina")) = 0D, CDec(rdr.Item("Cijena")), CDec(NoviRed("Iznos")) / CDec(rdr.Item("Kolicina")))
                        NoviRed("Rabat") = CDec(rdr.Item("Rabat"))
                        NoviRed("NabCijena") = CDec(NoviRed("Cijena")) + CDec(NoviRed("Rabat"))
                        NoviRed("DodatniTekst") = rdr.Item("DodatniTekst")
                        NoviRed("rbr") = rdr.Item("rbr")
                        NoviRed("artikal") = rdr.Item("artikal")
                        NoviRed("RabatIznos") = CDec(NoviRed("Rabat")) * CDec(NoviRed("Kolicina"))
                        NoviRed("NabavaIznos") = CDec(NoviRed("NabCijena")) * CDec(NoviRed("Kolicina"))
                    End If
                    NoviRed("DodatniTekst") = rdr.Item("DodatniTekst")
                    ' The correlated subqueries return NULL when no Ino row matches this article.
                    ' In that case the base name and extra text fall back to the row's own values.
                    If Not IsDBNull(rdr.Item("OriginalNaziv")) Then
                        NoviRed("NazivOsnovni") = rdr.Item("OriginalNaziv")
                    Else
                        NoviRed("NazivOsnovni") = NoviRed("Naziv")
                    End If
                    If Not IsDBNull(rdr.Item("OriginalDodatniTekst")) Then
                        NoviRed("DodatniTekstOsnovni") = rdr.Item("OriginalDodatniTekst")
                    Else
                        NoviRed("DodatniTekstOsnovni") = NoviRed("DodatniTekst")
                    End If
                    ' This overwrites the stored rbr with a running counter. Stored positions 1, 3
                    ' and 7 therefore become 1, 2 and 3, in the same order.
                    NoviRed("rbr") = _Br
                    ' The item table must have columns Dodatno1 to Dodatno10. Because of the LEFT
                    ' OUTER JOIN, an item with no Dodatno row gets DBNull in all ten columns.
                    For Each i As Integer In {1, 2, 3, 4, 5, 6, 7, 8, 9, 10}
                        NoviRed("Dodatno" & i.ToString) = rdr.Item("Dodatno" & i.ToString)
                    Next
                    _Br += 1
                    m_Tablica.Rows.Add(NoviRed)
                End While
                rdr.Close()
                rdr = Nothing
                ' The currency comparison is refreshed only when a currency ID was loaded or is
                ' already set. Otherwise _ValutaJeManjaOdOsnovne keeps its earlier value.
                If _IDValuta > -1 Then
                    _ValutaJeManjaOdOsnovne = kGlavna.ValutaJeManjaOdOSnovne(_IDValuta)
                End If
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                ' mjenjam is cleared before the manual RowChanged call. The handler therefore runs
                ' once with mjenjam False after all rows are in place, with a Nothing row and the
                ' Add action.
                mjenjam = False
                m_TablaArtikli_RowChanged(Nothing, New DataRowChangeEventArgs(Nothing, DataRowAction.Add))
                RedoviValuteZaArtikle()
            End Try
        End Using

    End Function
    ''' <summary>
    ''' Opens a saved quote for editing. It sets Uredi and m_IDPonude first, then loads the header,
    ''' the items and the attachment list in that order over one connection.
    ''' </summary>
    Public Function UcitajPonudu(ByVal ID_Fakture As Integer) As Integer
        Uredi = 1
        m_IDPonude = ID_Fakture
        Using cn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                mjenjam = True
                cn.Open()
                Dim _IDP As String = String.Empty
                Dim _Br As Integer = 1
                ' Unlike the invoice path, this reads the quote's own date, number and extra
                ' reference fields. m_Odgoda is read without a NULL check.
                Dim cmd As New SQLiteCommand("SELECT Datum, Broj, Partner, Odgoda, BrojDodatno, Komentar, IspisJezik, IDValuta, Jedinica, Tecaj, Izradio, Model, PozivBroj FROM Ponude WHERE ID = @ID", cn)
                cmd.Parameters.AddWithValue("@ID", m_IDPonude)
                Dim rdr As SQLiteDataReader = cmd.ExecuteReader(CommandBehavior.SingleRow)
                If rdr.Read Then
                    With rdr
                        _Datum = .GetDateTime(0)
                        _StariDatum = _Datum
                        m_Broj = .GetInt32(1)
                        Partner = .GetInt32(2)
                        m_Odgoda = .GetInt32(3)
                        If Not .IsDBNull(4) Then
                            _BrojDodatno = .GetString(4)
                        End If
                        If Not .IsDBNull(5) Then
                            _Komentar = .GetString(5)
                        End If
                        If Not .IsDBNull(6) Then
                            _IspisJezik = .GetInt32(6)
                        End If
                        If Not .IsDBNull(7) Then
                            _IDValuta = .GetInt32(7)
                        End If
                        If Not .IsDBNull(8) Then
                            _TecajJedinica = .GetDecimal(8)
                        End If
                        If Not .IsDBNull(9) Then
                            _Tecaj = .GetDecimal(9)
                        End If
                        If Not .IsDBNull(10) Then
                            _Izradio = .GetString(10)
                        End If
                        If Not .IsDBNull(11) Then
                            _Model = .GetString(11)
                        End If
                        If Not .IsDBNull(12) Then
                            _PozivNaBroj = .GetString(12)
                        End If
                    End With
                End If
                rdr.Close()

                cmd.CommandText = "SELECT IDArtikal, IDPonuda, Sifra, Naziv, Mjera, TBP, PorezStopa, CijenaNabava, NabCijena, Cijena, Rabat, RabatPosto, PorezIznos, Kolicina, Ukupno, rbr, artikal, DodatniTekst, (SELECT Naziv FROM PonudaArtikliIno WHERE IDPonuda = @ID AND IDPonudaArtikal = IDArtikal) AS OriginalNaziv, (SELECT DodatniTekst FROM PonudaArtikliIno WHERE IDPonuda = @ID AND IDPonudaArtikal = IDArtikal) AS OriginalDodatniTekst, Skonto, SkontoPosto, Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Dodatno7, Dodatno8, Dodatno9, Dodatno10 " & " FROM PonudaArtikli LEFT OUTER JOIN PonudaArtikliDodatno ON PonudaArtikli.ID = PonudaArtikliDodatno.ID" & " WHERE IDPonuda = @ID ORDER BY rbr"
                ' The same command and @ID parameter are reused. Without CloseConnection, cn stays
                ' open for the attachment query that follows.
                rdr = cmd.ExecuteReader()
                Dim red As DataRow = Nothing
                With rdr
                    While .Read
                        red = m_Tablica.NewRow
                        red("IDArtikal") = rdr.Item("IDArtikal")
                        red("Sifra") = rdr.Item("Sifra")
                        red("Naziv") = rdr.Item("Naziv")
                        red("Mjera") = rdr.Item("Mjera")
                        red("TBP") = rdr.Item("TBP")
                        red("PorezStopa") = rdr.Item("PorezStopa")
                        red("CijenaNabava") = rdr.Item("CijenaNabava")
                        red("PorezIznos") = rdr.Item("PorezIznos")
                        red("Kolicina") = rdr.Item("Kolicina")
                        red("Cijena") = rdr.Item("Cijena")
                        red("Rabat") = rdr.Item("Rabat")
                        ' Stored Cijena and Kolicina are taken as they are, and the totals are
                        ' derived from them. For example, Cijena 27.5, Rabat 2.5 and Kolicina 4
                        ' give NabCijena 30 and Iznos 110.
                        red("NabCijena") = CDec(rdr.Item("Cijena")) + CDec(rdr.Item("Rabat"))
                        red("RabatPosto") = rdr.Item("RabatPosto")
                        red("Iznos") = CDec(rdr.Item("Cijena")) * CDec(rdr.Item("Kolicina"))
                        red("PopustPosto") = rdr.Item("SkontoPosto")
                        red("Popust") = rdr.Item("Skonto")
                        red("IznosMinusPopust") = CDec(rdr.Item("Ukupno")) - CDec(rdr.Item("PorezIznos"))
                        red("Ukupno") = rdr.Item("Ukupno")
                        red("rbr") = rdr.Item("rbr")
                        red("artikal") = rdr.Item("artikal")

                        ' In strict mode both extended amounts are rounded to
                        ' PonudaKolicinaDecimala with the default Math.Round mode. The invoice
                        ' path uses PonudaCijenaDecimala and ZaokruzivanjeDecimala for these
                        ' amounts.
                        If bOpcijeTvrtka.StriktnoRacunanje Then
                            red("RabatIznos") = Math.Round(CDec(red("Rabat")) * CDec(red("Kolicina")), bOpcijeTvrtka.PonudaKolicinaDecimala)
                            red("NabavaIznos") = Math.Round(CDec(red("NabCijena")) * CDec(red("Kolicina")), bOpcijeTvrtka.PonudaKolicinaDecimala)
                        Else
                            red("RabatIznos") = CDec(red("Rabat")) * CDec(red("Kolicina"))
                            red("NabavaIznos") = CDec(red("NabCijena")) * CDec(red("Kolicina"))
                        End If
                        red("DodatniTekst") = rdr.Item("DodatniTekst")
                        If Not IsDBNull(rdr.Item("OriginalNaziv")) Then
                            red("NazivOsnovni") = rdr.Item("OriginalNaziv")
                        Else
                            red("NazivOsnovni") = red("Naziv")
                        End If
                        If Not IsDBNull(rdr.Item("OriginalDodatniTekst")) Then
                            red("DodatniTekstOsnovni") = rdr.Item("OriginalDodatniTekst")
                        Else
                            red("DodatniTekstOsnovni") = red("DodatniTekst")
                        End If
                        ' As in the invoice loader, positions are renumbered consecutively from 1
                        ' in the order of the stored rbr.
                        red("rbr") = _Br
                        For Each i As Integer In {1, 2, 3, 4, 5, 6, 7, 8, 9, 10}
                            red("Dodatno" & i.ToString) = rdr.Item("Dodatno" & i.ToString)
                        Next
                        _Br += 1
                        m_Tablica.Rows.Add(red)
                    End While
                    .Close()
                End With
                rdr = Nothing

                ' Attachments go into _TablicaDatoteke by column position: the ID first, then the
                ' file name. CloseConnection means closing this last reader also closes cn.
                cmd.CommandText = "SELECT ID, [FileName] FROM PonudePrivitci WHERE IDPonuda = @ID"
                rdr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                Dim NoviRed As DataRow = Nothing
                While rdr.Read
                    NoviRed = _TablicaDatoteke.NewRow
                    NoviRed(0) = rdr.Item(0)
                    NoviRed(1) = rdr.Item(1)
                    _TablicaDatoteke.Rows.Add(NoviRed)
                End While
                rdr.Close()
                rdr = Nothing
                If _IDValuta > -1 Then
                    _ValutaJeManjaOdOsnovne = kGlavna.ValutaJeManjaOdOSnovne(_IDValuta)
                End If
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
    ''' Sets m_Broj to one more than the highest quote number whose Datum falls in the numbering
    ''' period around _Datum. The period is a year, a month or a day, depending on _Numeriranje.
    ''' provjeriPozivNaBroj runs afterwards in Finally, even if the query failed.
    ''' </summary>
    Private Function NoviBroj() As Byte
        Using cn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                cn.Open()
                Dim _VrijemeOd As Date
                Dim _VrijemeDo As Date
                Select Case _Numeriranje
                    Case 0 'godišnje
                        ' For yearly numbering, a _Datum of 14 Feb 2024 gives 1 Jan 00:00:00 to 31
                        ' Dec 23:59:59 of 2024.
                        _VrijemeOd = New Date(_Datum.Year, 1, 1, 0, 0, 0)
                        _VrijemeDo = New Date(_Datum.Year, 12, 31, 23, 59, 59)
                    Case 1 'mjesečno
                        _VrijemeOd = New Date(_Datum.Year, _Datum.Month, 1, 0, 0, 0)
                        ' For example, _Datum 14 Feb 2024 gives 1 Feb 00:00:00 to 29 Feb 23:59:59.
                        ' For a _Numeriranje outside 0 to 2, both bounds stay Date.MinValue, no
                        ' row matches, and numbering falls to the no-result branch.
                        _VrijemeDo = New Date(_Datum.Year, _Datum.Month, Date.DaysInMonth(_Datum.Year, _Datum.Month), 23, 59, 59)
                    Case 2 'dnevno
                        ' For daily numbering, the bounds cover the single calendar day of _Datum.
                        _VrijemeOd = New Date(_Datum.Year, _Datum.Month, _Datum.Day, 0, 0, 0)
                        _VrijemeDo = New Date(_Datum.Year, _Datum.Month, _Datum.Day, 23, 59, 59)
                End Select

                ' The start bound counts as inside the period and the end bound as outside, so a quote
                ' dated at midnight of the period's first day is counted.
                Dim cmd As New SQLiteCommand("SELECT MAX(Broj) FROM Ponude WHERE Datum >= @DatumOd AND Datum < @DatumDo", cn)
                With cmd.Parameters
                    .AddWithValue("@DatumOd", _VrijemeOd)
                    .AddWithValue("@DatumDo", _VrijemeDo)
                End With

                ' MAX over zero rows returns one row holding NULL, which arrives here as
                ' DBNull.Value. A Nothing result is handled the same way.
                Dim rez As Object = cmd.ExecuteScalar
                If rez IsNot Nothing Then
                    If Not rez.Equals(DBNull.Value) Then
                        ' For example, if the highest number already used in the period is 17, the
                        ' new quote gets 18.
                        m_Broj = CInt(rez) + 1
                    Else
                        ' When the period has no quotes yet, yearly numbering starts at 1, while
                        ' monthly and daily numbering start at _NumerStart.
                        If _Numeriranje = 0 Then
                            m_Broj = 1
                        Else
                            m_Broj = _NumerStart
                        End If
                    End If
                Else
                    If _Numeriranje = 0 Then
                        m_Broj = 1
                    Else
                        m_Broj = _NumerStart
                    End If
                End If
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                cn.Close()
                provjeriPozivNaBroj()
            End Try
        End Using
    End Function

End Class
