Imports System.ComponentModel
Imports System.Data.SQLite

Partial Public Class NovaPonuda : Implements IDisposable, INotifyPropertyChanged

    Public Function UcitajRobuIzUlaznih(mIndexi() As Integer) As Byte
        If mIndexi Is Nothing Then Return 0
        Using c As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                c.Open()
                Dim mCmd As New SQLiteCommand("SELECT  Datum  FROM UFakture WHERE ID = " & mIndexi(0).ToString, c)
                Dim mDat As Date = CDate(mCmd.ExecuteScalar)
                ' Only the first invoice's date decides, and the conversion then applies to every
                ' chosen invoice. VB's And evaluates all three operands, so UcitajEuroIzKune is
                ' always called.
                Dim mPrijasnjaGodina As Boolean = mDat.Year < 2023 And _Datum.Year > 2022 And kGlavna.UcitajEuroIzKune()
                Dim mSQL As String = "SELECT IDArtikal, Sifra, Naziv, Mjera, tbp, (SELECT Stopa FROM Porezi WHERE ID = tbp), Kolicina, NabCijena, ProdCijena, 0, 0, ProdCijena, artikal, (SELECT Dodatno FROM Artikli WHERE ID = IDArtikal) AS Dodatno FROM UFaktureArtikli WHERE artikal = 1 AND IDUFaktura IN "
                ' Prices are divided by 7.5345 kuna per euro and rounded to 2 places, e.g. 100.00
                ' kn becomes 13.27. The column order must match the ordinal reads below.
                If mPrijasnjaGodina Then mSQL = "SELECT IDArtikal, Sifra, Naziv, Mjera, tbp, (SELECT Stopa FROM Porezi WHERE ID = tbp), Kolicina, round((NabCijena/7.5345),2) AS NabCijena, round((ProdCijena/7.5345),2) AS ProdCijena, 0, 0, round((ProdCijena/7.5345),2), artikal, (SELECT Dodatno FROM Artikli WHERE ID = IDArtikal) AS Dodatno FROM UFaktureArtikli WHERE artikal = 1 AND IDUFaktura IN "
                mSQL &= DajIndexiSqlIn(mIndexi)
                ' Rows come out invoice by invoice in their own line order, so rbr follows that
                ' order.
                mSQL &= " ORDER BY IDUFaktura, rbr"
                mCmd.CommandText = mSQL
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
                        If bPredlozakPonuda.PonudaArtikliDodatno Then
                            mRow("DodatniTekst") = rData("Dodatno")
                        End If
                        mRow("Mjera") = rData(3)
                        mRow("TBP") = rData(4)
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
                        mRow("RabatPosto") = 0
                        mRow("Rabat") = 0
                        mRow("Cijena") = mRow("NabCijena")
                        ' Tax is never rounded per line, e.g. price 10.00, quantity 3 and rate 25
                        ' give 7.5.
                        mRow("PorezIznos") = CDec(mRow("Cijena")) * CDec(mRow("Kolicina")) / 100 * CDec(mRow("PorezStopa"))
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
                        mRow("artikal") = rData("artikal")
                        mRow("rbr") = mRbr
                        mRbr += 1
                        m_Tablica.Rows.Add(mRow)
                    Loop
                    .Close()
                End With
            Catch ex As Exception
            Finally
                c.Close()
            End Try
        End Using
    End Function

End Class
