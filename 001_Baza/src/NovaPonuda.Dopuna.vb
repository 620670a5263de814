Imports System.Data.SQLite

''' <summary>
''' Members of NovaPonuda that follow their twins in NovaFaktura and NovaInoPonuda.
''' </summary>
Partial Public Class NovaPonuda

    ''' <summary>
    ''' Releases the line table once, and takes this offer's number off kGlavna.IntegeriPonude.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' disposedValue is set only after the block finishes, so a second call skips all three
        ' releases. If one of them throws, the flag stays False and a later call tries again.
        If Not disposedValue Then
            m_Tablica.Dispose()
            If kGlavna.IntegeriPonude.Contains(_MojID) Then kGlavna.IntegeriPonude.Remove(_MojID)
            ' _UnosProdajeRate is disposed only if an instalment sale was set up for this offer.
            If _UnosProdajeRate IsNot Nothing Then _UnosProdajeRate.Dispose()
        End If
        disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' Dispose(True) has already released everything, so the runtime is told not to run a
        ' finalizer for this object.
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Recomputes the offer's totals from its lines (as NovaFaktura does; an offer's tax is the sum of
    ''' its lines' tax). Skipped while mjenjam is set.
    ''' </summary>
    Private Sub m_TablaArtikli_RowChanged(sender As Object, e As DataRowChangeEventArgs)
        ' Both loaders set mjenjam while they add rows one by one. Their Finally then runs this
        ' handler once, instead of once per added row.
        If mjenjam Then Exit Sub

        ChengamTablicu = True
        ' 28 is the largest scale Math.Round accepts for Decimal, so without StriktnoRacunanje the
        ' sums are effectively not rounded.
        Dim decimala As Integer = 28
        If bOpcijeTvrtka.StriktnoRacunanje Then decimala = bOpcijeTvrtka.PonudaCijenaDecimala
        _RUC = Zbroj("RUC", decimala)
        m_IznosPrvi = Zbroj("NabavaIznos", decimala)
        m_Rabat = Zbroj("RabatIznos", decimala)
        Iznos = Zbroj("Iznos", decimala)
        If m_Rabat = 0 Then
            m_RabatPosto = 0
        Else
            ' The discount is a percent of the gross procurement sum. For example, m_Rabat 20 on
            ' m_IznosPrvi 200 gives 20 / 2 = 10. A zero m_IznosPrvi with a non-zero m_Rabat throws
            ' DivideByZeroException.
            m_RabatPosto = m_Rabat / (m_IznosPrvi / 100)
        End If
        _Popust = Zbroj("Popust", decimala)
        If _Popust = 0 Then
            _PopustPosto = 0
        Else
            ' The cash discount is a percent of Iznos. For example, _Popust 5 on Iznos 100 gives
            ' 5.
            _PopustPosto = _Popust / (Iznos / 100)
        End If
        Ukupno = Zbroj("IznosMinusPopust", decimala)
        Porez = Zbroj("PorezIznos", decimala)
        ' Ukupno and Porez are each rounded already, and their sum is rounded again at the same
        ' scale. For example, 100.00 + 25.00 gives SveUkupno 125.00.
        SveUkupno = Math.Round(Ukupno + Porez, decimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
        ' These six values were written to backing fields above, so each is announced by name
        ' here.
        NotifyPropertyChanged("RUC")
        NotifyPropertyChanged("IznosPrvi")
        NotifyPropertyChanged("Rabat")
        NotifyPropertyChanged("RabatPosto")
        NotifyPropertyChanged("Popust")
        NotifyPropertyChanged("PopustPosto")

        ChengamTablicu = False
    End Sub

    ''' <summary>The sum of a line column (0 for none), rounded to the given decimals.</summary>
    Private Function Zbroj(ByVal kolona As String, ByVal decimala As Integer) As Decimal
        ' The column name is concatenated into the expression, so it must be a column of
        ' m_Tablica. The filter leaves null cells out of the sum.
        Dim o As Object = m_Tablica.Compute("SUM(" & kolona & ")", kolona & " IS NOT NULL")
        ' An empty table, or one whose column holds only nulls, yields DBNull, which is returned
        ' as 0.
        If o Is Nothing OrElse IsDBNull(o) Then Return 0D
        Return Math.Round(CDec(o), decimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
    End Function

    ''' <summary>
    ''' Opens a saved offer for editing (Uredi = 1): its header, its lines and its attachments, as
    ''' NovaInoPonuda.UcitajPonudu does without the currency.
    ''' </summary>
    Public Function UcitajPonudu(ByVal ID_Ponude As Integer) As Integer
        Uredi = 1
        ' Uredi and m_IDPonude are set before any database work, so they keep these values even if
        ' loading fails.
        m_IDPonude = ID_Ponude
        Using cn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                mjenjam = True
                cn.Open()
                Dim cmd As New SQLiteCommand("SELECT Datum, Broj, Partner, Odgoda, BrojDodatno, Komentar, Izradio, Model, PozivBroj FROM Ponude WHERE ID = @ID", cn)
                cmd.Parameters.AddWithValue("@ID", m_IDPonude)
                Dim rdr As SQLiteDataReader = cmd.ExecuteReader(CommandBehavior.SingleRow)
                ' If no offer has this ID, the header fields keep their earlier values, and the
                ' line and attachment queries still run for the same ID.
                If rdr.Read Then
                    With rdr
                        _Datum = .GetDateTime(0)
                        _StariDatum = _Datum
                        m_Broj = .GetInt32(1)
                        m_Broj_stari = m_Broj
                        Partner = .GetInt32(2)
                        m_Odgoda = .GetInt32(3)
                        ' Nullable text columns are copied only when present. Otherwise the field
                        ' keeps its earlier value.
                        If Not .IsDBNull(4) Then _BrojDodatno = .GetString(4)
                        If Not .IsDBNull(5) Then _Komentar = .GetString(5)
                        If Not .IsDBNull(6) Then _Izradio = .GetString(6)
                        If Not .IsDBNull(7) Then _Model = .GetString(7)
                        If Not .IsDBNull(8) Then _PozivNaBroj = .GetString(8)
                    End With
                End If
                rdr.Close()

                ' UcitajStavkePonude clears the parameters and re-adds @ID with the same value, so
                ' the attachment query below can reuse this command.
                UcitajStavkePonude(cmd, m_IDPonude, False)

                cmd.CommandText = "SELECT ID, [FileName] FROM PonudePrivitci WHERE IDPonuda = @ID"
                rdr = cmd.ExecuteReader()
                While rdr.Read
                    Dim NoviRed As DataRow = _TablicaDatoteke.NewRow
                    ' Columns are copied by position: 0 is the attachment ID and 1 is its file
                    ' name.
                    NoviRed(0) = rdr.Item(0)
                    NoviRed(1) = rdr.Item(1)
                    _TablicaDatoteke.Rows.Add(NoviRed)
                End While
                rdr.Close()
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                ' The totals are recomputed here with a synthetic Add event, even after a failure,
                ' so they match whichever rows did load.
                mjenjam = False
                m_TablaArtikli_RowChanged(Nothing, New DataRowChangeEventArgs(Nothing, DataRowAction.Add))
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Copies the partner, delay, comment and lines of offer ID_LIKE into this new offer (Uredi =
    ''' 0); kuna amounts of an offer before 2023 become euro when kGlavna.UcitajEuroIzKune says so.
    ''' </summary>
    Public Function UcitajPonuduLIKE(ByVal ID_LIKE As Integer) As Integer
        ' m_IDPonude is not set, so the copy stays a new offer, unlinked from ID_LIKE.
        Uredi = 0
        Using cn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                mjenjam = True
                cn.Open()
                Dim zaEuro As Boolean
                Dim cmd As New SQLiteCommand("SELECT Partner, Odgoda, Komentar, Datum FROM Ponude WHERE ID = @ID", cn)
                cmd.Parameters.AddWithValue("@ID", ID_LIKE)
                Dim rdr As SQLiteDataReader = cmd.ExecuteReader(CommandBehavior.SingleRow)
                If rdr.Read Then
                    Partner = rdr.GetInt32(0)
                    m_Odgoda = rdr.GetInt32(1)
                    If Not rdr.IsDBNull(2) Then _Komentar = rdr.GetString(2)
                    ' zaEuro is True only when the source offer's year is below the threshold,
                    ' this offer's _Datum is past the year before it, and kGlavna.UcitajEuroIzKune
                    ' is set. And evaluates all three operands.
                    zaEuro = CDate(rdr.Item("Datum")).Year < 2023 And _Datum.Year > 2022 And kGlavna.UcitajEuroIzKune
                End If
                rdr.Close()

                ' If the source offer is missing, zaEuro stays False and the line query still
                ' runs.
                UcitajStavkePonude(cmd, ID_LIKE, zaEuro)
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                mjenjam = False
                m_TablaArtikli_RowChanged(Nothing, New DataRowChangeEventArgs(Nothing, DataRowAction.Add))
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Appends the lines of offer @ID (the command's parameter) to m_Tablica, numbered from 1, the
    ''' unit price rebuilt from the stored totals as NovaPonuda.UcitajFakturu does.
    ''' </summary>
    Private Sub UcitajStavkePonude(ByVal cmd As SQLiteCommand, ByVal ID As Integer, ByVal zaEuro As Boolean)
        cmd.CommandText = "SELECT IDArtikal, Sifra, Naziv, Mjera, TBP, PorezStopa, CijenaNabava, NabCijena, Cijena, Rabat, RabatPosto, PorezIznos, Kolicina, Ukupno, rbr, artikal, DodatniTekst, Skonto, SkontoPosto, Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Dodatno7, Dodatno8, Dodatno9, Dodatno10 FROM PonudaArtikli LEFT OUTER JOIN PonudaArtikliDodatno ON PonudaArtikli.ID = PonudaArtikliDodatno.ID WHERE IDPonuda = @ID ORDER BY rbr"
        If zaEuro Then
            ' This query divides the money columns by a fixed factor and rounds them to 2 decimals
            ' in SQL. Quantities, percentages and the tax rate pass through unchanged.
            cmd.CommandText = "SELECT IDArtikal, Sifra, Naziv, Mjera, TBP, PorezStopa, round((CijenaNabava/7.5345),2) AS CijenaNabava, round((NabCijena/7.5345),2) AS NabCijena, round((Cijena/7.5345),2) AS Cijena, round((Rabat/7.5345),2) AS Rabat, RabatPosto, round((PorezIznos/7.5345),2) AS PorezIznos, Kolicina, round((Ukupno/7.5345),2) AS Ukupno, rbr, artikal, DodatniTekst, round((Skonto/7.5345),2) AS Skonto, SkontoPosto, Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Dodatno7, Dodatno8, Dodatno9, Dodatno10 FROM PonudaArtikli LEFT OUTER JOIN PonudaArtikliDodatno ON PonudaArtikli.ID = PonudaArtikliDodatno.ID WHERE IDPonuda = @ID ORDER BY rbr"
        End If
        ' Clearing drops any parameter the caller left on the command, so only @ID remains.
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@ID", ID)
        Dim decimala As Integer = 28
        If bOpcijeTvrtka.StriktnoRacunanje Then decimala = bOpcijeTvrtka.PonudaCijenaDecimala
        ' Lines are renumbered from 1 in stored rbr order, which closes any gaps.
        Dim rbr As Integer = 1
        Using rdr As SQLiteDataReader = cmd.ExecuteReader()
            While rdr.Read
                Dim r As DataRow = m_Tablica.NewRow
                ' These values are copied as stored, by column name, so each name must exist in
                ' both the query and m_Tablica.
                For Each kolona As String In {"IDArtikal", "Sifra", "Naziv", "Mjera", "TBP", "PorezStopa", "CijenaNabava", "Ukupno", "PorezIznos", "RabatPosto", "DodatniTekst", "artikal"}
                    r(kolona) = rdr(kolona)
                Next
                r("Kolicina") = CDec(rdr("Kolicina"))
                ' Kolicina is rounded only under StriktnoRacunanje. Otherwise the stored quantity
                ' is kept as is.
                If bOpcijeTvrtka.StriktnoRacunanje Then r("Kolicina") = Math.Round(CDec(rdr("Kolicina")), bOpcijeTvrtka.PonudaKolicinaDecimala)
                r("PopustPosto") = rdr("SkontoPosto")
                r("Popust") = Math.Round(CDec(rdr("Skonto")), decimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                ' The net after the cash discount is Ukupno minus tax, and Iznos adds the discount
                ' back. For example, Ukupno 125, PorezIznos 25 and Skonto 10 give IznosMinusPopust
                ' 100 and Iznos 110.
                r("IznosMinusPopust") = Math.Round(CDec(rdr("Ukupno")) - CDec(rdr("PorezIznos")), decimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                r("Iznos") = Math.Round(CDec(r("IznosMinusPopust")) + CDec(r("Popust")), decimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                ' The unit price is rebuilt as Iznos / Kolicina, so 110 / 4 = 27.5. A zero
                ' quantity takes the stored Cijena instead of dividing.
                r("Cijena") = Math.Round(If(CDec(rdr("Kolicina")) = 0D, CDec(rdr("Cijena")), CDec(r("Iznos")) / CDec(rdr("Kolicina"))), decimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                r("Rabat") = Math.Round(CDec(rdr("Rabat")), decimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                r("NabCijena") = Math.Round(CDec(r("Cijena")) + CDec(r("Rabat")), decimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                ' This line and the next multiply by the row's Kolicina, which may be rounded,
                ' while Cijena above divides by the stored quantity.
                r("RabatIznos") = Math.Round(CDec(r("Rabat")) * CDec(r("Kolicina")), decimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                r("NabavaIznos") = Math.Round(CDec(r("NabCijena")) * CDec(r("Kolicina")), decimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                r("rbr") = rbr
                For i As Integer = 1 To 10
                    r("Dodatno" & i.ToString) = rdr("Dodatno" & i.ToString)
                Next
                rbr += 1
                ' Adding the row raises RowChanged, but both callers have set mjenjam, so the
                ' handler exits at once.
                m_Tablica.Rows.Add(r)
            End While
        End Using
    End Sub

End Class
