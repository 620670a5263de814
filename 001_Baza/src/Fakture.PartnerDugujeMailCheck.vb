' Loads invoices, either for one partner or for all of them, into the class's shared table, and
' switches a per-invoice mail-check date on or off. PopuniPartnerDuguje builds one grouped SQLite
' query and switches it to the retail (Malo) tables when _Sustav is 1. For each result row it
' formats the display number and works out the due date, the delivery-note flag, the mail-check
' flag and the amounts in the invoice currency. MailCheck works on rows already in Tablica,
' finding them by ID, and writes to the table set chosen by _Sustav. The fill therefore has to run
' first, with the same _Sustav.
Option Compare Text

Imports Coder.ClanoviIzbornika.Fakture
Imports System.ComponentModel
Imports System.Data.SQLite
Imports Coder
Imports Tips
Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.DocumentObjectModel.Tables
Imports PdfSharp.Drawing
Imports MigraDoc.Rendering
Imports MigraDoc.RtfRendering

Partial Public Class Fakture
    Implements INotifyPropertyChanged, IDisposable

#Region " Konstruktor/Destruktor "


#End Region

#Region " Propertiji "


    ''' <summary>
    ''' Rebuilds the table from the database. Every column except the last two is copied by
    ''' position, so the SELECT list has to stay in the same order as the table's columns. The last
    ''' two columns feed the delivery-note flag and RUC.
    ''' </summary>
    Public Function PopuniPartnerDuguje(ByVal IDTraziPartner As Integer) As Byte

        Dim r As DataRow = Nothing

        Using Konekcija As SQLiteConnection = New SQLiteConnection(bOpcijeLokalno.ConnectionString)

            Try


                ' _Popunjavam stays True for the whole fill and is reset in Finally, even when the
                ' query fails.
                _Popunjavam = True
                m_Tablica.Rows.Clear()

                Dim DefaultValuta = ""


                Konekcija.Open()
                ' ifnull(Rate.ID, 0 - PeriodicniIzvrseno.ID) gives a positive ID for an
                ' instalment plan and a negative ID for a periodic run. The last column is the
                ' margin, where a null purchase price counts as 0: 3 units at 10 with Skonto 2
                ' and a purchase price of 6 give 30 - 2 - 18 = 10. The paid amount and the margin
                ' are summed in subqueries, so the joined rows don't repeat or merge their terms.
                Dim sSQL As String = "Select Fakture.ID, Fakture.Broj, Fakture.Datum, Fakture.Partner, Fakture.Iznos + Fakture.Rabat, Fakture.Rabat, Fakture.Skonto, Fakture.Ukupno, Fakture.Porez, Fakture.Sveukupno, Fakture.storno, Fakture.Broj, Fakture.Placeno, Fakture.PlacenoDatum, Fakture.Odgoda, Fakture.BrojDodatno, Case COUNT(FakturaDostavnice.IDFaktura) When 0 Then 0 Else 1 End, Fakture.Komentar, ifnull( Rate.ID, 0 - PeriodicniIzvrseno.ID), ifnull( Fakture.IDValuta,-1) As IDValuta, FiskalizacijaRacuni.ID As IDFiskal, FiskalizacijaRacuni.JIR As JIR, (SELECT SUM(Iznos) FROM FakturePlacanje WHERE IDFakture = Fakture.ID), Fakture.IDOperater, Fakture.Izradio, Fakture.Model, Fakture.PozivBroj, Fakture.Prolazna, Fakture.IDNacPlac, Fakture.StornoREF, Fakture.DatumOtpreme, COUNT(FakturePrivitci.IDFaktura), Fakture.MailCheck, Fakture.Jedinica, Fakture.Tecaj, ifnull(Valute.Oznaka,'" & DefaultValuta & "') AS OznakaValuta, ElectronicID , CASE ERacuni.StatusDokumenta WHEN 10 THEN 'U pripremi' WHEN 30 THEN 'Poslan' WHEN 40 THEN 'Dostavljen' WHEN 45 THEN 'Ispisan' WHEN 50 THEN 'Neuspjelo slanje' WHEN 60 THEN 'Storniran' END,COUNT( Dostavnice.IDFaktura), ifnull((SELECT SUM(((Cijena * Kolicina) - Skonto )- (ifnull(CijenaNabava,0) * Kolicina)) FROM FakturaArtikli WHERE IDFaktura = Fakture.ID),0) " &
                    "FROM Fakture LEFT OUTER JOIN Valute ON Fakture.IDValuta = Valute.ID LEFT OUTER JOIN FakturaDostavnice ON Fakture.ID= FakturaDostavnice.IDFaktura LEFT OUTER JOIN Rate ON Fakture.ID= Rate.IDDokument  AND Rate.VrstaDokumenta = 1 LEFT OUTER JOIN PeriodicniIzvrseno ON Fakture.ID= PeriodicniIzvrseno.IDDokument  AND PeriodicniIzvrseno.VrstaDokumenta = 1 LEFT OUTER JOIN FiskalizacijaRacuni ON Fakture.ID= FiskalizacijaRacuni.IDRacun  AND FiskalizacijaRacuni.VrstaRacun = " & _Sustav.ToString & " LEFT OUTER JOIN FakturePrivitci ON Fakture.ID= FakturePrivitci.IDFaktura LEFT OUTER JOIN ERacuni ON Fakture.ID= ERacuni.IDDokument AND ERacuni.VrstaDokumenta =1 LEFT OUTER JOIN Dostavnice ON Fakture.ID=  Dostavnice.IDFaktura"
                ' A partner ID of -1 or lower loads every invoice. The WHERE clause must be
                ' appended before the GROUP BY below.
                If IDTraziPartner > -1 Then
                    sSQL &= " WHERE Fakture.Partner = " & IDTraziPartner.ToString
                End If

                ' GROUP BY has to repeat every non-aggregated column so that the COUNT
                ' columns come out one row per invoice.
                sSQL &= " GROUP BY Fakture.ID, Fakture.Broj, Fakture.Datum, Fakture.Partner, Fakture.Iznos + Fakture.Rabat, Fakture.Rabat, Fakture.Skonto, Fakture.Ukupno, Fakture.Porez, Fakture.Sveukupno, Fakture.storno, Fakture.Broj, Fakture.Placeno, Fakture.PlacenoDatum, Fakture.Odgoda, Fakture.BrojDodatno, Fakture.Komentar, ifnull( Rate.ID, 0 - PeriodicniIzvrseno.ID), Fakture.IDValuta, FiskalizacijaRacuni.ID, FiskalizacijaRacuni.JIR , Fakture.IDOperater, Fakture.Izradio, Fakture.Model, Fakture.PozivBroj, Fakture.Prolazna, Fakture.IDNacPlac, Fakture.StornoREF, Fakture.DatumOtpreme, Fakture.MailCheck, Fakture.Jedinica, Fakture.Tecaj, ifnull(Valute.Oznaka,'" & DefaultValuta & "'), ElectronicID , ERacuni.StatusDokumenta ORDER BY Fakture.Datum"

                ' The search strings start with a space so that columns such as IDFakture keep
                ' their names. Names written straight after a parenthesis, like
                ' COUNT(FakturePrivitci, are caught by the replaces without a space.
                If _Sustav = 1 Then
                    sSQL = sSQL.Replace(" Fakture", " FaktureMalo")
                    sSQL = sSQL.Replace(" Dostavnice", " DostavniceMalo")
                    sSQL = sSQL.Replace(" FakturePlacanje", " FaktureMaloPlacanje")
                    sSQL = sSQL.Replace(" FakturaArtikli", " FakturaArtikliMalo")
                    sSQL = sSQL.Replace("FakturaDostavnice", "FakturaMaloDostavnice")
                    sSQL = sSQL.Replace("FakturePrivitci", "FaktureMaloPrivitci")
                    ' Retail instalments, periodic runs and e-invoices are stored with document
                    ' type 2.
                    sSQL = sSQL.Replace("VrstaDokumenta = 1", "VrstaDokumenta = 2")
                    ' The ERacuni condition has no space before the 1, so the replace above misses
                    ' it and this one handles it.
                    sSQL = sSQL.Replace("AND ERacuni.VrstaDokumenta =1", "AND ERacuni.VrstaDokumenta =2")

                End If

                Dim c As New SQLiteCommand(sSQL, Konekcija)
                ' CloseConnection means that closing the reader below also closes Konekcija.
                Dim reader As SQLiteDataReader = c.ExecuteReader(CommandBehavior.CloseConnection)

                While reader.Read

                    r = Tablica.NewRow


                    ' Copies columns by position and stops before the last two, which are handled
                    ' separately after the loop.
                    For i As Integer = 0 To reader.FieldCount - 3

                        ' Column 1 holds the raw Broj from the query. It is overwritten with a
                        ' display number built from Broj and Datum, following the company's
                        ' numbering scheme.
                        If i = 1 Then

                            Select Case bOpcijeTvrtka.NumeriranjeRacuna

                                Case NumColNum.Broj_Godina

                                    ' Broj 7 gives "007", then a slash and the four-digit year of
                                    ' Datum. Numbers above 999 keep all their digits.
                                    r(i) = Format(reader.Item("Broj"), "00#") & "/" & Format(reader.Item("Datum"), "yyyy")

                                Case NumColNum.Godina_Mjesec_Broj

                                    ' The year, a dash, the two-digit month, then the padded
                                    ' number: month 3 and Broj 7 give the year followed by
                                    ' "-03007".
                                    r(i) = Format(reader.Item("Datum"), "yyyy") & "-" & Format(reader.Item("Datum"), "MM") & Format(reader.Item("Broj"), "00#")

                                Case NumColNum.CustomString


                                    ' An empty custom pattern falls back to the Broj_Godina
                                    ' layout.
                                    If bOpcijeTvrtka.NumeriranjeCustomString.Length > 0 Then


                                        Dim TempStr As String = bOpcijeTvrtka.NumeriranjeCustomString
                                        ' Each token includes its angle brackets, so "<G>" never
                                        ' matches inside "<GG>" and the order of the replaces
                                        ' doesn't matter. The % prefix turns a single letter into
                                        ' a custom format, giving the year, month or day without
                                        ' padding.
                                        TempStr = TempStr.Replace("<G>", Format(reader.Item("Datum"), "%y"))
                                        TempStr = TempStr.Replace("<GG>", Format(reader.Item("Datum"), "yy"))
                                        TempStr = TempStr.Replace("<GGG>", Format(reader.Item("Datum"), "yyy"))
                                        TempStr = TempStr.Replace("<GGGG>", Format(reader.Item("Datum"), "yyyy"))
                                        TempStr = TempStr.Replace("<M>", Format(reader.Item("Datum"), "%M"))
                                        TempStr = TempStr.Replace("<MM>", Format(reader.Item("Datum"), "MM"))
                                        TempStr = TempStr.Replace("<MMM>", Format(reader.Item("Datum"), "MMM"))
                                        TempStr = TempStr.Replace("<MMMM>", Format(reader.Item("Datum"), "MMMM"))
                                        TempStr = TempStr.Replace("<D>", Format(reader.Item("Datum"), "%d"))
                                        TempStr = TempStr.Replace("<DD>", Format(reader.Item("Datum"), "dd"))
                                        TempStr = TempStr.Replace("<DDD>", Format(reader.Item("Datum"), "ddd"))
                                        TempStr = TempStr.Replace("<DDDD>", Format(reader.Item("Datum"), "dddd"))
                                        ' <B> inserts Broj without padding.
                                        TempStr = TempStr.Replace("<B>", reader.Item("Broj").ToString)


                                        ' This handles tokens of two or more B's, padded to
                                        ' that many digits. When j = 2, "<BBB>" uses "00#", so
                                        ' Broj 7 becomes "007". A token can't be longer than
                                        ' the text it sits in, so the loop stops at that
                                        ' length.
                                        For j As Integer = 1 To TempStr.Length - 1

                                            Dim sTemp As String = "<"

                                            For k As Integer = 0 To j
                                                sTemp &= "B"
                                            Next
                                            sTemp &= ">"

                                            Dim sFormat As String = String.Empty

                                            For k As Integer = 0 To j - 1
                                                sFormat &= "0"
                                            Next

                                            sFormat &= "#"

                                            TempStr = TempStr.Replace(sTemp, Format(reader.Item("Broj"), sFormat))

                                        Next


                                        ' When BrojDodatno is null, a <DODATNO> token is left in
                                        ' the text as written.
                                        If Not IsDBNull(reader.Item("BrojDodatno")) Then
                                            TempStr = TempStr.Replace("<DODATNO>", reader.Item("BrojDodatno").ToString)
                                        End If

                                        r(i) = TempStr
                                    Else
                                        r(i) = Format(reader.Item("Broj"), "00#") & "/" & Format(reader.Item("Datum"), "yyyy")

                                    End If

                                ' Any other scheme leaves column 1 unset in the new row.
                                Case Else

                            End Select

                        Else
                            r(i) = reader.Item(i)
                        End If
                    Next

                    ' The second-to-last column counts delivery notes that point to the invoice
                    ' through Dostavnice.IDFaktura. The Dostavnice flag, 0 or 1 from the
                    ' FakturaDostavnice link, becomes 2 when only this other link exists. A flag
                    ' of 0 with a count of 3 gives 2; a flag of 1 stays 1.
                    If reader.Item(reader.FieldCount - 2).ToString.Length > 0 Then
                        If r("Dostavnice").ToString.Length > 0 Then
                            If CType(r("Dostavnice"), Integer) = 0 And CType(reader.Item(reader.FieldCount - 2), Integer) > 0 Then
                                r("Dostavnice") = 2

                            End If
                        End If
                    End If

                    ' RUC comes from the last column, which ifnull already sets to 0 for an
                    ' invoice with no items.
                    r("RUC") = reader.Item(reader.FieldCount - 1)

                    ' A null MailCheck reads as an empty string, so MailCheckBOOL is 0 when no
                    ' date is stored and 1 otherwise. MailCheck below switches both values
                    ' together.
                    If r("MailCheck").ToString.Length = 0 Then
                        r("MailCheckBOOL") = 0
                    Else
                        r("MailCheckBOOL") = 1
                    End If

                    ' An invoice with no currency mark gets the base currency's mark as it stood
                    ' on the invoice date.
                    If r("OznakaValuta").ToString.Length = 0 Then
                        r("OznakaValuta") = kGlavna.DajParametarOsnovneValute("Oznaka", CDate(r("Datum")))
                    End If

                    Dim IDOsnovneValute As Integer = CInt(kGlavna.DajParametarOsnovneValute("Id", CDate(r("Datum"))))


                    ' A null IDValuta comes back as -1 from ifnull and is replaced with the base
                    ' currency's ID, which sends the row to the unconverted branch below.
                    If r("IDValute").ToString = "-1" Then
                        r("IDValute") = IDOsnovneValute
                    End If

                    ' Due date: an Odgoda of 15 puts DatumValute 15 days after Datum.
                    r("DatumValute") = CDate(r("Datum")).AddDays(CInt(r("Odgoda")))

                    ' For a foreign currency, each amount is converted with Tecaj per Jedinica.
                    ' When the currency is not smaller than the base one, the amount is divided:
                    ' Iznos 750, Tecaj 7.5 and Jedinica 1 give 100. Otherwise it is multiplied:
                    ' Iznos 200, Tecaj 5 and Jedinica 100 give 10. A Tecaj of 0 throws in the
                    ' divide branch and ends the whole fill at the Catch below.
                    If r("IDValute").ToString.Length <> 0 AndAlso r("IDValute").ToString <> IDOsnovneValute.ToString Then

                        Dim JeLiManja = kGlavna.ValutaJeManjaOdOSnovne(CType(r("IDValute"), Integer))
                        If JeLiManja = False Then
                            r("IznosValuta") = CDec(r("Iznos")) / (CDec(r("Tecaj")) / CDec(r("Jedinica")))
                        Else
                            r("IznosValuta") = CDec(r("Iznos")) * (CDec(r("Tecaj")) / CDec(r("Jedinica")))
                        End If

                        If JeLiManja = False Then
                            r("RabatValuta") = CDec(r("Rabat")) / (CDec(r("Tecaj")) / CDec(r("Jedinica")))
                        Else
                            r("RabatValuta") = CDec(r("Rabat")) * (CDec(r("Tecaj")) / CDec(r("Jedinica")))
                        End If

                        If JeLiManja = False Then
                            r("PopustValuta") = CDec(r("Popust")) / (CDec(r("Tecaj")) / CDec(r("Jedinica")))
                        Else
                            r("PopustValuta") = CDec(r("Popust")) * (CDec(r("Tecaj")) / CDec(r("Jedinica")))
                        End If

                        If JeLiManja = False Then
                            r("UkupnoValuta") = CDec(r("Ukupno")) / (CDec(r("Tecaj")) / CDec(r("Jedinica")))
                        Else
                            r("UkupnoValuta") = CDec(r("Ukupno")) * (CDec(r("Tecaj")) / CDec(r("Jedinica")))
                        End If

                        If JeLiManja = False Then
                            r("PorezValuta") = CDec(r("Porez")) / (CDec(r("Tecaj")) / CDec(r("Jedinica")))
                        Else
                            r("PorezValuta") = CDec(r("Porez")) * (CDec(r("Tecaj")) / CDec(r("Jedinica")))
                        End If

                        If JeLiManja = False Then
                            r("SveukupnoValuta") = CDec(r("Sveukupno")) / (CDec(r("Tecaj")) / CDec(r("Jedinica")))
                        Else
                            r("SveukupnoValuta") = CDec(r("Sveukupno")) * (CDec(r("Tecaj")) / CDec(r("Jedinica")))
                        End If


                        ' PlacenoIznos is null when the invoice has no payments, because the SUM
                        ' subquery then returns null. It is converted only when present and
                        ' otherwise stays empty.
                        If r("PlacenoIznos").ToString.Length > 0 Then

                            If JeLiManja = False Then
                                r("PlacenoIznosValuta") = CDec(r("PlacenoIznos")) / (CDec(r("Tecaj")) / CDec(r("Jedinica")))
                            Else
                                r("PlacenoIznosValuta") = CDec(r("PlacenoIznos")) * (CDec(r("Tecaj")) / CDec(r("Jedinica")))
                            End If
                        End If

                        If JeLiManja = False Then
                            r("RUCValuta") = CDec(r("RUC")) / (CDec(r("Tecaj")) / CDec(r("Jedinica")))
                        Else
                            r("RUCValuta") = CDec(r("RUC")) * (CDec(r("Tecaj")) / CDec(r("Jedinica")))
                        End If
                    Else
                        ' Base-currency rows copy the amounts unchanged, including a null
                        ' PlacenoIznos.
                        r("IznosValuta") = r("Iznos")
                        r("RabatValuta") = r("Rabat")
                        r("PopustValuta") = r("Popust")
                        r("UkupnoValuta") = r("Ukupno")
                        r("PorezValuta") = r("Porez")
                        r("SveukupnoValuta") = r("Sveukupno")
                        r("PlacenoIznosValuta") = r("PlacenoIznos")
                        r("RUCValuta") = r("RUC")
                    End If

                    Tablica.Rows.Add(r)

                End While

                reader.Close()
                reader = Nothing


            Catch ex As Exception
                ' Errors are only shown in a message box; rows added before the failure stay in
                ' the table.
                MsgBox(ex.Message)

            Finally
                ' Closing again does no harm after the reader has already closed the connection.
                ' _Popunjavam is reset and load mode ended whether or not the fill worked.
                Konekcija.Close()
                _Popunjavam = False
                m_Tablica.EndLoadData()
            End Try

            ' Runs once after the fill, after _Popunjavam is back to False, and also when the fill
            ' failed.
            Tabla_RowChanged()
        End Using
    End Function

    ''' <summary>
    ''' Switches the mail-check mark of each invoice whose ID is in indexi, writing the database and
    ''' the loaded row together. The rows must already be in Tablica. An ID that isn't loaded makes
    ''' Select return nothing, so (0) throws and the method returns False. The earlier IDs stay
    ''' written, because no transaction is used. An empty array returns True without touching
    ''' anything.
    ''' </summary>
    Public Function MailCheck(ByVal indexi As Integer()) As Boolean

        Dim IznosPlaceno As Integer

        Using c As SQLiteConnection = New SQLiteConnection(bOpcijeLokalno.ConnectionString)

            Try
                c.Open()

                Dim r As DataRow

                For i As Integer = 0 To indexi.Length - 1

                    r = Tablica.Select("ID = " & indexi(i).ToString)(0)

                    IznosPlaceno = 0
                    ' IznosPlaceno holds the new flag. A row marked 0 becomes 1 and gets the
                    ' current time; a row marked 1 or empty becomes 0 and gets null.
                    If r("MailCheckBOOL").ToString.Length > 0 Then
                        If CType(r("MailCheckBOOL"), Integer) = 0 Then
                            IznosPlaceno = 1
                        End If
                    Else
                        IznosPlaceno = 0
                    End If

                    ' The ID comes from the loaded row. The date goes through the @Datum
                    ' parameter, so both null and Now can be written by the same statement.
                    Dim sSQL As String = "UPDATE Fakture SET MailCheck = @Datum WHERE ID = " & r("ID").ToString

                    ' Retail uses FaktureMalo. The table name appears only once here, so a plain
                    ' replace is enough.
                    If _Sustav = 1 Then
                        sSQL = sSQL.Replace("Fakture", "FaktureMalo")
                    End If

                    Dim cmd As SQLiteCommand = New SQLiteCommand(sSQL, c)

                    If IznosPlaceno = 0 Then
                        cmd.Parameters.AddWithValue("@Datum", DBNull.Value)
                    Else
                        cmd.Parameters.AddWithValue("@Datum", Now)
                    End If


                    cmd.ExecuteNonQuery()

                    ' The row gets exactly the value that was written, null or the timestamp, so
                    ' it matches the database without a reload. A failed update throws before this
                    ' point and leaves that row unchanged.
                    r("MailCheck") = cmd.Parameters(0).Value
                    r("MailCheckBOOL") = IznosPlaceno

                Next
                ' Reached only after every ID has been written.
                MailCheck = True


            Catch ex As Exception
                MailCheck = False
                MsgBox(ex.Message)

            Finally
                c.Close()
            End Try
        End Using

    End Function
#End Region

End Class
