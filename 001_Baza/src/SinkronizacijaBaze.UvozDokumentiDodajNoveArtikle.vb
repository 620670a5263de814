' Inserts the child rows of selected document headers from the MojSet data set into a SQLite
' database through one shared command. Header tables are taken in a fixed order, and for each, the
' rows whose Akcija is 0, 1 or 2 are selected. For each selected header, the matching rows of its
' child tables are written with a generated parameterised INSERT. Reference columns are rewritten
' through UvozDajNoviID on the way. Child tables of the first group write the new SQLite rowid
' back into their NoviID column, and the second group of each header runs only after the first
' group is done. Progress is reported through the UvozTablicaNapred, UvozPodatakaUkupno and
' UvozPodatakNapred events.
Imports System.Data
Imports System.Data.SQLite
Imports System.ComponentModel

Partial Public Class SinkronizacijaBaze
    Implements IDisposable, INotifyPropertyChanged

#Region "Baza"
    ''' <summary>
    ''' For each header table, sets TableDa and TableDw to its two groups of child tables and
    ''' IDGlavniString to the column that links a child row to its header, then inserts the
    ''' children. The caller's dbKomanda is reused throughout: its parameters are cleared and its
    ''' CommandText replaced for every header row, so it must already be bound to an open
    ''' connection. No value is assigned to the function, so its Byte result is always 0.
    ''' </summary>
    Private Function UvozDokumentiDodajNoveArtikle(dbKomanda As SQLiteCommand) As Byte
        Dim IDGlavniString, IDUFakture As String
        Dim stVrijednost As Object
        Dim redN() As DataRow
        Dim redN1() As DataRow
        Dim poljaImena As String
        Dim parametar As String
        Dim stIme As String
        Dim stIme1 As String
        Dim stVrijednostP As String
        ' i walks header tables, j child tables, k selected header rows, l child rows, n and q
        ' columns; m is how many columns are trimmed from the end of the column range.
        Dim i, k, j, m, n, l, q As Integer

        ' Order matters beyond processing: IDUFakture is set only for some headers and keeps its
        ' last value otherwise. For example, Narudzbenica still sees "IDFakture" from FaktureMalo,
        ' while Ponude, coming first, sees Nothing.
        Dim TableD() As String = {"Ponude", "Dostavnice", "DostavniceMalo", "Fakture", "FaktureMalo", "PovratKupcima", "Narudzbenica", "DostavniceDobavljaca", "UFakture", "PovratDobavljacima"}
        Dim TableDa() As String
        Dim TableDw() As String
        For i = 0 To TableD.Length - 1
            ' Emptying the array rather than leaving it alone stops a header without a second
            ' group from reusing the previous header's list. This applies to Narudzbenica,
            ' DostavniceDobavljaca, UFakture, PovratDobavljacima and PovratKupcima, whose
            ' second-group loop then runs zero times.
            If TableDw IsNot Nothing Then Array.Resize(TableDw, 0)

            ' Every name in TableD has its own case, so TableDa and IDGlavniString are always set
            ' before use. IDUFakture is assigned only for UFakture, Fakture and FaktureMalo.
            Select Case TableD(i)
                Case "Narudzbenica"
                    TableDa = {"NarudzbenicaArtikli", "NarudzbenicaPrivitci"}
                    IDGlavniString = "IDNarudzbenica"
                Case "DostavniceDobavljaca"
                    TableDa = {"DostavniceDobavljacaArtikli", "DostavnicaDobavljacaPrivitci"}
                    IDGlavniString = "IDDostavnica"
                Case "UFakture"
                    TableDa = {"UFaktureArtikli", "UFakturePlacanje", "UFakturePrivitci"}
                    IDGlavniString = "IDUFaktura"
                    ' Child tables of UFakture without an IDUFaktura column are matched on this
                    ' column instead.
                    IDUFakture = "IDUFakture"
                Case "PovratDobavljacima"
                    TableDa = {"PovratDobavljaciArtikli"}
                    IDGlavniString = "IDUFaktura"
                Case "Ponude"
                    TableDa = {"PonudaArtikli", "PonudaDostavnice", "PonudaArtikliProlazni"}
                    TableDw = {"PonudaArtikliIno"}
                    IDGlavniString = "IDPonuda"
                Case "Dostavnice"
                    TableDa = {"DostavnicaArtikli"}
                    IDGlavniString = "IDDostavnica"
                    TableDw = {"DostavnicaNormativ"}
                Case "DostavniceMalo"
                    TableDa = {"DostavnicaMaloArtikli"}
                    TableDw = {"DostavnicaMaloNormativ"}
                    IDGlavniString = "IDDostavnica"
                Case "Fakture"
                    TableDa = {"FakturaArtikli", "FakturaDostavnice", "FakturePlacanje", "FakturaArtikliProlazni"}
                    TableDw = {"FakturaArtikliIno", "FakturaNormativ"}
                    IDGlavniString = "IDFaktura"
                    IDUFakture = "IDFakture"
                Case "FaktureMalo"
                    TableDa = {"FakturaArtikliMalo", "FakturaMaloDostavnice", "FaktureMaloPlacanje", "FakturaArtikliMaloProlazni"}
                    IDGlavniString = "IDFaktura"
                    TableDw = {"FakturaArtikliMaloIno", "FakturaMaloNormativ"}
                    IDUFakture = "IDFakture"
                Case "PovratKupcima"
                    TableDa = {"PovratKupciArtikli"}
                    IDGlavniString = "IDPovrat"
                Case Else

            End Select


            ' Only headers with Akcija 0, 1 or 2 are processed; a row with -1 or 3 is skipped. The
            ' same selection is reused for both groups of child tables below.
            redN = MojSet.Tables(TableD(i)).Select("Akcija > -1 AND Akcija < 3")

            ' Each child table is finished across all selected headers before the next one starts.
            ' For example, every FakturaArtikli row is inserted, and gets its NoviID, before any
            ' FakturaDostavnice row.
            For j = 0 To TableDa.Length - 1

                RaiseEvent UvozTablicaNapred(TableDa(j))

                ' The INSERT text and parameter set depend only on the child table's columns, but
                ' they are rebuilt here for every header row.
                For k = 0 To redN.Length - 1
                    poljaImena = String.Empty
                    parametar = String.Empty

                    ' With a NoviID column, m = 2 ends the column loops one short of the last
                    ' column, which must then be NoviID; for 6 columns that means columns 1 to 4.
                    ' With m = 1, columns 1 to 5 are used.
                    If MojSet.Tables(TableDa(j)).Columns.Contains("NoviID") = True Then
                        m = 2
                    Else
                        m = 1
                    End If

                    With dbKomanda
                        .Parameters.Clear()

                        ' Column 0 is never bound or inserted. Later code sets values by "@" plus
                        ' the column name, so UvozKomandaDajParametar must return a parameter with
                        ' exactly that name.
                        For n = 1 To MojSet.Tables(TableDa(j)).Columns.Count - m
                            'Provjeri u kojem je tipu podatak
                            .Parameters.Add(UvozKomandaDajParametar(MojSet.Tables(TableDa(j)).Columns(n)))

                            ' A column named ID still gets a parameter and a value but is kept out
                            ' of the INSERT, so the statement never uses it.
                            If MojSet.Tables(TableDa(j)).Columns(n).ColumnName <> "ID" Then

                                ' Names and placeholders are built in the same order, so columns A
                                ' and B give "A, B" and "@A, @B".
                                If poljaImena.Length > 0 Then
                                    poljaImena = poljaImena & ", " & MojSet.Tables(TableDa(j)).Columns(n).ColumnName
                                Else
                                    poljaImena = MojSet.Tables(TableDa(j)).Columns(n).ColumnName
                                End If
                                If parametar.Length > 0 Then
                                    parametar = parametar & ", @" & MojSet.Tables(TableDa(j)).Columns(n).ColumnName
                                Else
                                    parametar = "@" & MojSet.Tables(TableDa(j)).Columns(n).ColumnName
                                End If
                            End If

                        Next
                    End With

                    With dbKomanda
                        ' The second statement returns the rowid of the row just inserted on this
                        ' connection, which ExecuteScalar hands back below.
                        .CommandText = "INSERT INTO " & TableDa(j) & " (" & poljaImena & ")" & _
                                    " VALUES (" & parametar & ");" & "SELECT last_insert_rowid()"
                    End With

                    ' Child rows are matched on the header's link column when the child table has
                    ' one, otherwise on IDUFakture. The filter is plain text; for example, header
                    ' ID 7 under Fakture gives "IDFaktura=7".
                    If MojSet.Tables(TableDa(j)).Columns.Contains(IDGlavniString) Then
                        redN1 = MojSet.Tables(TableDa(j)).Select(IDGlavniString & "=" & redN(k)("ID").ToString)
                    Else
                        redN1 = MojSet.Tables(TableDa(j)).Select(IDUFakture & "=" & redN(k)("ID").ToString)
                    End If

                    ' Raised once per header row and child table with the number of matching rows,
                    ' so a single child table can report several totals.
                    RaiseEvent UvozPodatakaUkupno(redN1.Length)

                    For l = 0 To redN1.Length - 1
                        For q = 1 To MojSet.Tables(TableDa(j)).Columns.Count - m
                            stIme = MojSet.Tables(TableDa(j)).Columns(q).ColumnName
                            stIme1 = "@" & stIme
                            ' Only non-empty values are remapped. A DBNull converts to an empty
                            ' string here and is bound as it stands, so an absent reference stays
                            ' absent.
                            If redN1(l)(MojSet.Tables(TableDa(j)).Columns(q).ColumnName).ToString.Length > 0 Then
                                ' For reference columns, the target table name and the row's old
                                ' value go to UvozDajNoviID, and its result is bound in place of
                                ' the old value. The table is picked by column name and, for some
                                ' columns, by the header table or a flag in the row.
                                Select Case stIme
                                    Case "Partner", "IDPartner"
                                        dbKomanda.Parameters(stIme1).Value = UvozDajNoviID("Partneri", redN1(l)(stIme))
                                    Case "IDNacPlac"
                                        dbKomanda.Parameters(stIme1).Value = UvozDajNoviID("NacinPlacanja", redN1(l)(stIme))
                                    Case "IDOperater"
                                        dbKomanda.Parameters(stIme1).Value = UvozDajNoviID("Operateri", redN1(l)(stIme))
                                    Case "IDValuta"
                                        dbKomanda.Parameters(stIme1).Value = UvozDajNoviID("Valute", redN1(l)(stIme))
                                    Case "IDVozilo"
                                        dbKomanda.Parameters(stIme1).Value = UvozDajNoviID("Vozila", redN1(l)(stIme))
                                    Case "IDArtikal"
                                        ' The artikal value picks the lookup table: 0 maps to
                                        ' Usluge, 1 to Artikli, 2 to NormativPravi. For any other
                                        ' value it is copied unchanged. Without an artikal
                                        ' column, Artikli is used.
                                        If MojSet.Tables(TableDa(j)).Columns.Contains("artikal") = True Then
                                            stVrijednostP = redN1(l)("artikal").ToString
                                            Select Case stVrijednostP
                                                Case "0"
                                                    dbKomanda.Parameters(stIme1).Value = UvozDajNoviID("Usluge", redN1(l)(stIme))
                                                Case "1"
                                                    dbKomanda.Parameters(stIme1).Value = UvozDajNoviID("Artikli", redN1(l)(stIme))
                                                Case "2"
                                                    dbKomanda.Parameters(stIme1).Value = UvozDajNoviID("NormativPravi", redN1(l)(stIme))
                                                Case Else
                                                    dbKomanda.Parameters(stIme1).Value = redN1(l)(stIme)
                                            End Select
                                        Else
                                            dbKomanda.Parameters(stIme1).Value = UvozDajNoviID("Artikli", redN1(l)(stIme))
                                        End If

                                    Case "Mjera"
                                        ' Mjera is bound unchanged for Narudzbenica rows and the
                                        ' three Prolazni tables. It is remapped through Mjere for
                                        ' every other child table.
                                        If TableD(i) = "Narudzbenica" Or TableDa(j) = "FakturaArtikliProlazni" Or TableDa(j) = "FakturaArtikliMaloProlazni" Or TableDa(j) = "PonudaArtikliProlazni" Then
                                            dbKomanda.Parameters(stIme1).Value = redN1(l)(stIme)
                                        Else
                                            dbKomanda.Parameters(stIme1).Value = UvozDajNoviID("Mjere", redN1(l)(stIme))
                                        End If
                                    Case "TBP"
                                        dbKomanda.Parameters(stIme1).Value = UvozDajNoviID("Porezi", redN1(l)(stIme))
                                    Case "IDPonuda"
                                        dbKomanda.Parameters(stIme1).Value = UvozDajNoviID("Ponude", redN1(l)(stIme))
                                    Case "IDFaktura", "IDFakture"
                                        ' When the header table has a Temelj column, the child
                                        ' row's own Temelj decides: "1" uses FaktureMalo, any
                                        ' other value uses Fakture. Without that column, a header
                                        ' name containing "Malo" picks FaktureMalo.
                                        If MojSet.Tables(TableD(i)).Columns.Contains("Temelj") = True Then
                                            If redN1(l)("Temelj").ToString = "1" Then
                                                dbKomanda.Parameters(stIme1).Value = UvozDajNoviID("FaktureMalo", redN1(l)(stIme))
                                            Else
                                                dbKomanda.Parameters(stIme1).Value = UvozDajNoviID("Fakture", redN1(l)(stIme))
                                            End If
                                        Else
                                            If TableD(i).Contains("Malo") Then
                                                dbKomanda.Parameters(stIme1).Value = UvozDajNoviID("FaktureMalo", redN1(l)(stIme))
                                            Else
                                                dbKomanda.Parameters(stIme1).Value = UvozDajNoviID("Fakture", redN1(l)(stIme))
                                            End If
                                        End If
                                    ' Both spellings map through UFakture, which also covers the
                                    ' IDUFaktura link of PovratDobavljacima rows.
                                    Case "IDUFaktura", "IDUFakture"
                                        dbKomanda.Parameters(stIme1).Value = UvozDajNoviID("UFakture", redN1(l)(stIme))
                                    Case "IDNarudzbenica"
                                        dbKomanda.Parameters(stIme1).Value = UvozDajNoviID("Narudzbenica", redN1(l)(stIme))
                                    ' The header name decides which line table the old value is
                                    ' looked up in: FaktureMalo maps through FakturaArtikliMalo,
                                    ' Fakture through FakturaArtikli.
                                    Case "IDFakturaArtikal", "IDFakturaArtikli"
                                        If TableD(i).Contains("Malo") Then
                                            dbKomanda.Parameters(stIme1).Value = UvozDajNoviID("FakturaArtikliMalo", redN1(l)(stIme))
                                        Else
                                            dbKomanda.Parameters(stIme1).Value = UvozDajNoviID("FakturaArtikli", redN1(l)(stIme))
                                        End If
                                    Case "IDDostavnica"
                                        ' DostavniceDobavljaca is tested first. Only
                                        ' DostavniceMalo and FaktureMalo then match "Malo"; every
                                        ' other header maps through Dostavnice.
                                        If TableD(i).Contains("DostavniceDobavljaca") Then
                                            dbKomanda.Parameters(stIme1).Value = UvozDajNoviID("DostavniceDobavljaca", redN1(l)(stIme))
                                        ElseIf TableD(i).Contains("Malo") Then
                                            dbKomanda.Parameters(stIme1).Value = UvozDajNoviID("DostavniceMalo", redN1(l)(stIme))
                                        Else
                                            dbKomanda.Parameters(stIme1).Value = UvozDajNoviID("Dostavnice", redN1(l)(stIme))
                                        End If
                                    Case "IDDostavnicaArtikli"
                                        If TableD(i).Contains("Malo") Then
                                            dbKomanda.Parameters(stIme1).Value = UvozDajNoviID("DostavnicaMaloArtikli", redN1(l)(stIme))
                                        Else
                                            dbKomanda.Parameters(stIme1).Value = UvozDajNoviID("DostavnicaArtikli", redN1(l)(stIme))
                                        End If
                                    Case "IDPovrat"
                                        dbKomanda.Parameters(stIme1).Value = UvozDajNoviID("PovratKupcima", redN1(l)(stIme))
                                    Case Else
                                        dbKomanda.Parameters(stIme1).Value = redN1(l)(stIme)
                                End Select
                            Else
                                dbKomanda.Parameters(stIme1).Value = redN1(l)(stIme)
                            End If
                        Next

                        ' The value returned is the rowid of the row just inserted into the child
                        ' table.
                        stVrijednost = dbKomanda.ExecuteScalar

                        ' Writing the new id into the in-memory child row keeps the old and new
                        ' ids side by side in MojSet for the rows handled after it.
                        If MojSet.Tables(TableDa(j)).Columns.Contains("NoviID") Then
                            redN1(l)("NoviID") = stVrijednost
                        End If

                    Next
                Next

            Next

            'Sad ostalo

            If TableDw IsNot Nothing Then
                ' The second group follows the same steps, but only after every first-group table
                ' of the same header is written. These inserts read back no new id.
                For j = 0 To TableDw.Length - 1

                    RaiseEvent UvozTablicaNapred(TableDw(j))

                    For k = 0 To redN.Length - 1
                        poljaImena = String.Empty
                        parametar = String.Empty
                        With dbKomanda
                            .Parameters.Clear()
                            ' Unlike the first group, nothing is trimmed from the end: Count - 1
                            ' is the last index, so every column but column 0 is used.
                            For n = 1 To MojSet.Tables(TableDw(j)).Columns.Count - 1
                                'Provjeri u kojem je tipu podatak

                                .Parameters.Add(UvozKomandaDajParametar(MojSet.Tables(TableDw(j)).Columns(n)))

                                If MojSet.Tables(TableDw(j)).Columns(n).ColumnName <> "ID" Then
                                    If poljaImena.Length > 0 Then
                                        poljaImena = poljaImena & ", " & MojSet.Tables(TableDw(j)).Columns(n).ColumnName
                                    Else
                                        poljaImena = MojSet.Tables(TableDw(j)).Columns(n).ColumnName
                                    End If
                                    If parametar.Length > 0 Then
                                        parametar = parametar & ", @" & MojSet.Tables(TableDw(j)).Columns(n).ColumnName
                                    Else
                                        parametar = "@" & MojSet.Tables(TableDw(j)).Columns(n).ColumnName
                                    End If
                                End If

                            Next
                        End With


                        With dbKomanda
                            ' This statement has no rowid query, because no new id is stored for
                            ' these tables.
                            .CommandText = "INSERT INTO " & TableDw(j) & " (" & poljaImena & ")" & _
                                        " VALUES (" & parametar & ")"
                        End With


                        ' Child rows are found the same way as in the first group: by the link
                        ' column if present, otherwise by IDUFakture.
                        If MojSet.Tables(TableDw(j)).Columns.Contains(IDGlavniString) Then
                            redN1 = MojSet.Tables(TableDw(j)).Select(IDGlavniString & "=" & redN(k)("ID").ToString)
                        Else
                            redN1 = MojSet.Tables(TableDw(j)).Select(IDUFakture & "=" & redN(k)("ID").ToString)
                        End If
                        RaiseEvent UvozPodatakaUkupno(redN1.Length)

                        For l = 0 To redN1.Length - 1
                            ' Only this group raises a per-row progress event, once before each
                            ' insert.
                            RaiseEvent UvozPodatakNapred()
                            For q = 1 To MojSet.Tables(TableDw(j)).Columns.Count - 1
                                stIme = MojSet.Tables(TableDw(j)).Columns(q).ColumnName
                                stIme1 = "@" & stIme
                                If redN1(l)(MojSet.Tables(TableDw(j)).Columns(q).ColumnName).ToString.Length > 0 Then
                                    Select Case stIme
                                        ' In these tables IDArtikal is always mapped through
                                        ' NormativPravi, without checking an artikal column.
                                        Case "IDArtikal"
                                            dbKomanda.Parameters(stIme1).Value = UvozDajNoviID("NormativPravi", redN1(l)(stIme))
                                        Case "IDPonuda"
                                            dbKomanda.Parameters(stIme1).Value = UvozDajNoviID("Ponude", redN1(l)(stIme))
                                        ' Same rule as in the first group: Temelj "1" in the child
                                        ' row picks FaktureMalo; without Temelj on the header
                                        ' table, a "Malo" header name does.
                                        Case "IDFaktura", "IDFakture"
                                            If MojSet.Tables(TableD(i)).Columns.Contains("Temelj") = True Then
                                                If redN1(l)("Temelj").ToString = "1" Then
                                                    dbKomanda.Parameters(stIme1).Value = UvozDajNoviID("FaktureMalo", redN1(l)(stIme))
                                                Else
                                                    dbKomanda.Parameters(stIme1).Value = UvozDajNoviID("Fakture", redN1(l)(stIme))
                                                End If
                                            Else
                                                If TableD(i).Contains("Malo") Then
                                                    dbKomanda.Parameters(stIme1).Value = UvozDajNoviID("FaktureMalo", redN1(l)(stIme))
                                                Else
                                                    dbKomanda.Parameters(stIme1).Value = UvozDajNoviID("Fakture", redN1(l)(stIme))
                                                End If
                                            End If
                                        Case "IDFakturaArtikal", "IDFakturaArtikli"
                                            If TableD(i).Contains("Malo") Then
                                                dbKomanda.Parameters(stIme1).Value = UvozDajNoviID("FakturaArtikliMalo", redN1(l)(stIme))
                                            Else
                                                dbKomanda.Parameters(stIme1).Value = UvozDajNoviID("FakturaArtikli", redN1(l)(stIme))
                                            End If
                                        ' There is no DostavniceDobavljaca branch here, since that
                                        ' header never has a second group.
                                        Case "IDDostavnica"
                                            If TableD(i).Contains("Malo") Then
                                                dbKomanda.Parameters(stIme1).Value = UvozDajNoviID("DostavniceMalo", redN1(l)(stIme))
                                            Else
                                                dbKomanda.Parameters(stIme1).Value = UvozDajNoviID("Dostavnice", redN1(l)(stIme))
                                            End If
                                        Case "IDDostavnicaArtikli"
                                            If TableD(i).Contains("Malo") Then
                                                dbKomanda.Parameters(stIme1).Value = UvozDajNoviID("DostavnicaMaloArtikli", redN1(l)(stIme))
                                            Else
                                                dbKomanda.Parameters(stIme1).Value = UvozDajNoviID("DostavnicaArtikli", redN1(l)(stIme))
                                            End If
                                        Case "IDPovrat"
                                            dbKomanda.Parameters(stIme1).Value = UvozDajNoviID("PovratKupcima", redN1(l)(stIme))
                                        Case Else
                                            dbKomanda.Parameters(stIme1).Value = redN1(l)(stIme)
                                    End Select
                                Else
                                    dbKomanda.Parameters(stIme1).Value = redN1(l)(stIme)
                                End If
                            Next
                            ' ExecuteNonQuery is enough here, because the id of the inserted row
                            ' is not needed.
                            dbKomanda.ExecuteNonQuery()
                        Next
                    Next

                Next
            End If

        Next
    End Function

#End Region

End Class
