' Keeps stored document lines and article stock in the SQLite database in step with the in-memory
' MojSet. UvozDokumentiBrisiStareArtikle deletes the stored line rows of every document marked
' Akcija = 1. SkiniRobuPoDokumentArtiklu and DodajRobuPoDokumentArtiklu are mirror routines that
' move one document's summed line quantities into or out of Artikli.Kolicina. All three share a
' caller-supplied SQLiteCommand: the delete routine creates its @ID, @IDArtikal and @Kolicina
' parameters, and the stock routines expect @ID to already hold the document ID while they fill
' the other two. Purchase invoices with a supplier delivery note, and sales invoices with linked
' delivery notes, are left out of stock movement by both routines.
Imports System.Data.SQLite
Imports System.ComponentModel
Imports PdfSharp.Pdf
Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.Rendering
Imports MigraDoc.DocumentObjectModel.Tables
Imports MigraDoc.DocumentObjectModel.Styles
Imports MigraDoc.DocumentObjectModel.Fields
Imports System.Windows.Forms
Imports System.Data.Common
Imports Tipovi
Imports Baza.Dictionaries
Imports ExcelExportLib

Partial Public Class SinkronizacijaBaze
    Implements IDisposable, INotifyPropertyChanged

#Region "Methods"

    ''' <summary>
    ''' Removes stored line rows only and never changes stock. There is no Return statement, so the
    ''' function yields 0, the Byte default.
    ''' </summary>
    Private Function UvozDokumentiBrisiStareArtikle(ByVal dbKomanda As SQLiteCommand) As Byte

        Dim NazivPoljaKojePovezuje As String = Nothing
        Dim sTabeleZaObradu() As String
        ' NazivPoljaKojePovezuje1 is the fallback link column for line tables that lack the main
        ' one. It is assigned only in the UFakture, Fakture and FaktureMalo cases and otherwise
        ' keeps whatever an earlier pass left in it.
        Dim NazivPoljaKojePovezuje1 As String = Nothing

        Dim TabeleDokumenata() As String = {"Ponude", "Dostavnice", "DostavniceMalo", "Fakture", "FaktureMalo",
                                            "PovratKupcima", "Narudzbenica", "DostavniceDobavljaca", "UFakture", "PovratDobavljacima"}

        Dim HashRobaZaSkidanje As New Hashtable
        Dim VecUstvarnojKolicini As Boolean
        Dim NabavaUsluge As Boolean

        ' Clear drops any earlier parameters. @ID is set per document row below. @IDArtikal and
        ' @Kolicina are filled only by the two stock routines, which look them up by name, so they
        ' must exist on this command before those routines run.
        With dbKomanda.Parameters
            .Clear()
            .Add("@ID", DbType.Int32)
            .Add("@IDArtikal", DbType.Int32)
            .Add("@Kolicina", DbType.Decimal)
        End With

        ' One pass per document table, in the listed order. Each pass chooses the line tables and
        ' the link column that belong to that document type.
        For cbt As Integer = 0 To TabeleDokumenata.Length - 1
            '26.11.2019
            Dim Iznos As Object
            Dim SqlIzraz As String = String.Empty
            NabavaUsluge = False
            VecUstvarnojKolicini = True

            ' Every entry of TabeleDokumenata has a matching case, so sTabeleZaObradu and
            ' NazivPoljaKojePovezuje are assigned afresh on each pass. A name added without a case
            ' would reuse the previous pass's arrays.
            Select Case TabeleDokumenata(cbt)
                Case "Narudzbenica"
                    sTabeleZaObradu = New String() {"NarudzbenicaArtikli"}
                    NazivPoljaKojePovezuje = "IDNarudzbenica"
                    VecUstvarnojKolicini = False
                Case "DostavniceDobavljaca"
                    sTabeleZaObradu = New String() {"DostavniceDobavljacaArtikli"}
                    NazivPoljaKojePovezuje = "IDDostavnica"
                    NabavaUsluge = True
                Case "UFakture"
                    sTabeleZaObradu = New String() {"UFaktureArtikli"}
                    NazivPoljaKojePovezuje = "IDUFaktura"
                    NazivPoljaKojePovezuje1 = "IDUFakture"
                    NabavaUsluge = True
                Case "PovratDobavljacima"
                    sTabeleZaObradu = New String() {"PovratDobavljaciArtikli"}
                    NazivPoljaKojePovezuje = "IDUFaktura"
                    NabavaUsluge = True
                Case "Ponude"
                    ' Offers have four line tables, and all of them are deleted by the same
                    ' IDPonuda value.
                    sTabeleZaObradu = New String() {"PonudaArtikli", "PonudaArtikliIno", "PonudaDostavnice", "PonudaArtikliProlazni"}
                    NazivPoljaKojePovezuje = "IDPonuda"
                    VecUstvarnojKolicini = False
                Case "Dostavnice"
                    sTabeleZaObradu = New String() {"DostavnicaArtikli", "DostavnicaMaloNormativ"}
                    NazivPoljaKojePovezuje = "IDDostavnica"
                Case "DostavniceMalo"
                    sTabeleZaObradu = New String() {"DostavnicaMaloArtikli", "DostavnicaNormativ"}
                    NazivPoljaKojePovezuje = "IDDostavnica"
                Case "Fakture"
                    ' Invoices link by IDFaktura, with IDFakture as the fallback for any line
                    ' table in MojSet that has no IDFaktura column.
                    sTabeleZaObradu = New String() {"FakturaArtikli", "FakturaArtikliIno", "FakturaDostavnice", "FakturaNormativ", "FakturaArtikliProlazni"}
                    NazivPoljaKojePovezuje = "IDFaktura"
                    NazivPoljaKojePovezuje1 = "IDFakture"
                Case "FaktureMalo"
                    sTabeleZaObradu = New String() {"FakturaArtikliMalo", "FakturaArtikliMaloIno", "FakturaMaloDostavnice", "FakturaMaloNormativ", "FakturaArtikliMaloProlazni"}
                    NazivPoljaKojePovezuje = "IDFaktura"
                    NazivPoljaKojePovezuje1 = "IDFakture"
                Case "PovratKupcima"
                    sTabeleZaObradu = New String() {"PovratKupciArtikli"}
                    NazivPoljaKojePovezuje = "IDPovrat"
            End Select

            ' A separate command on the same connection, used only for the counted check on
            ' payment tables. It leaves dbKomanda's text and @ID untouched.
            Dim dbAzuriraj As New SQLiteCommand(String.Empty, dbKomanda.Connection)

            With dbAzuriraj.Parameters
                .Clear()
                .Add("@ID", DbType.DateTime)
                .Add("@Datum", DbType.DateTime)
                .Add("@Iznos", DbType.Decimal)
            End With

            ' For every line table, the document rows are selected again from the document table
            ' in MojSet. The rows always come from the document table, not from the line table
            ' being cleared.
            For ct As Integer = 0 To sTabeleZaObradu.Length - 1
                Dim rZaObradu() As DataRow = MojSet.Tables(TabeleDokumenata(cbt)).Select("Akcija =1")

                For rW As Integer = 0 To rZaObradu.Length - 1

                    ' The check uses the line table's columns in MojSet. Once swapped to the
                    ' fallback, the variable stays swapped for the remaining rows and line tables
                    ' of this pass, because only the Select Case sets it back.
                    If Not MojSet.Tables(sTabeleZaObradu(ct)).Columns.Contains(NazivPoljaKojePovezuje) Then
                        NazivPoljaKojePovezuje = NazivPoljaKojePovezuje1
                    End If

                    ' Parameter 0 is @ID. It holds the document's ID for the DELETE below and
                    ' stays set on dbKomanda after the loop ends.
                    dbKomanda.Parameters(0).Value = rZaObradu(rW)("ID")

                    ' Payment tables take a guarded path: the DELETE runs only when exactly one
                    ' stored row matches the link value, Datum and Iznos together.
                    If sTabeleZaObradu(ct) = "FakturePlacanje" OrElse sTabeleZaObradu(ct) = "FaktureMaloPlacanje" OrElse sTabeleZaObradu(ct) = "UFakturePlacanje" Then
                        dbAzuriraj.CommandText = "SELECT COUNT(*) FROM " & sTabeleZaObradu(ct) & "  WHERE " _
                                               & NazivPoljaKojePovezuje & " =@ID AND Datum = @Datum AND Iznos= @Iznos "


                        With dbAzuriraj.Parameters
                            .Item("@ID").Value = MojSet.Tables(sTabeleZaObradu(ct)).Rows(cbt)(NazivPoljaKojePovezuje)
                            .Item("@Datum").Value = MojSet.Tables(sTabeleZaObradu(ct)).Rows(cbt)("Datum")
                            .Item("@Iznos").Value = MojSet.Tables(sTabeleZaObradu(ct)).Rows(cbt)("Iznos")
                        End With

                        Iznos = dbAzuriraj.ExecuteScalar
                        ' A missing scalar moves straight to the next document row without
                        ' deleting anything.
                        If Iznos Is Nothing OrElse Iznos.Equals(DBNull.Value) Then Continue For

                        ' A count of 0, or of 2 and more, leaves the stored rows in place. For
                        ' example, two payments with the same date and amount count as 2, so none
                        ' is removed.
                        If CInt(Iznos) = 1 Then
                            dbKomanda.CommandText = "DELETE FROM " & sTabeleZaObradu(ct) & " WHERE " & NazivPoljaKojePovezuje & "= @ID"
                            dbKomanda.ExecuteNonQuery()
                        End If
                    Else
                        ' Every other line table loses all rows whose link column equals the
                        ' document's ID. For example, ID 42 on DostavnicaArtikli runs DELETE FROM
                        ' DostavnicaArtikli WHERE IDDostavnica= @ID with @ID = 42.
                        dbKomanda.CommandText = "DELETE FROM " & sTabeleZaObradu(ct) & " WHERE " & NazivPoljaKojePovezuje & "= @ID"
                        dbKomanda.ExecuteNonQuery()
                    End If
                Next
            Next

        Next

    End Function

    Private Function SkiniRobuPoDokumentArtiklu(dbKomanda As SQLiteCommand, _HashRoba As Hashtable, Nabava As Boolean, _NazivTablice As String, ByVal _PoljePoveznica As String) As Byte


        Dim RezultatProvjere As Object
        Dim IDCentrale As Integer
        Dim VecUstvarnojKolicini As Boolean = True

        ' _HashRoba belongs to the caller and may hold an earlier document's totals. Clearing it
        ' first keeps those totals from being applied again.
        _HashRoba.Clear()

        ' Supplier returns are tested before the general purchase branch. Otherwise, as a Nabava
        ' table, they would fall into the branch that subtracts.
        If Nabava AndAlso _NazivTablice = "PovratDobavljaciArtikli" Then
            dbKomanda.CommandText = "SELECT IDArtikal, Kolicina FROM PovratDobavljaciArtikli WHERE " & _PoljePoveznica & " = @ID"
            ' The reader is closed before dbKomanda is reused for the UPDATE statements.
            Dim dbCitac As SQLiteDataReader = dbKomanda.ExecuteReader

            With dbCitac
                Do While .Read
                    ' Repeated articles are merged. For example, lines (5, 2), (5, 3) and (7, 1)
                    ' leave {5: 5, 7: 1}, so only two UPDATE statements run.
                    If _HashRoba.Contains(.Item(0)) Then
                        _HashRoba(.Item(0)) = CDec(_HashRoba(.Item(0))) + CDec(.Item(1))
                    Else
                        _HashRoba.Add(.Item(0), .Item(1))
                    End If
                Loop
                .Close()
            End With

            ' Supplier-return totals go back into stock. For example, article 7 with Kolicina 10
            ' and a summed 1 ends at 11.
            dbKomanda.CommandText = "UPDATE Artikli SET Kolicina = Kolicina + @Kolicina WHERE IDArtikal = @IDArtikal"

            Dim o_Enum As IDictionaryEnumerator = _HashRoba.GetEnumerator()

            While o_Enum.MoveNext()
                With CType(o_Enum.Current, DictionaryEntry)
                    dbKomanda.Parameters("@Kolicina").Value = .Value
                    dbKomanda.Parameters("@IDArtikal").Value = .Key
                    dbKomanda.ExecuteNonQuery()
                End With
            End While
        Else

            If Nabava Then
                ' Matches any table name containing UFakture, such as UFaktureArtikli. The
                ' invoice's supplier delivery note is looked up by the same @ID.
                If _NazivTablice.Contains("UFakture") Then
                    dbKomanda.CommandText = "SELECT IDDostavnicaDobavljaca FROM UFakture WHERE ID=@ID"

                    RezultatProvjere = dbKomanda.ExecuteScalar

                    ' The value is read as text, so a NULL column (empty via DBNull's ToString) or
                    ' a missing invoice row still lets stock move. Only a non-empty reference
                    ' skips the movement.
                    If RezultatProvjere IsNot Nothing AndAlso RezultatProvjere.ToString.Length > 0 Then
                        VecUstvarnojKolicini = False
                    End If

                Else
                    ' Purchase line tables without UFakture in the name, such as supplier delivery
                    ' note lines, are always moved.
                    VecUstvarnojKolicini = True
                End If

                If VecUstvarnojKolicini Then

                    dbKomanda.CommandText = "SELECT IDArtikal, Kolicina FROM " & _NazivTablice & " WHERE " & _PoljePoveznica & " = @ID"
                    Dim dbCitac As SQLiteDataReader = dbKomanda.ExecuteReader

                    With dbCitac
                        Do While .Read
                            If _HashRoba.Contains(.Item(0)) Then
                                _HashRoba(.Item(0)) = CDec(_HashRoba(.Item(0))) + CDec(.Item(1))
                            Else
                                _HashRoba.Add(.Item(0), .Item(1))
                            End If
                        Loop
                        .Close()
                    End With

                    ' Purchase totals are taken out of stock. For example, Kolicina 10 with a
                    ' summed 3 leaves 7.
                    dbKomanda.CommandText = "UPDATE Artikli SET Kolicina = Kolicina - @Kolicina WHERE IDArtikal = @IDArtikal"

                    Dim o_Enum As IDictionaryEnumerator = _HashRoba.GetEnumerator()

                    While o_Enum.MoveNext()
                        With CType(o_Enum.Current, DictionaryEntry)
                            dbKomanda.Parameters("@Kolicina").Value = .Value
                            dbKomanda.Parameters("@IDArtikal").Value = .Key
                            dbKomanda.ExecuteNonQuery()
                        End With
                    End While

                End If
            Else

                ' Customer-return lines are always moved, with no linked-document check, and their
                ' totals are subtracted from stock.
                If _NazivTablice = "PovratKupciArtikli" Then

                    dbKomanda.CommandText = "SELECT Temelj FROM PovratKupcima WHERE ID=@ID"

                    RezultatProvjere = dbKomanda.ExecuteScalar

                    ' Only a non-empty Temelj is passed to CInt. An empty or missing value leaves
                    ' IDCentrale at 0.
                    If RezultatProvjere IsNot Nothing AndAlso RezultatProvjere.ToString.Length > 0 Then
                        IDCentrale = CInt(RezultatProvjere)
                    End If

                    dbKomanda.CommandText = "SELECT IDArtikal, Kolicina FROM PovratKupciArtikli WHERE " & _PoljePoveznica & " = @ID"
                    Dim dbCitac As SQLiteDataReader = dbKomanda.ExecuteReader

                    With dbCitac
                        Do While .Read
                            If _HashRoba.Contains(.Item(0)) Then
                                _HashRoba(.Item(0)) = CDec(_HashRoba(.Item(0))) + CDec(.Item(1))
                            Else
                                _HashRoba.Add(.Item(0), .Item(1))
                            End If
                        Loop
                        .Close()
                    End With

                    dbKomanda.CommandText = "UPDATE Artikli SET Kolicina = Kolicina - @Kolicina WHERE IDArtikal = @IDArtikal"

                    Dim o_Enum As IDictionaryEnumerator = _HashRoba.GetEnumerator()

                    While o_Enum.MoveNext()
                        With CType(o_Enum.Current, DictionaryEntry)
                            dbKomanda.Parameters("@Kolicina").Value = .Value
                            dbKomanda.Parameters("@IDArtikal").Value = .Key
                            dbKomanda.ExecuteNonQuery()
                        End With
                    End While
                Else

                    ' Wholesale and retail invoices count the delivery notes that point at them
                    ' through IDFaktura, and one or more leaves stock as it is. Any other line
                    ' table name skips this check and is moved.
                    If _NazivTablice = "FakturaArtikli" Or _NazivTablice = "FakturaArtikliMalo" Then
                        dbKomanda.CommandText = "SELECT COUNT(*) FROM Dostavnice WHERE IDFaktura=@ID"

                        If _NazivTablice = "FakturaArtikliMalo" Then
                            ' The spaces around the name make Replace change only the table after
                            ' FROM, not the IDFaktura column. As a result, retail invoices are
                            ' checked against DostavniceMalo.
                            dbKomanda.CommandText = dbKomanda.CommandText.Replace(" Dostavnice ", " DostavniceMalo ")
                        End If

                        RezultatProvjere = dbKomanda.ExecuteScalar

                        ' COUNT(*) always yields a number, so CInt is applied to a count. Any
                        ' value above 0 turns the movement off.
                        If RezultatProvjere IsNot Nothing AndAlso CInt(RezultatProvjere) > 0 Then
                            VecUstvarnojKolicini = False
                        End If

                    Else
                        VecUstvarnojKolicini = True
                    End If

                    If VecUstvarnojKolicini Then

                        ' Only lines with artikal above 0 and other than 2 are summed, so lines
                        ' with artikal 0, negative or 2 leave stock unchanged.
                        dbKomanda.CommandText = "SELECT IDArtikal, Kolicina FROM " & _NazivTablice & " WHERE " & _PoljePoveznica & " = @ID AND artikal > 0 AND artikal <> 2"
                        Dim dbCitac As SQLiteDataReader = dbKomanda.ExecuteReader

                        With dbCitac
                            Do While .Read
                                If _HashRoba.Contains(.Item(0)) Then
                                    _HashRoba(.Item(0)) = CDec(_HashRoba(.Item(0))) + CDec(.Item(1))
                                Else
                                    _HashRoba.Add(.Item(0), .Item(1))
                                End If
                            Loop
                            .Close()
                        End With

                        ' Sales totals are added back. For example, invoice lines (5, 2) and (5,
                        ' 1) raise article 5 by 3.
                        dbKomanda.CommandText = "UPDATE Artikli SET Kolicina = Kolicina + @Kolicina WHERE IDArtikal = @IDArtikal"

                        Dim o_Enum As IDictionaryEnumerator = _HashRoba.GetEnumerator()

                        While o_Enum.MoveNext()
                            With CType(o_Enum.Current, DictionaryEntry)
                                dbKomanda.Parameters("@Kolicina").Value = .Value
                                dbKomanda.Parameters("@IDArtikal").Value = .Key
                                dbKomanda.ExecuteNonQuery()
                            End With
                        End While

                    End If

                End If
            End If
        End If


    End Function

    ''' <summary>
    ''' Mirror of SkiniRobuPoDokumentArtiklu, with every sign reversed, for when a document's lines
    ''' are added. The same parameter rules apply. As in the removal method, invoice lines with
    ''' artikal = 2 are left out here.
    ''' </summary>
    Private Function DodajRobuPoDokumentArtiklu(dbKomanda As SQLiteCommand, _HashRoba As Hashtable, Nabava As Boolean, _NazivTablice As String, ByVal _PoljePoveznica As String) As Byte


        Dim RezultatProvjere As Object
        Dim IDCentrale As Integer
        Dim VecUstvarnojKolicini As Boolean = True

        ' Cleared for the same reason as in the removal routine, since the caller may pass the
        ' same table for several documents.
        _HashRoba.Clear()

        ' Supplier-return totals are subtracted here, while the removal routine adds them, so one
        ' call of each leaves Kolicina where it began.
        If Nabava AndAlso _NazivTablice = "PovratDobavljaciArtikli" Then
            dbKomanda.CommandText = "SELECT IDArtikal, Kolicina FROM PovratDobavljaciArtikli WHERE " & _PoljePoveznica & " = @ID"
            Dim dbCitac As SQLiteDataReader = dbKomanda.ExecuteReader

            With dbCitac
                Do While .Read
                    If _HashRoba.Contains(.Item(0)) Then
                        _HashRoba(.Item(0)) = CDec(_HashRoba(.Item(0))) + CDec(.Item(1))
                    Else
                        _HashRoba.Add(.Item(0), .Item(1))
                    End If
                Loop
                .Close()
            End With

            ' For example, a supplier return of 4 on article 7 with Kolicina 10 leaves 6.
            dbKomanda.CommandText = "UPDATE Artikli SET Kolicina = Kolicina - @Kolicina WHERE IDArtikal = @IDArtikal"

            Dim o_Enum As IDictionaryEnumerator = _HashRoba.GetEnumerator()

            While o_Enum.MoveNext()
                With CType(o_Enum.Current, DictionaryEntry)
                    dbKomanda.Parameters("@Kolicina").Value = .Value
                    dbKomanda.Parameters("@IDArtikal").Value = .Key
                    dbKomanda.ExecuteNonQuery()
                End With
            End While
        Else

            If Nabava Then
                ' Same supplier-delivery-note lookup as on removal. Both routines therefore skip
                ' the same purchase invoices, and stock stays balanced between them.
                If _NazivTablice.Contains("UFakture") Then
                    dbKomanda.CommandText = "SELECT IDDostavnicaDobavljaca FROM UFakture WHERE ID=@ID"

                    RezultatProvjere = dbKomanda.ExecuteScalar

                    If RezultatProvjere IsNot Nothing AndAlso RezultatProvjere.ToString.Length > 0 Then
                        VecUstvarnojKolicini = False
                    End If

                Else
                    VecUstvarnojKolicini = True
                End If

                ' Purchases reach this point only when no supplier delivery note was found, or
                ' when the table name lacks UFakture.
                If VecUstvarnojKolicini Then

                    dbKomanda.CommandText = "SELECT IDArtikal, Kolicina FROM " & _NazivTablice & " WHERE " & _PoljePoveznica & " = @ID"
                    Dim dbCitac As SQLiteDataReader = dbKomanda.ExecuteReader

                    With dbCitac
                        Do While .Read
                            If _HashRoba.Contains(.Item(0)) Then
                                _HashRoba(.Item(0)) = CDec(_HashRoba(.Item(0))) + CDec(.Item(1))
                            Else
                                _HashRoba.Add(.Item(0), .Item(1))
                            End If
                        Loop
                        .Close()
                    End With

                    ' Purchase totals are added to stock. For example, a summed 3 on Kolicina 7
                    ' gives 10.
                    dbKomanda.CommandText = "UPDATE Artikli SET Kolicina = Kolicina + @Kolicina WHERE IDArtikal = @IDArtikal"

                    Dim o_Enum As IDictionaryEnumerator = _HashRoba.GetEnumerator()

                    While o_Enum.MoveNext()
                        With CType(o_Enum.Current, DictionaryEntry)
                            dbKomanda.Parameters("@Kolicina").Value = .Value
                            dbKomanda.Parameters("@IDArtikal").Value = .Key
                            dbKomanda.ExecuteNonQuery()
                        End With
                    End While

                End If
            Else

                ' Customer-return lines are always moved and are added to stock. The Temelj lookup
                ' mirrors the removal routine.
                If _NazivTablice = "PovratKupciArtikli" Then

                    dbKomanda.CommandText = "SELECT Temelj FROM PovratKupcima WHERE ID=@ID"

                    RezultatProvjere = dbKomanda.ExecuteScalar

                    If RezultatProvjere IsNot Nothing AndAlso RezultatProvjere.ToString.Length > 0 Then
                        IDCentrale = CInt(RezultatProvjere)
                    End If

                    dbKomanda.CommandText = "SELECT IDArtikal, Kolicina FROM PovratKupciArtikli WHERE " & _PoljePoveznica & " = @ID"
                    Dim dbCitac As SQLiteDataReader = dbKomanda.ExecuteReader

                    With dbCitac
                        Do While .Read
                            If _HashRoba.Contains(.Item(0)) Then
                                _HashRoba(.Item(0)) = CDec(_HashRoba(.Item(0))) + CDec(.Item(1))
                            Else
                                _HashRoba.Add(.Item(0), .Item(1))
                            End If
                        Loop
                        .Close()
                    End With

                    ' For example, a return of 2 on article 5 with Kolicina 8 gives 10.
                    dbKomanda.CommandText = "UPDATE Artikli SET Kolicina = Kolicina + @Kolicina WHERE IDArtikal = @IDArtikal"

                    Dim o_Enum As IDictionaryEnumerator = _HashRoba.GetEnumerator()

                    While o_Enum.MoveNext()
                        With CType(o_Enum.Current, DictionaryEntry)
                            dbKomanda.Parameters("@Kolicina").Value = .Value
                            dbKomanda.Parameters("@IDArtikal").Value = .Key
                            dbKomanda.ExecuteNonQuery()
                        End With
                    End While
                Else

                    ' Same invoice-to-delivery-note count as on removal. Any linked delivery note
                    ' means the invoice lines leave stock as it is.
                    If _NazivTablice = "FakturaArtikli" Or _NazivTablice = "FakturaArtikliMalo" Then
                        dbKomanda.CommandText = "SELECT COUNT(*) FROM Dostavnice WHERE IDFaktura=@ID"

                        If _NazivTablice = "FakturaArtikliMalo" Then
                            dbKomanda.CommandText = dbKomanda.CommandText.Replace(" Dostavnice ", " DostavniceMalo ")
                        End If

                        RezultatProvjere = dbKomanda.ExecuteScalar

                        If RezultatProvjere IsNot Nothing AndAlso CInt(RezultatProvjere) > 0 Then
                            VecUstvarnojKolicini = False
                        End If

                    Else
                        VecUstvarnojKolicini = True
                    End If

                    If VecUstvarnojKolicini Then
                        ' Here artikal is selected as a third column, and the value 2 is filtered
                        ' in the read loop rather than in SQL. For a whole-number column, this
                        ' gives the same rows as the removal query's artikal <> 2.
                        dbKomanda.CommandText = "SELECT IDArtikal, Kolicina, artikal FROM " & _NazivTablice & " WHERE " & _PoljePoveznica & " = @ID AND artikal > 0"
                        Dim dbCitac As SQLiteDataReader = dbKomanda.ExecuteReader

                        With dbCitac
                            Do While .Read

                                ' The text comparison skips the line before summing and moves on
                                ' to the next record.
                                If .Item(2).ToString = "2" Then
                                    Continue Do
                                End If

                                If _HashRoba.Contains(.Item(0)) Then
                                    _HashRoba(.Item(0)) = CDec(_HashRoba(.Item(0))) + CDec(.Item(1))
                                Else
                                    _HashRoba.Add(.Item(0), .Item(1))
                                End If
                            Loop
                            .Close()
                        End With

                        ' Sales totals are taken out of stock. For example, lines (5, 2) and (5,
                        ' 1) lower article 5 by 3, which the removal routine adds back.
                        dbKomanda.CommandText = "UPDATE Artikli SET Kolicina = Kolicina - @Kolicina WHERE IDArtikal = @IDArtikal"

                        Dim o_Enum As IDictionaryEnumerator = _HashRoba.GetEnumerator()

                        While o_Enum.MoveNext()
                            With CType(o_Enum.Current, DictionaryEntry)
                                dbKomanda.Parameters("@Kolicina").Value = .Value
                                dbKomanda.Parameters("@IDArtikal").Value = .Key
                                dbKomanda.ExecuteNonQuery()
                            End With
                        End While

                    End If

                End If
            End If
        End If


    End Function

#End Region

End Class
