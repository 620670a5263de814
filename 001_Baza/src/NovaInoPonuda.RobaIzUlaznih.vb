' Appends to the offer's item table m_Tablica the article lines of one or more input invoices
' selected by ID, reading them from the local SQLite database. The date of the first listed
' invoice decides whether source prices are divided by 7.5345 and rounded to two decimals before
' they are copied. Each new row starts with zero discount and with a price equal to the copied
' selling price. Line amounts are computed from quantity, with rounding governed by company
' options.
Imports System.Data.SQLite

Partial Public Class NovaInoPonuda
    Implements IDisposable, ComponentModel.INotifyPropertyChanged

#Region "Konstruktori"
#End Region

#Region "Varijable privatne"

#End Region

#Region "Properties"
    ''' <summary>
    ''' When the array is Nothing the table is left untouched. An empty array fails at mIndexi(0),
    ''' and the Catch shows that error in a message box.
    ''' </summary>
    Public Function UcitajRobuIzUlaznih(ByVal mIndexi() As Integer) As Byte
        If mIndexi Is Nothing Then Exit Function

        Using My_Connection As New SQLiteConnection(bOpcijeLokalno.ConnectionString())
            Try
                Dim My_Query As String
                My_Query = "SELECT Datum FROM UFakture WHERE ID = @ID"
                Dim My_Command As SQLiteCommand
                My_Connection.Open()
                My_Command = New SQLiteCommand(My_Query, My_Connection)
                My_Command.Parameters.AddWithValue("@ID", mIndexi(0))
                ' Only the first invoice's date is read, so all selected invoices are either
                ' converted together or not at all.
                Dim mDatum As Date = CDate(My_Command.ExecuteScalar)
                My_Command.Parameters.Clear()
                ' Example: an invoice dated in 2022 copied into an offer dated in 2023, with
                ' UcitajEuroIzKune on, gives True; any other combination of years gives False.
                Dim mEuroPrijelaz As Boolean = mDatum.Year < 2023 And _Datum.Year > 2022 And kGlavna.UcitajEuroIzKune
                My_Query = "SELECT IDArtikal, Sifra, Naziv, Mjera, tbp, (SELECT Stopa FROM Porezi WHERE ID = tbp), Kolicina, NabCijena, ProdCijena, 0, 0, ProdCijena, artikal, (SELECT Dodatno FROM Artikli WHERE ID = IDArtikal) AS Dodatno " &
                            " FROM UFaktureArtikli WHERE artikal = 1 AND IDUPonuda IN "
                If mEuroPrijelaz Then
                    My_Query = "SELECT IDArtikal, Sifra, Naziv, Mjera, tbp, (SELECT Stopa FROM Porezi WHERE ID = tbp), Kolicina, round((NabCijena/7.5345),2) AS NabCijena, round((ProdCijena/7.5345),2) AS ProdCijena, 0, 0, round((ProdCijena/7.5345),2), artikal, (SELECT Dodatno FROM Artikli WHERE ID = IDArtikal) AS Dodatno " &
                            " FROM UFaktureArtikli WHERE artikal = 1 AND IDUPonuda IN "
                End If
                ' Lines are ordered by invoice and then by their original position, so the new
                ' sequence numbers follow the source documents. Only lines with artikal = 1 are
                ' taken.
                My_Query = My_Query & DajIndexiSqlIn(mIndexi) & " ORDER BY IDUPonuda, rbr"

                ' The same command object is reused for the second query; its parameters were
                ' cleared earlier because the new text has none.
                My_Command.CommandText = My_Query
                ' CloseConnection closes the connection when the reader closes, and the Finally
                ' block closes it again if an error interrupts the loop.
                Dim rdr As SQLiteDataReader = My_Command.ExecuteReader(CommandBehavior.CloseConnection)
                Dim mRbr As Integer = 1
                Dim rRow As DataRow = Nothing
                With rdr
                    Do While .Read
                        rRow = m_Tablica.NewRow
                        rRow("IDArtikal") = .Item(0)
                        rRow("Sifra") = .Item(1)
                        rRow("Naziv") = .Item(2)
                        If bPredlozakPonuda.PonudaArtikliDodatno Then
                            rRow("DodatniTekst") = .Item("Dodatno")
                            rRow("DodatniTekstOsnovni") = .Item("Dodatno")
                        End If
                        rRow("Mjera") = .Item(3)
                        rRow("TBP") = .Item(4)
                        rRow("PorezStopa") = .Item(5)
                        rRow("Kolicina") = .Item(6)
                        ' CijenaNabava takes the source purchase price, while NabCijena takes the
                        ' source selling price, which also becomes the offer price Cijena.
                        rRow("CijenaNabava") = .Item(7)
                        rRow("NabCijena") = .Item(8)

                        rRow("RabatPosto") = 0
                        rRow("Rabat") = 0
                        rRow("Cijena") = rRow("NabCijena")
                        ' Tax is never rounded here, even in strict mode: price 10, quantity 3 and
                        ' rate 25 give 10*3/100*25 = 7.5.
                        rRow("PorezIznos") = CDec(rRow("Cijena")) * CDec(rRow("Kolicina")) / 100 * CDec(rRow("PorezStopa"))
                        If bOpcijeTvrtka.StriktnoRacunanje Then
                            ' Strict mode rounds each line amount to the company's offer price
                            ' decimals using its configured midpoint rounding mode; otherwise the
                            ' raw products are stored.
                            rRow("RabatIznos") = Math.Round(CDec(rRow("Rabat")) * CDec(rRow("Kolicina")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            rRow("NabavaIznos") = Math.Round(CDec(rRow("NabCijena")) * CDec(rRow("Kolicina")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            rRow("Iznos") = Math.Round(CDec(rRow("Cijena")) * CDec(rRow("Kolicina")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        Else
                            rRow("RabatIznos") = CDec(rRow("Rabat")) * CDec(rRow("Kolicina"))
                            rRow("NabavaIznos") = CDec(rRow("NabCijena")) * CDec(rRow("Kolicina"))
                            rRow("Iznos") = CDec(rRow("Cijena")) * CDec(rRow("Kolicina"))
                        End If


                        rRow("artikal") = .Item(12)
                        rRow("NazivOsnovni") = rRow("Naziv")
                        ' Numbering restarts at 1 on each call, regardless of any rows already in
                        ' the table.
                        rRow("rbr") = mRbr
                        mRbr += 1
                        m_Tablica.Rows.Add(rRow)
                    Loop
                    .Close()
                End With
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                My_Connection.Close()
            End Try
        End Using
    End Function

#End Region

End Class
