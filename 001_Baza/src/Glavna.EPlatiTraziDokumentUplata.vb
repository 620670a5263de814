' Finds the supplier invoice (UFakture) that matches an incoming payment, using one SQLite
' connection and one command in two stages. The first stage looks for an invoice that already has
' a payment row in UFakturePlacanje carrying the same entryReference, and marks it as linked. Only
' if that finds nothing does the second stage search by structured reference, by the partner's
' IBAN or by both, and take the newest invoice by Datum. Both stages fill the same response
' fields, and DocumentId stays -1 when nothing matches.
Partial Public Class Glavna
    Inherits KomentarHelper

    Public Function EPlatiTraziDokumentUplata(inParametar As EPlatiTraziFakturaRequest) As EPlatiTraziFakturaResponse
        ' -1 means "not found": the second stage tests for it, and it is what the caller gets back
        ' when neither stage finds a row.
        Dim rezultat As New EPlatiTraziFakturaResponse With {
            .DocumentId = -1
        }
        Dim documentTypeAllowed() As String = {"Fakture", "FaktureMalo", "AvansRacun"}
        Dim documentTypeObject() As String = {"FakturePlacanje", "FaktureMaloPlacanje", "AvansRacun"}

        Using conAdresar As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)

            ' Any exception in either stage is caught and not acted on, so the caller gets
            ' whatever rezultat holds at that point, with DocumentId -1 if no row was read.
            Try
                conAdresar.Open()

                Dim cmd = New SQLite.SQLiteCommand("", conAdresar)
                ' Povezano counts this invoice's payments that carry the given entryReference, so
                ' the WHERE keeps only invoices already tied to this payment. PlacenoIznos totals
                ' all of the invoice's payments, and it is 0 when there are none.
                Dim sql As String = "SELECT UFakture.ID,
                                               Broj,
                                               Datum,
                                               IFNULL(Model || ' ', '') || IFNULL(PozivBroj, '') AS PozivNaBroj,
                                               DobavljacBroj,
                                               Sveukupno,
                                               (
                                                   SELECT IFNULL(SUM(Iznos), 0) 
                                                     FROM UFakturePlacanje
                                                    WHERE IDUFakture = UFakture.ID
                                               )
                                               AS PlacenoIznos,
                                               (
                                                   SELECT COUNT( * ) 
                                                     FROM UFakturePlacanje
                                                    WHERE IDUFakture = UFakture.ID
                                                    AND entryReference = @entryRefernce
                                               )
                                               AS Povezano,
                                               Placeno
                                          FROM UFakture
                                         WHERE Povezano > 0"

                cmd.CommandText = sql
                cmd.Parameters.AddWithValue("@entryRefernce", inParametar.entryReference)
                ' SingleRow means only the first row the query returns is read.
                Using dr As SQLite.SQLiteDataReader = cmd.ExecuteReader(CommandBehavior.SingleRow)
                If dr.Read Then
                    rezultat.DocumentId = dr.Item("ID")
                    rezultat.Broj = dr.Item("Broj")
                    rezultat.Datum = dr.Item("Datum")
                    rezultat.PlacenoIznos = dr.Item("PlacenoIznos")
                    rezultat.Placeno = dr.Item("Placeno").ToString
                    rezultat.Sveukupno = dr.Item("Sveukupno")
                    ' 1 tells the caller the invoice was matched through an existing payment link.
                    rezultat.Povezano = 1
                End If
                End Using

                ' The reference/IBAN search runs only when no already-linked invoice was found
                ' and a reference or IBAN is given.
                If rezultat.DocumentId = -1 AndAlso (String.IsNullOrEmpty(inParametar.remittanceInformationStructured) = False OrElse String.IsNullOrEmpty(inParametar.Iban) = False) Then
                    ' The columns are the same as in the first query without the link count, and
                    ' the WHERE clause is built from whichever of reference and IBAN are present.
                    sql = "SELECT UFakture.ID, Broj, Datum, IFNULL(Model || ' ','') || IFNULL(PozivBroj,'') AS PozivNaBroj," _
                    & " DobavljacBroj, Sveukupno," _
                    & " (SELECT IFNULL(SUM(Iznos), 0) FROM UFakturePlacanje WHERE IDUFakture = UFakture.ID) AS PlacenoIznos, Placeno" _
                    & " FROM UFakture "
                    Dim usePozivNaBroj As Boolean = False
                    If String.IsNullOrEmpty(inParametar.Iban) = False Then
                        ' The IBAN column is read through the Partneri join, so the join is added
                        ' only when an IBAN condition follows.
                        sql &= " JOIN Partneri ON UFakture.Partner = Partneri.ID "
                    End If
                    sql &= " WHERE "
                    If String.IsNullOrEmpty(inParametar.remittanceInformationStructured) = False Then
                        ' The pattern strips a leading "HR" in any case plus the next two
                        ' characters, and the rest is compared with PozivBroj. For example,
                        ' "HR0012345" becomes "12345".
                        Dim pattern As String = "^hr.{2}"
                        ' Create a Regex  
                        Dim rg As New System.Text.RegularExpressions.Regex(pattern, Text.RegularExpressions.RegexOptions.IgnoreCase)
                        ' Replace the matched characters with other characters.  
                        Dim Original As String = rg.Replace(inParametar.remittanceInformationStructured, "")
                        sql &= " PozivBroj =@PozivBroj "
                        cmd.Parameters.AddWithValue("@PozivBroj", Original)
                        ' This flag shows a condition is already written, so an IBAN condition
                        ' must be joined to it with AND.
                        usePozivNaBroj = True
                    End If
                    If String.IsNullOrEmpty(inParametar.Iban) = False Then
                        If usePozivNaBroj Then
                            sql &= " AND "
                        End If
                        sql &= " IBAN = @IBAN "
                        cmd.Parameters.AddWithValue("@IBAN", inParametar.Iban)
                    End If
                    ' With SingleRow, the descending order makes the most recent matching invoice
                    ' by Datum the one returned.
                    sql &= " ORDER BY Datum DESC"
                    cmd.CommandText = sql

                    Using dr As SQLite.SQLiteDataReader = cmd.ExecuteReader(CommandBehavior.SingleRow)
                    If dr.Read Then
                        rezultat.DocumentId = dr.Item("ID")
                        rezultat.Broj = dr.Item("Broj")
                        rezultat.Datum = dr.Item("Datum")
                        rezultat.PlacenoIznos = dr.Item("PlacenoIznos")
                        rezultat.Placeno = dr.Item("Placeno").ToString
                        rezultat.Sveukupno = dr.Item("Sveukupno")
                        ' 0 marks a candidate found by reference or IBAN, not through an existing
                        ' payment link.
                        rezultat.Povezano = 0
                    End If
                    End Using

                End If

            Catch ex As Exception
            Finally
                conAdresar.Close()
            End Try

        End Using
        Return rezultat

    End Function

End Class
