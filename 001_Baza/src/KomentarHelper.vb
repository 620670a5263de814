''' <summary>
''' Fills a text template for a document by replacing angle-bracket tokens with values from the
''' document row (RowRacun), the company settings in bOpcijeTvrtka, the matching partner in
''' kGlavna.TablaPartneri and lists returned by kFakture. Both methods apply the same steps in the
''' same order: document number, payment delay, additional number, company data, the row's own
''' comment, model and reference number, partner fields, and finally linked delivery notes and
''' offers. DokumentDajKomentar checks for optional columns first and limits the delivery-note and
''' offer tokens to two document kinds. PonudaDajKomentar expects every column to exist and always
''' expands those tokens. A token with no source value is left in the returned text.
''' </summary>
Public Class KomentarHelper
    ''' <summary>
    ''' Works on a copy of the template and returns it. Each Replace returns a new string, so every
    ''' step reassigns strKomentar to keep the result of the earlier steps.
    ''' </summary>
    Public Function DokumentDajKomentar(inTransformString As String, RowRacun As DataRow, strBroj As String, inVrstaDokument As Tipovi.Class1.ArtikalDodatnoParent) As String
        Dim strKomentar As String = String.Empty
        strKomentar = inTransformString.Replace("<BROJ>", strBroj)
        ' The column check lets rows from tables without an Odgoda column pass through, leaving
        ' the delay tokens in the text. If the column exists but holds DBNull, both delay tokens
        ' also stay unreplaced.
        If RowRacun.Table.Columns.Contains("Odgoda") Then
            If IsDBNull(RowRacun("Odgoda")) = False Then
                strKomentar = strKomentar.Replace("<ODGODA_DAN>", CInt(RowRacun("Odgoda")).ToString)
                If strKomentar.Contains("<ODGODA_DATUM>") Then
                    ' The due date is Datum plus Odgoda days. For example, Datum 10.03.2024 with
                    ' Odgoda 30 gives 09.04.2024. It is only computed when the token is present,
                    ' so Datum is read only in that case.
                    strKomentar = strKomentar.Replace("<ODGODA_DATUM>", Format(CDate(RowRacun("Datum")).AddDays(CInt(RowRacun("Odgoda"))), "dd.MM.yyyy"))
                End If
            End If
        End If
        ' Unlike Odgoda, a DBNull here removes the token instead of leaving it. A missing column
        ' leaves the token untouched.
        If RowRacun.Table.Columns.Contains("BrojDodatno") Then
            If IsDBNull(RowRacun("BrojDodatno")) = False Then
                strKomentar = strKomentar.Replace("<DODATNO>", RowRacun("BrojDodatno").ToString())
            Else
                strKomentar = strKomentar.Replace("<DODATNO>", String.Empty)
            End If
        End If
        ' Company tokens are replaced unconditionally. The leading "<" keeps a short token such as
        ' <OIB> or <ADRESA> from matching inside <KUPAC_OIB> or <KUPAC_ADRESA>, so this order does
        ' not corrupt the partner tokens handled later.
        strKomentar = strKomentar.Replace("<ZIRO>", bOpcijeTvrtka.Ziro)
        strKomentar = strKomentar.Replace("<IBAN>", bOpcijeTvrtka.IBAN)
        strKomentar = strKomentar.Replace("<SWIFT>", bOpcijeTvrtka.SWIFT)
        strKomentar = strKomentar.Replace("<BANKA>", bOpcijeTvrtka.Banka)
        strKomentar = strKomentar.Replace("<MATICNI>", bOpcijeTvrtka.MB)
        strKomentar = strKomentar.Replace("<OIB>", bOpcijeTvrtka.OIB)
        strKomentar = strKomentar.Replace("<NAZIV_TVRTKE>", bOpcijeTvrtka.NazivTvrtke)
        strKomentar = strKomentar.Replace("<ADRESA>", bOpcijeTvrtka.Adresa)
        strKomentar = strKomentar.Replace("<WEB>", bOpcijeTvrtka.WEB)
        strKomentar = strKomentar.Replace("<EMAIL>", bOpcijeTvrtka.Mail)
        strKomentar = strKomentar.Replace("<FAX>", bOpcijeTvrtka.Fax)
        strKomentar = strKomentar.Replace("<TELEFON>", bOpcijeTvrtka.Telefon)
        strKomentar = strKomentar.Replace("<MOBITEL>", bOpcijeTvrtka.Mobitel)
        ' Komentar is read without a column check, so the row's table must have this column. The
        ' comment text is inserted before the partner and document-list steps, so any of those
        ' tokens typed into the comment are expanded as well.
        If RowRacun("Komentar").Equals(DBNull.Value) = False Then
            strKomentar = strKomentar.Replace("<KOMENTAR>", RowRacun("Komentar").ToString)
        Else
            strKomentar = strKomentar.Replace("<KOMENTAR>", String.Empty)
        End If
        ' Only the Model column is checked, but PozivBroj is read too, so both columns must exist
        ' together. A DBNull in either one becomes an empty string through ToString. The approval
        ' number joins the two values with two spaces, for example "HR01" and "123-45" give "HR01
        ' 123-45".
        If RowRacun.Table.Columns.Contains("Model") Then
            strKomentar = strKomentar.Replace("<BROJ_ODOBRENJE>", RowRacun("Model").ToString & "  " & RowRacun("PozivBroj").ToString)
            strKomentar = strKomentar.Replace("<MODEL>", RowRacun("Model").ToString)
            strKomentar = strKomentar.Replace("<POZIV_BROJ>", RowRacun("PozivBroj").ToString)
        End If

        ' A single prefix test stands for every partner token, so the partner lookup runs only
        ' when at least one of them appears in the text.
        If strKomentar.Contains("<KUPAC") = True Then
            ' The filter is built from the row's IDPartner, so that column must hold a value that
            ' forms a valid DataTable expression.
            Dim rows As DataRow() = kGlavna.TablaPartneri.Select("ID = " + RowRacun("IDPartner").ToString)
            ' Substitution happens only when exactly one partner matches. With no match or several
            ' matches, every partner token stays literally in the output.
            If rows.Length = 1 Then
                ' Naziv is inserted through ToString without a DBNull test. A DBNull there becomes
                ' an empty string.
                If strKomentar.Contains("<KUPAC_NAZIV>") = True Then
                    strKomentar = strKomentar.Replace("<KUPAC_NAZIV>", rows(0)("Naziv").ToString)
                Else
                    strKomentar = strKomentar.Replace("<KUPAC_NAZIV>", String.Empty)
                End If
                If strKomentar.Contains("<KUPAC_ADRESA>") = True Then
                    If rows(0)("Adresa").Equals(DBNull.Value) = False Then
                        strKomentar = strKomentar.Replace("<KUPAC_ADRESA>", rows(0)("Adresa").ToString)
                    Else
                        strKomentar = strKomentar.Replace("<KUPAC_ADRESA>", String.Empty)
                    End If
                End If
                If strKomentar.Contains("<KUPAC_SJEDISTE>") = True Then
                    If rows(0)("Sjediste").Equals(DBNull.Value) = False Then
                        strKomentar = strKomentar.Replace("<KUPAC_SJEDISTE>", rows(0)("Sjediste").ToString)
                    Else
                        strKomentar = strKomentar.Replace("<KUPAC_SJEDISTE>", String.Empty)
                    End If
                End If
                If strKomentar.Contains("<KUPAC_TELEFON>") = True Then
                    If rows(0)("Telefon").Equals(DBNull.Value) = False Then
                        strKomentar = strKomentar.Replace("<KUPAC_TELEFON>", rows(0)("Telefon").ToString)
                    Else
                        strKomentar = strKomentar.Replace("<KUPAC_TELEFON>", String.Empty)
                    End If
                End If
                ' The fax token is filled from the partner's Telefon1 column, not from a column
                ' named Fax.
                If strKomentar.Contains("<KUPAC_FAX>") = True Then
                    If rows(0)("Telefon1").Equals(DBNull.Value) = False Then
                        strKomentar = strKomentar.Replace("<KUPAC_FAX>", rows(0)("Telefon1").ToString)
                    Else
                        strKomentar = strKomentar.Replace("<KUPAC_FAX>", String.Empty)
                    End If
                End If
                If strKomentar.Contains("<KUPAC_MAIL>") = True Then
                    If rows(0)("Mail").Equals(DBNull.Value) = False Then
                        strKomentar = strKomentar.Replace("<KUPAC_MAIL>", rows(0)("Mail").ToString)
                    Else
                        strKomentar = strKomentar.Replace("<KUPAC_MAIL>", String.Empty)
                    End If
                End If
                If strKomentar.Contains("<KUPAC_ZIRO>") = True Then
                    If rows(0)("Ziro").Equals(DBNull.Value) = False Then
                        strKomentar = strKomentar.Replace("<KUPAC_ZIRO>", rows(0)("Ziro").ToString)
                    Else
                        strKomentar = strKomentar.Replace("<KUPAC_ZIRO>", String.Empty)
                    End If
                End If
                If strKomentar.Contains("<KUPAC_OIB>") = True Then
                    If rows(0)("OIB").Equals(DBNull.Value) = False Then
                        strKomentar = strKomentar.Replace("<KUPAC_OIB>", rows(0)("OIB").ToString)
                    Else
                        strKomentar = strKomentar.Replace("<KUPAC_OIB>", String.Empty)
                    End If
                End If
                ' Each partner token follows the same pattern. Replace only if the token is
                ' present, and use an empty string when the partner's column holds DBNull.
                If strKomentar.Contains("<KUPAC_MB>") = True Then
                    If rows(0)("MB").Equals(DBNull.Value) = False Then
                        strKomentar = strKomentar.Replace("<KUPAC_MB>", rows(0)("MB").ToString)
                    Else
                        strKomentar = strKomentar.Replace("<KUPAC_MB>", String.Empty)
                    End If

                End If
                If strKomentar.Contains("<KUPAC_KONTAKT>") = True Then
                    If rows(0)("Kontakt").Equals(DBNull.Value) = False Then
                        strKomentar = strKomentar.Replace("<KUPAC_KONTAKT>", rows(0)("Kontakt").ToString)
                    Else
                        strKomentar = strKomentar.Replace("<KUPAC_KONTAKT>", String.Empty)
                    End If

                End If
            End If
        End If

        ' Delivery-note and offer lists are expanded only for these two document kinds. For any
        ' other kind these tokens remain in the text.
        If inVrstaDokument = Tipovi.Class1.ArtikalDodatnoParent.Faktura Or inVrstaDokument = Tipovi.Class1.ArtikalDodatnoParent.Ponuda Then
            ' Each Contains check avoids calling kFakture when the token is absent. The row's ID
            ' selects the document, and the second argument is True only for the _DATUM variants.
            If strKomentar.Contains("<OTPREMNICE>") Then strKomentar = strKomentar.Replace("<OTPREMNICE>", kFakture.DajOtpremniceZaIspis(CInt(RowRacun("ID")), False, False))
            If strKomentar.Contains("<OTPREMNICE_DATUM>") Then strKomentar = strKomentar.Replace("<OTPREMNICE_DATUM>", kFakture.DajOtpremniceZaIspis(CInt(RowRacun("ID")), True, False))
            If strKomentar.Contains("<PONUDE>") Then strKomentar = strKomentar.Replace("<PONUDE>", kFakture.DajPonudeZaIspis(CInt(RowRacun("ID")), False, False))
            If strKomentar.Contains("<PONUDE_DATUM>") Then strKomentar = strKomentar.Replace("<PONUDE_DATUM>", kFakture.DajPonudeZaIspis(CInt(RowRacun("ID")), True, False))
        End If
        Return strKomentar
    End Function
    ''' <summary>
    ''' Same substitution sequence as DokumentDajKomentar, without the document kind. Every column
    ''' it touches must exist on the row: Odgoda, Datum (when the due-date token is used),
    ''' BrojDodatno, Komentar, Model, PozivBroj, IDPartner and ID.
    ''' </summary>
    Public Function PonudaDajKomentar(inTransformString As String, RowRacun As DataRow, strBroj As String) As String
        Dim strKomentar As String = String.Empty
        strKomentar = inTransformString.Replace("<BROJ>", strBroj)
        ' A DBNull delay leaves both delay tokens in the text. For example, a row dated 01.02.2024
        ' with Odgoda 15 yields 16.02.2024 for the date token.
        If IsDBNull(RowRacun("Odgoda")) = False Then
            strKomentar = strKomentar.Replace("<ODGODA_DAN>", CInt(RowRacun("Odgoda")).ToString)
            If strKomentar.Contains("<ODGODA_DATUM>") Then
                strKomentar = strKomentar.Replace("<ODGODA_DATUM>", Format(CDate(RowRacun("Datum")).AddDays(CInt(RowRacun("Odgoda"))), "dd.MM.yyyy"))
            End If
        End If
        ' A DBNull additional number removes the token rather than leaving it.
        If IsDBNull(RowRacun("BrojDodatno")) = False Then
            strKomentar = strKomentar.Replace("<DODATNO>", RowRacun("BrojDodatno").ToString())
        Else
            strKomentar = strKomentar.Replace("<DODATNO>", String.Empty)
        End If
        strKomentar = strKomentar.Replace("<ZIRO>", bOpcijeTvrtka.Ziro)
        strKomentar = strKomentar.Replace("<IBAN>", bOpcijeTvrtka.IBAN)
        strKomentar = strKomentar.Replace("<SWIFT>", bOpcijeTvrtka.SWIFT)
        strKomentar = strKomentar.Replace("<BANKA>", bOpcijeTvrtka.Banka)
        strKomentar = strKomentar.Replace("<MATICNI>", bOpcijeTvrtka.MB)
        strKomentar = strKomentar.Replace("<OIB>", bOpcijeTvrtka.OIB)
        strKomentar = strKomentar.Replace("<NAZIV_TVRTKE>", bOpcijeTvrtka.NazivTvrtke)
        strKomentar = strKomentar.Replace("<ADRESA>", bOpcijeTvrtka.Adresa)
        strKomentar = strKomentar.Replace("<WEB>", bOpcijeTvrtka.WEB)
        strKomentar = strKomentar.Replace("<EMAIL>", bOpcijeTvrtka.Mail)
        strKomentar = strKomentar.Replace("<FAX>", bOpcijeTvrtka.Fax)
        strKomentar = strKomentar.Replace("<TELEFON>", bOpcijeTvrtka.Telefon)
        strKomentar = strKomentar.Replace("<MOBITEL>", bOpcijeTvrtka.Mobitel)
        If RowRacun("Komentar").Equals(DBNull.Value) = False Then
            strKomentar = strKomentar.Replace("<KOMENTAR>", RowRacun("Komentar").ToString)
        Else
            strKomentar = strKomentar.Replace("<KOMENTAR>", String.Empty)
        End If
        ' Model and PozivBroj are read without a DBNull test. A DBNull in either becomes an empty
        ' string, so the approval number can end up as just the two separating spaces.
        strKomentar = strKomentar.Replace("<BROJ_ODOBRENJE>", RowRacun("Model").ToString & "  " & RowRacun("PozivBroj").ToString)
        strKomentar = strKomentar.Replace("<MODEL>", RowRacun("Model").ToString)
        strKomentar = strKomentar.Replace("<POZIV_BROJ>", RowRacun("PozivBroj").ToString)

        'PARTNERI

        If strKomentar.Contains("<KUPAC") = True Then
            ' Only runs when some partner token is present. The filter text comes from IDPartner,
            ' which must give a valid expression for Select.
            Dim rows As DataRow() = kGlavna.TablaPartneri.Select("ID = " + RowRacun("IDPartner").ToString)
            ' Partner tokens are filled only for a single matching partner. Zero or several
            ' matches leave them unchanged in the result.
            If rows.Length = 1 Then
                If strKomentar.Contains("<KUPAC_NAZIV>") = True Then
                    strKomentar = strKomentar.Replace("<KUPAC_NAZIV>", rows(0)("Naziv").ToString)
                Else
                    strKomentar = strKomentar.Replace("<KUPAC_NAZIV>", String.Empty)
                End If
                If strKomentar.Contains("<KUPAC_ADRESA>") = True Then
                    If rows(0)("Adresa").Equals(DBNull.Value) = False Then
                        strKomentar = strKomentar.Replace("<KUPAC_ADRESA>", rows(0)("Adresa").ToString)
                    Else
                        strKomentar = strKomentar.Replace("<KUPAC_ADRESA>", String.Empty)
                    End If
                End If
                If strKomentar.Contains("<KUPAC_SJEDISTE>") = True Then
                    If rows(0)("Sjediste").Equals(DBNull.Value) = False Then
                        strKomentar = strKomentar.Replace("<KUPAC_SJEDISTE>", rows(0)("Sjediste").ToString)
                    Else
                        strKomentar = strKomentar.Replace("<KUPAC_SJEDISTE>", String.Empty)
                    End If
                End If
                If strKomentar.Contains("<KUPAC_TELEFON>") = True Then
                    If rows(0)("Telefon").Equals(DBNull.Value) = False Then
                        strKomentar = strKomentar.Replace("<KUPAC_TELEFON>", rows(0)("Telefon").ToString)
                    Else
                        strKomentar = strKomentar.Replace("<KUPAC_TELEFON>", String.Empty)
                    End If
                End If
                ' As in DokumentDajKomentar, the fax value is taken from Telefon1.
                If strKomentar.Contains("<KUPAC_FAX>") = True Then
                    If rows(0)("Telefon1").Equals(DBNull.Value) = False Then
                        strKomentar = strKomentar.Replace("<KUPAC_FAX>", rows(0)("Telefon1").ToString)
                    Else
                        strKomentar = strKomentar.Replace("<KUPAC_FAX>", String.Empty)
                    End If
                End If
                If strKomentar.Contains("<KUPAC_MAIL>") = True Then
                    If rows(0)("Mail").Equals(DBNull.Value) = False Then
                        strKomentar = strKomentar.Replace("<KUPAC_MAIL>", rows(0)("Mail").ToString)
                    Else
                        strKomentar = strKomentar.Replace("<KUPAC_MAIL>", String.Empty)
                    End If
                End If
                If strKomentar.Contains("<KUPAC_ZIRO>") = True Then
                    If rows(0)("Ziro").Equals(DBNull.Value) = False Then
                        strKomentar = strKomentar.Replace("<KUPAC_ZIRO>", rows(0)("Ziro").ToString)
                    Else
                        strKomentar = strKomentar.Replace("<KUPAC_ZIRO>", String.Empty)
                    End If
                End If
                If strKomentar.Contains("<KUPAC_OIB>") = True Then
                    If rows(0)("OIB").Equals(DBNull.Value) = False Then
                        strKomentar = strKomentar.Replace("<KUPAC_OIB>", rows(0)("OIB").ToString)
                    Else
                        strKomentar = strKomentar.Replace("<KUPAC_OIB>", String.Empty)
                    End If
                End If
                If strKomentar.Contains("<KUPAC_MB>") = True Then
                    If rows(0)("MB").Equals(DBNull.Value) = False Then
                        strKomentar = strKomentar.Replace("<KUPAC_MB>", rows(0)("MB").ToString)
                    Else
                        strKomentar = strKomentar.Replace("<KUPAC_MB>", String.Empty)
                    End If

                End If
                ' Contact is the last partner field handled. A DBNull contact removes the token.
                If strKomentar.Contains("<KUPAC_KONTAKT>") = True Then
                    If rows(0)("Kontakt").Equals(DBNull.Value) = False Then
                        strKomentar = strKomentar.Replace("<KUPAC_KONTAKT>", rows(0)("Kontakt").ToString)
                    Else
                        strKomentar = strKomentar.Replace("<KUPAC_KONTAKT>", String.Empty)
                    End If

                End If
            End If
        End If
        ' These list tokens are expanded here for every document, with no kind check. The list is
        ' fetched only when its token occurs, and the _DATUM variants pass True as the second
        ' argument.
        If strKomentar.Contains("<OTPREMNICE>") Then strKomentar = strKomentar.Replace("<OTPREMNICE>", kFakture.DajOtpremniceZaIspis(CInt(RowRacun("ID")), False, False))
        If strKomentar.Contains("<OTPREMNICE_DATUM>") Then strKomentar = strKomentar.Replace("<OTPREMNICE_DATUM>", kFakture.DajOtpremniceZaIspis(CInt(RowRacun("ID")), True, False))
        If strKomentar.Contains("<PONUDE>") Then strKomentar = strKomentar.Replace("<PONUDE>", kFakture.DajPonudeZaIspis(CInt(RowRacun("ID")), False, False))
        If strKomentar.Contains("<PONUDE_DATUM>") Then strKomentar = strKomentar.Replace("<PONUDE_DATUM>", kFakture.DajPonudeZaIspis(CInt(RowRacun("ID")), True, False))

        ' Any token not covered above, or skipped because a value was DBNull or the partner match
        ' was not unique, is returned as it appeared in the template.
        Return strKomentar
    End Function
End Class
