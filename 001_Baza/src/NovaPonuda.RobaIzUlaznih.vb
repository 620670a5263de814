Imports System.ComponentModel
Imports System.Data.SQLite
Imports System.Collections.Generic

Partial Public Class NovaPonuda : Implements IDisposable, INotifyPropertyChanged

    ''' <summary>
    ''' Appends one offer line per goods item (artikal = 1) of the chosen incoming invoices to
    ''' m_Tablica, and returns 1 on success or 0 on failure, with every row added by this call
    ''' removed again on failure.
    ''' </summary>
    Public Function UcitajRobuIzUlaznih(mIndexi() As Integer) As Byte
        ' A null array returns 0 before anything opens. An empty array fails at mIndexi(0) inside
        ' the Try, so it also returns 0 with the table unchanged.
        If mIndexi Is Nothing Then Return 0
        Dim mPocetno As Integer = -1
        Using c As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                c.Open()
                ' The starting row count is taken only after Open succeeds. If Open fails,
                ' mPocetno stays -1 and the catch leaves the table alone.
                mPocetno = m_Tablica.Rows.Count
                Dim mCmd As New SQLiteCommand("SELECT  Datum  FROM UFakture WHERE ID = " & mIndexi(0).ToString, c)
                Dim mDat As Date = CDate(mCmd.ExecuteScalar)
                ' Each chosen invoice's date decides for its own rows. VB's And evaluates both
                ' operands, so UcitajEuroIzKune is always called.
                Dim mEuro As Boolean = _Datum.Year > 2022 And kGlavna.UcitajEuroIzKune()
                ' Holds the IDs of invoices dated before 2023, and only while the euro conversion
                ' applies.
                Dim mStari As New List(Of Integer)
                For Each mID As Integer In mIndexi
                    mCmd.CommandText = "SELECT  Datum  FROM UFakture WHERE ID = " & mID.ToString
                    mDat = CDate(mCmd.ExecuteScalar)
                    If mEuro AndAlso mDat.Year < 2023 Then mStari.Add(mID)
                Next
                ' With no pre-2023 invoice, the plain query is used and prices are read as stored.
                Dim mPrijasnjaGodina As Boolean = mStari.Count > 0
                Dim mStariIn As String = ""
                If mPrijasnjaGodina Then mStariIn = DajIndexiSqlIn(mStari.ToArray())
                ' Reads below go by position: 0 IDArtikal, 1 Sifra, 2 Naziv, 3 Mjera, 4 tbp, 5 tax
                ' rate, 6 Kolicina, 7 NabCijena and 8 ProdCijena. Any column added before position
                ' 9 shifts them.
                Dim mSQL As String = "SELECT IDArtikal, Sifra, Naziv, Mjera, tbp, (SELECT Stopa FROM Porezi WHERE ID = tbp), Kolicina, NabCijena, ProdCijena, 0, 0, ProdCijena, artikal, (SELECT Dodatno FROM Artikli WHERE ID = IDArtikal) AS Dodatno FROM UFaktureArtikli WHERE artikal = 1 AND IDUFaktura IN "
                ' Prices are divided by 7.5345 kuna per euro and rounded to 2 places, e.g. 100.00
                ' kn becomes 13.27. The column order must match the ordinal reads below.
                If mPrijasnjaGodina Then mSQL = "SELECT IDArtikal, Sifra, Naziv, Mjera, tbp, (SELECT Stopa FROM Porezi WHERE ID = tbp), Kolicina, CASE WHEN IDUFaktura IN " & mStariIn & " THEN round((NabCijena/7.5345),2) ELSE NabCijena END AS NabCijena, CASE WHEN IDUFaktura IN " & mStariIn & " THEN round((ProdCijena/7.5345),2) ELSE ProdCijena END AS ProdCijena, 0, 0, CASE WHEN IDUFaktura IN " & mStariIn & " THEN round((ProdCijena/7.5345),2) ELSE ProdCijena END, artikal, (SELECT Dodatno FROM Artikli WHERE ID = IDArtikal) AS Dodatno FROM UFaktureArtikli WHERE artikal = 1 AND IDUFaktura IN "
                ' The main filter always lists every chosen invoice. mStariIn only decides which
                ' of their rows get converted.
                mSQL &= DajIndexiSqlIn(mIndexi)
                ' Rows come out invoice by invoice in their own line order, so rbr follows that
                ' order.
                mSQL &= " ORDER BY IDUFaktura, rbr"
                mCmd.CommandText = mSQL
                ' The reader is opened with CloseConnection, so closing it at the end also closes
                ' c.
                Dim rData = mCmd.ExecuteReader(CommandBehavior.CloseConnection)
                ' Numbering restarts at 1 on every call, whatever rows the table already holds.
                Dim mRbr% = 1
                With rData
                    Dim mRow As DataRow = Nothing
                    Do While .Read
                        mRow = m_Tablica.NewRow
                        mRow("IDArtikal") = rData(0)
                        mRow("Sifra") = rData(1)
                        mRow("Naziv") = rData(2)
                        ' When the template option is off, DodatniTekst is left at the column
                        ' default.
                        If bPredlozakPonuda.PonudaArtikliDodatno Then
                            mRow("DodatniTekst") = rData("Dodatno")
                        End If
                        mRow("Mjera") = rData(3)
                        mRow("TBP") = rData(4)
                        ' The rate comes from a subquery and is DBNull when tbp has no Porezi row.
                        ' The CDec in the tax line then throws and the whole load is rolled back.
                        mRow("PorezStopa") = rData(5)
                        mRow("Kolicina") = rData(6)
                        mRow("CijenaNabava") = rData(7)
                        If bOpcijeTvrtka.StriktnoRacunanje Then
                            ' Column 8 is ProdCijena, so the invoice's sale price becomes the
                            ' quote price, while CijenaNabava keeps the purchase price.
                            mRow("NabCijena") = Math.Round(CDec(rData(8)), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        Else
                            mRow("NabCijena") = CDec(rData(8))
                        End If
                        ' Discounts start at zero, so Cijena equals NabCijena and RabatIznos comes
                        ' out as 0.
                        mRow("RabatPosto") = 0
                        mRow("Rabat") = 0
                        mRow("Cijena") = mRow("NabCijena")
                        ' Tax is never rounded per line, e.g. price 10.00, quantity 3 and rate 25
                        ' give 7.5.
                        mRow("PorezIznos") = CDec(mRow("Cijena")) * CDec(mRow("Kolicina")) / 100 * CDec(mRow("PorezStopa"))
                        ' Strict mode rounds each amount with the company's midpoint rule.
                        ' Example: 13.27 × 1.5 = 19.905 gives 19.91 away from zero and 19.90 to
                        ' even.
                        If bOpcijeTvrtka.StriktnoRacunanje Then
                            mRow("RabatIznos") = Math.Round(CDec(mRow("Rabat")) * CDec(mRow("Kolicina")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            mRow("NabavaIznos") = Math.Round(CDec(mRow("NabCijena")) * CDec(mRow("Kolicina")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            mRow("Iznos") = Math.Round(CDec(mRow("Cijena")) * CDec(mRow("Kolicina")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        Else
                            mRow("RabatIznos") = CDec(mRow("Rabat")) * CDec(mRow("Kolicina"))
                            mRow("NabavaIznos") = CDec(mRow("NabCijena")) * CDec(mRow("Kolicina"))
                            mRow("Iznos") = CDec(mRow("Cijena")) * CDec(mRow("Kolicina"))
                        End If
                        ' The total is rounded whether or not strict calculation is on.
                        mRow("Ukupno") = Math.Round(CDec(mRow("Iznos")) + CDec(mRow("PorezIznos")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        ' Read by name, so it does not depend on the column positions above. It is
                        ' always 1 here because of the WHERE filter.
                        mRow("artikal") = rData("artikal")
                        mRow("rbr") = mRbr
                        mRbr += 1
                        m_Tablica.Rows.Add(mRow)
                    Loop
                    .Close()
                End With
                ' Returning from inside the Try still runs the Finally block.
                Return 1
            Catch ex As Exception
                ' Rows are removed from the end until the count is back to its starting value, so
                ' rows the table held before this call survive. A row that failed mid-fill was
                ' never added.
                If mPocetno >= 0 Then
                    Do While m_Tablica.Rows.Count > mPocetno
                        m_Tablica.Rows.RemoveAt(m_Tablica.Rows.Count - 1)
                    Loop
                End If
                Return 0
            Finally
                ' Runs on every path, including after the reader has already closed the
                ' connection.
                c.Close()
            End Try
        End Using
    End Function

End Class
