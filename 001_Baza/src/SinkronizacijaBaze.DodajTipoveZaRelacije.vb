' Gives concrete .NET types to the columns of the dataset's tables so later work sees numbers,
' dates, text and images instead of Object. DodajTipoveZaRelacije first reads the relation rows in
' _TabliceRelacije and makes the parent and child key columns Integer, along with a few date and
' partner columns. It then walks MojSet again and types each column that is still Object by its
' name alone. DataColumn.DataType can only change while a column holds no data, so this must run
' before the tables are filled. Unknown names and failing child columns are reported with MsgBox,
' and the pass continues.
Imports System.ComponentModel

Partial Public Class SinkronizacijaBaze
    Implements IDisposable, INotifyPropertyChanged

#Region "Dodavanje FK veza"
    ''' <summary>
    ''' Runs two passes, relations first and then names, and the order matters. The second pass
    ''' changes only columns still typed Object, so types set in the first pass win over the name
    ''' lists.
    ''' </summary>
    Private Function DodajTipoveZaRelacije() As Byte
        Dim i, i1 As Integer
        Dim dRedovi() As DataRow
        'setovanje ID si int
        For i1 = 0 To _MojSet.Tables.Count - 1
            ' Finds every relation in which the current table is the parent. A table that appears
            ' only as a child is reached through its parent's rows.
            dRedovi = _TabliceRelacije.Select("TablicaParent = '" & _MojSet.Tables(i1).TableName & "'")
            If dRedovi.Length > 0 Then
                ' Only the first matching row's ParentField is typed. For example, rows
                ' Faktura.ID→A.IDFaktura and Faktura.ID→B.IDFaktura both make Faktura.ID an
                ' Integer once. This call sits outside the Try, so a missing table or column ends
                ' the whole method.
                _MojSet.Tables(dRedovi(0).Item("TablicaParent").ToString).Columns(dRedovi(0).Item("ParentField").ToString).DataType = GetType(Integer)
                For i = 0 To dRedovi.Length - 1
                    Try
                        ' Making each child key Integer matches it to the parent key's type, which
                        ' a DataRelation between the two columns requires.
                        _MojSet.Tables(dRedovi(i).Item("TablicaChild").ToString).Columns(dRedovi(i).Item("ChildField").ToString).DataType = GetType(Integer)
                    Catch ex As Exception
                        ' A failure on one child column is shown with all four relation fields,
                        ' and the loop moves on to the next relation.
                        MsgBox(ex.Message & vbNewLine & "Tablica parent = " & dRedovi(i).Item("TablicaParent").ToString & vbNewLine & "Field = " & dRedovi(i).Item("ParentField").ToString & vbNewLine & "Tablica child = " & dRedovi(i).Item("TablicaChild").ToString & vbNewLine & "Field = " & dRedovi(i).Item("ChildField").ToString)
                    End Try
                Next
                ' Contains guards each of these optional columns, so parent tables without Datum,
                ' Partner or IDPartner raise no exception.
                If _MojSet.Tables(dRedovi(0).Item("TablicaParent").ToString).Columns.Contains("Datum") Then
                    _MojSet.Tables(dRedovi(0).Item("TablicaParent").ToString).Columns("Datum").DataType = GetType(DateTime)
                End If
                If _MojSet.Tables(dRedovi(0).Item("TablicaParent").ToString).Columns.Contains("Partner") Then
                    _MojSet.Tables(dRedovi(0).Item("TablicaParent").ToString).Columns("Partner").DataType = GetType(Integer)
                End If
                If _MojSet.Tables(dRedovi(0).Item("TablicaParent").ToString).Columns.Contains("IDPartner") Then
                    _MojSet.Tables(dRedovi(0).Item("TablicaParent").ToString).Columns("IDPartner").DataType = GetType(Integer)
                End If

                ' Only the child table of the first relation row gets its Datum typed here. Other
                ' child tables rely on the name-based pass below, unless they are in its excluded
                ' list.
                If _MojSet.Tables(dRedovi(0).Item("TablicaChild").ToString).Columns.Contains("Datum") Then
                    _MojSet.Tables(dRedovi(0).Item("TablicaChild").ToString).Columns("Datum").DataType = GetType(DateTime)
                End If
            End If
        Next
        'za sve decimalne type
        For i1 = MojSet.Tables.Count - 1 To 0 Step -1
            For i = 0 To MojSet.Tables(i1).Columns.Count - 1
                ' Tables listed here keep their current types, Object included, whatever their
                ' column names. For example, an Object column Kolicina in Inventure is not made
                ' Decimal.
                Select Case MojSet.Tables(i1).TableName
                    Case "PeriodOsnovni", "PeriodOsnovniArtikli", "Periodicni", "PeriodicniIzvrseno", "ProdajaRate", "Rate", "RateOsnovni", "RateOsnovniArtikli", "RateOsnovniArtikliNormativ", "Inventure", "InventureArtikli", "FiskalizacijaPoslovneJedinicePrijave", "FiskalizacijaPrijave", "FiskalizacijaRacuni"
                        'ne diram nista
                    Case Else
                        ' Types are compared by their full name string, so only columns whose type
                        ' is exactly System.Object enter the name lists.
                        Select Case (MojSet.Tables(i1).Columns(i).DataType.ToString)
                            Case GetType(Object).ToString
                                Dim sColumnName As String = MojSet.Tables(i1).Columns(i).ColumnName
                                Select Case sColumnName
                                    Case "Ukupno", "Porez", "PorezIznos", "PorezStopa", "Cijena", "Rabat", "RabatPosto", "NabCijena", "CijenaNabava",
                                        "Kolicina", "PocetnaNabavna", "PocetnoStanje", "Iznos", "Sveukupno",
                                        "Kupovni", "ProdajaUkupno", "Jedinica", "Tecaj", "Ovisni", "Kupovna", "ProdCijena", "PorezNabava",
                                        "PorezStopaNabava", "Posto", "Pocetno", "NabavaUkupno", "Stopa", "Stopa1", "Vrijednost", "PocetnoStanje", "ZavrsnoStanje",
                                        "UkupnoUplata", "UkupnoIsplata", "KolicinaStara", "KolicinaNova", "ProdCijena", "NabavnaVrijednost", "ProdajnaVrijednost", "Skonto", "SkontoPosto", "IznosValuta", "MaloprodajnaCijena", "CijenaRabat", "NormativNabCijena", "Osnovica", "RacunUkupno", "Stanje"
                                        ' An Object column such as Cijena, in a table outside the
                                        ' excluded list, ends up as Decimal.
                                        MojSet.Tables(i1).Columns(i).DataType = GetType(Decimal)
                                    Case "rbr", "Aktivan", "Artikal", "artikal", "storno", "Storno", "Odgoda", "Broj", "Kvacica", "Placeno", "ID", "RowID", "IDArtikal",
                                        "IDDostavnicaArtikli", "IDFaktura", "IspisJezik", "IDValuta", "IDPonuda", "IDKontakt", "IDUFaktura", "IDOperater", "TBPNabava",
                                        "IDSkladiste", "IDFakturaArtikal", "IDDostavnica", "IDFakturaArtikli", "IDFondParent", "RbrFondParent",
                                        "Sustav", "Uvjetan", "IDDokument", "VrstaDokument", "IDPrometParent", "IDPartnerKontakt",
                                        "VrijediDana", "IDNabavnaAkcija", "IDDostavnicaDobavljaca", "Vrsta", "VrstaDokumenta",
                                        "Osnovna", "IDNacPlac", "Temelj", "IDPonudaArtikal", "A", "R", "G", "B", "IDUsluga", "IDPartner", "IDNormativ", "IDIzvod", "IDRacunPlacanje", "IDZiracPromet", "IDZirac", "RedniBroj", "IDInventure", "Zakljucena", "OdgodaPlacanja", "TBP", "Osnovni", "Prolazna", "IDPovrat", "IDNarudzbenica", "IDNaruzbenica",
                                             "IDAvansRacun", "IDAvans", "IDPorez", "FakturaSustav", "IDRacun", "VrstaRacun", "NaknadnaDostava", "Demo", "IDPrijava", "VrstaPoslovna", "StornoREF", "MailCheck", "IDFiskalizacija", "IDBlagajna", "IDDobavljac"
                                        ' A name listed here becomes Integer even if it was
                                        ' already handled by the relation pass, though by then
                                        ' that column is no longer Object and never reaches this
                                        ' line.
                                        MojSet.Tables(i1).Columns(i).DataType = GetType(Integer)
                                    Case "SlikaFile", "Dodatno", "Sifra", "Naziv", "DodatniTekst", "BrojDodatno", "Komentar", "Izradio", "DobavljacBroj", "TekstPrije",
                                         "TekstPoslije", "Mjera", "Ime", "Email", "Adresa", "Mjesto", "Posta", "Lozinka", "Mail", "Mail1", "Telefon", "Telefon1", "Ovlasti", "Ovlast", "Kontakt",
                                         "Tel", "Tel1", "Kontakt", "MB", "OIB", "WebAdresa", "Drzava", "mail", "Ziro", "Telefoni", "naslov", "poruka", "adresa", "naziv", "Banka", "Rtf",
                                         "Oznaka", "NazivIspis", "PodNazivIspis", "NazivIspisMnozina", "PodNazivIspisMnozina", "BrojFaktura", "Tekst", "Model", "PozivBroj", "OznakaTransakcije",
                                         "PartnerRacun", "PartnerNaziv", "BrojZaduzenje", "BrojOdobrenje", "Referenca", "Opis", "BrojRacun", "IBAN", "SWIFT", "Predlozak", "NazivIno", "DodatniTekstIno", "FileName", "File", "PartnerAdresa", "PartnerSjediste", "Valuta", "PozivPlatitelj", "PozivPrimatelj", "SifraNamjene",
                                         "BIC", "FINAIdent", "BankaIdent", "Kataloski", "StornoRazlog", "PorezniBroj", "OIBOperater", "PoslovnaJedinica", "NaplatniUredjaj", "JIR", "ZK", "OdgovorPorezna", "Postavke", "PoslovnaOznaka", "PoreznaOdgovor", "OznakaZatvaranja", "PoreznaOdgovorZatvaranje", "Subjekt", "Blagajnik"
                                        MojSet.Tables(i1).Columns(i).DataType = GetType(String)
                                    Case "PlacenoDatum", "DatumOtpreme", "Datum", "DatumOtvoren", "DatumOd", "DatumDo", "DatumFaktura", "DatumValute", "DatumUnosa", "DatumIzvadka", "DatumIzvrsenje", "StornoDatum", "DatumRacun", "DatumOdgovor", "DatumPrijave", "DatumOdjave", "DatumZatvaranje"
                                        MojSet.Tables(i1).Columns(i).DataType = GetType(DateTime)
                                    Case "Slika"
                                        ' Slika is the only name mapped to Image.
                                        MojSet.Tables(i1).Columns(i).DataType = GetType(Image)
                                    Case Else
                                        ' Any unlisted Object column is announced by name and
                                        ' stays Object, so a new column needs adding to one of the
                                        ' lists above.
                                        MsgBox(MojSet.Tables(i1).Columns(i).ColumnName)
                                End Select
                            ' Columns that already have a concrete type fall through unchanged.
                            Case Else
                        End Select
                End Select
            Next
        Next

    End Function
#End Region

End Class
