' Holds the program's shared global instances (logger, options, current language, document
' handlers, print templates) and helper functions that read them: currency conversion and
' suffixes, SQL IN lists and date literals, DataTable LIKE escaping, tax recapitulation, invoice
' number formatting, amounts in words and XML escaping. The globals are only declared here, so
' they must be assigned before the helpers that read bOpcijeTvrtka, bTrenutniJezik or kGlavna run.
' Option Compare Text makes = and Select Case string comparisons case-insensitive, while
' String.Replace calls stay case-sensitive.
Option Compare Text
Imports Baza.Tipovi
Imports Serilog
Imports System.Net
Imports System.Net.Sockets

Module Module1
    Public bLogger As ILogger
    ''' <summary>
    ''' Read by RekapitulacijaPorezi for tax rates and by KuneString for currency and subunit names.
    ''' </summary>
    Public kGlavna As Glavna
    Public kPonude As Ponude
    Public kUFakture As UFakture
    Public kDostavniceDobavljaca As DostavniceDobavljaca
    Public kFakture As Fakture
    Public kPovratniceDobavljacima As PovratDobavljaci
    Public kPovratKupci As PovratKupci
    Public kDostavnice As Otpremnice
    Public bZabiljeske As Zabiljeske
    ''' <summary>
    ''' Current language: supplies the column captions, number words, scale words and conjunction
    ''' used by DajNazivInoKolone, KuneString and RazbijBroj.
    ''' </summary>
    Public bTrenutniJezik As Jezici.TrenutniJezik
    Public bTecaj As Tecaj

    Public bPlaner As Planer
    Public kNarudzbenice As Narudzbenice

    Public bOpcijeLokalno As OpcijeLokalno
    Public bOpcijeOperater As OpcijeOperater
    ''' <summary>
    ''' Company options: the fixed euro rate, tax decimals and rounding mode, and the invoice
    ''' numbering scheme are read from here.
    ''' </summary>
    Public bOpcijeTvrtka As OpcijeTvrtka

    Public kFondoviPrometi As FondoviPrometi
    Public kBankeIzvodi As BankaIzvodi
    Public kInventure As Inventure
    Public kAvansRacun As AvansRacunBaza

    Public kFiskalizacija As Fiskalizacija
    Public bPredlosci As Jezici.Predlosci
    Public bPredlozakFaktura As PredlozakFaktura
    Public bPredlozakOtpremnica As PredlozakOtpremnica

    Public bPredlozakNarudzbenica As PredlozakNarudzbenica
    Public bPredlozakPonuda As PredlozakPonuda
    Public bLog As LogK
    '---------KOP---------------
    Public bTrenutniOperater As TrenutniOperater

    Public bServis As Servis
    Public bServisPrimke As ServisPrimke
    Public bServisOtpremnice As ServisOtpremnice
    Public bServisRadniNalog As ServisRadniNalog
    Public bServisPeriodicni As ServisPeriodicni
    Public bRadniNalog As RadniNalog

    ''' <summary>
    ''' Starts from the template's retail-print flag. Only when that flag is on and the system is
    ''' wholesale can the template's exclude-wholesale option turn it off, so a wholesale system
    ''' with that option set never prints in retail form.
    ''' </summary>
    Public Function MaloprodajaIsipisRacun(ByVal _Predlozak As PredlozakFaktura, ByVal sustav As Integer) As Boolean
        Dim ispisMaloprodaja As Boolean = _Predlozak.FakturaMaloprodajniNacin
        If ispisMaloprodaja And sustav = Enumi.iSustav.Veleprodaja Then
            'ispis veleprodaja nikad
            ispisMaloprodaja = Not _Predlozak.FakturaMaloprodajniNacinIskljuciVeleprodaja
        End If
        Return ispisMaloprodaja
    End Function
    ''' <summary>
    ''' Maps the five Croatian letters č, ć, ž, š and đ and their capitals to plain ASCII letters;
    ''' every other character, including other accented letters, passes through unchanged.
    ''' </summary>
    Public Function NeHr(ByVal strvrati As String) As String
        'makni HR znakove 
        strvrati = strvrati.Replace("č", "c")
        strvrati = strvrati.Replace("ž", "z")
        strvrati = strvrati.Replace("ć", "c")
        strvrati = strvrati.Replace("š", "s")
        strvrati = strvrati.Replace("đ", "d")
        strvrati = strvrati.Replace("Č", "C")
        strvrati = strvrati.Replace("Ž", "Z")
        strvrati = strvrati.Replace("Ć", "C")
        strvrati = strvrati.Replace("Š", "S")
        strvrati = strvrati.Replace("Đ", "D")
        Return strvrati
    End Function
    ''' <summary>
    ''' Fills the generator's payment entity and returns the barcode bitmap from Encode; makniHR
    ''' goes to the generator constructor. The IBAN is trimmed and its inner spaces removed. The
    ''' model gets an "HR" prefix unless it already starts with it in any case, so "01" becomes
    ''' "HR01" while "hr01" stays as given.
    ''' </summary>
    Public Function DajPDF417(ByVal AdresaPlatitelja As String, ByVal AdresaPrimatelja As String, ByVal IBANPrimatelja As String, ByVal IznosPlacanja As Decimal, ByVal Model As String, ByVal NazivPlatitelja As String, ByVal NazivPrimatelja As String, ByVal OpisPlacanja As String, ByVal PostaPlatitelja As String, ByVal PostaPrimatelja As String, ByVal PozivNaBroj As String, ByVal Valuta As String, ByVal makniHR As Boolean) As Drawing.Bitmap
        Dim pdfAPI As New PDFGenerator(makniHR)
        With pdfAPI.PDFInfoEntity
            .AdresaPlatitelja = AdresaPlatitelja
            .AdresaPrimatelja = AdresaPrimatelja
            .IBANPrimatelja = IBANPrimatelja.Trim().Replace(" ", "")
            .IznosPlacanja = IznosPlacanja
            .Model = IIf(Model.ToUpper.StartsWith("HR"), Model, "HR" & Model).ToString
            .NazivPlatitelja = NazivPlatitelja
            .NazivPrimatelja = NazivPrimatelja
            .OpisPlacanja = OpisPlacanja
            .PostaPlatitelja = PostaPlatitelja
            .PostaPrimatelja = PostaPrimatelja
            .PozivNaBroj = PozivNaBroj
            .Valuta = Valuta
        End With
        Return pdfAPI.Encode
    End Function
    ''' <summary>
    ''' Before 2023 the amount is divided by the company's fixed euro rate, and from 2023 on it is
    ''' multiplied; both results are rounded to 2 decimals away from zero. With a rate of 4, 10 in
    ''' 2022 gives 2.50 and 10 in 2023 gives 40.00. Any exception, such as unset options or a zero
    ''' rate, is swallowed and 0 is returned.
    ''' </summary>
    Public Function RacunajFiksniTecajEuro(ByVal inValue As Decimal, ByVal godinaRacun As Integer) As Decimal
        Dim vratiCijena As Decimal = Nothing
        Try
            If godinaRacun < 2023 Then
                'dijelimo na fiksni tecaj
                vratiCijena = Math.Round(inValue / bOpcijeTvrtka.EuroRujanOpcije.EuroTecaj, 2, MidpointRounding.AwayFromZero)
            Else
                'množimo s fiksni tecaj
                vratiCijena = Math.Round(inValue * bOpcijeTvrtka.EuroRujanOpcije.EuroTecaj, 2, MidpointRounding.AwayFromZero)
            End If
        Catch ex As Exception
            'puff
        End Try
        Return vratiCijena
    End Function
    ''' <summary>
    ''' Formats the number with the current culture, then appends the suffix from DatumValuta, so
    ''' the same value reads in kuna or euro depending on the document date.
    ''' </summary>
    Public Function FormatirajIznosValuta(ByVal inValue As Object, ByVal inDecimalPlaces As Integer, inDatum As Date) As String
        Return FormatNumber(inValue, inDecimalPlaces) & DatumValuta(inDatum)
    End Function
    ''' <summary>
    ''' Years before 2023 get " kn" and all later years get " €"; the leading space is part of the
    ''' suffix.
    ''' </summary>
    Public Function DatumValuta(ByVal inDatum As Date) As String
        Return IIf(inDatum.Year < 2023, " kn", " €").ToString
    End Function
    ''' <summary>
    ''' Turns Nothing, or a value whose text is empty, into DBNull.Value for storing as a database
    ''' null. Whitespace-only text and every other value are returned as given.
    ''' </summary>
    Public Function IsStringDbNullOrEmptyString(ByVal inObjekt As Object) As Object
        If inObjekt Is Nothing OrElse String.IsNullOrEmpty(inObjekt.ToString) Then
            Return DBNull.Value
        End If
        Return inObjekt
    End Function
    ''' <summary>
    ''' Known grid column names map to captions in the current language. Option Compare Text makes
    ''' the match case-insensitive, so "sifra" also matches. Any other column keeps its display
    ''' name.
    ''' </summary>
    Public Function DajNazivInoKolone(clmName As String, clmDisplayName As String) As String
        Select Case clmName
            Case "Sifra"
                Return bTrenutniJezik.Sifra
            Case "Naziv"
                Return bTrenutniJezik.NazivArtikla
            Case "RedniBroj"
                Return bTrenutniJezik.Rbr
            Case "KataloskiBroj"
                Return bTrenutniJezik.KataloskiBroj
            Case "Mjera"
                Return bTrenutniJezik.MjernaJedinica
            Case "Kolicina"
                Return bTrenutniJezik.Kolicina
            Case "Cijena"
                Return bTrenutniJezik.Cijena
            Case "Rabat"
                Return bTrenutniJezik.RabatIznos
            Case "RabatPosto"
                Return bTrenutniJezik.RabatPosto
            Case "CijenaRabat"
                Return bTrenutniJezik.CijenaMinusRabat
            Case "PopustPosto"
                Return bTrenutniJezik.PopustPosto
            Case "Popust"
                Return bTrenutniJezik.PopustIznos
            Case "PoreznaStopa"
                Return bTrenutniJezik.PorezKolona
            Case "Iznos"
                Return bTrenutniJezik.Iznos
            Case "NabavnaCijena"
                Return bTrenutniJezik.NabavnaCijena
            Case "PorezIznos"
                Return bTrenutniJezik.PorezIznosKolona
            Case "PorezPlusIznos"
                Return bTrenutniJezik.PorezPlusIznosKolona
            Case Else
                Return clmDisplayName
        End Select
    End Function
    ''' <summary>
    ''' Joins the integers into a parenthesised list for a SQL IN clause, e.g. {3, 5, 8} gives
    ''' "(3,5,8)"; an empty array gives "()".
    ''' </summary>
    Public Function DajIndexiSqlIn(ByVal m_indexi() As Integer) As String
        Return "(" & String.Join(",", m_indexi) & ")"
    End Function
    Public Function PripremiLike(ByVal tekst As String) As String
        ' For a DataTable LIKE literal: *, %, [ and ] go in brackets to match literally, and a single
        ' quote is doubled.
        Dim sb As New System.Text.StringBuilder()
        ' For example, 50% [x] becomes 50[%] [[]x[]] and O'Neil becomes O''Neil; every other
        ' character is copied as it is.
        For Each c As Char In tekst
            If c = "*"c OrElse c = "%"c OrElse c = "["c OrElse c = "]"c Then
                sb.Append("[").Append(c).Append("]")
            ElseIf c = "'"c Then
                sb.Append("''")
            Else
                sb.Append(c)
            End If
        Next
        Return sb.ToString()
    End Function
    ''' <summary>
    ''' Builds "(v1,v2,...)" from the named column of each row using ToString and no quoting, so it
    ''' suits numeric ids. The flag keeps a comma from preceding the first value, and an empty row
    ''' array gives "()".
    ''' </summary>
    Public Function DajDataRowsSqlIn(ByVal redovi() As DataRow, ByVal naziv_id_kolona As String) As String
        Dim Povrat As String = "("
        Dim prviProsao As Boolean = False
        For i = 0 To redovi.Length - 1
            If prviProsao Then
                Povrat &= "," & redovi(i)(naziv_id_kolona).ToString
            Else
                Povrat &= redovi(i)(naziv_id_kolona).ToString
                prviProsao = True
            End If
        Next
        Povrat &= ")"
        Return Povrat
    End Function
    ''' <summary>
    ''' Rebuilds the tax summary table from the article rows and returns the total tax. Articles are
    ''' grouped by their TBP tax id, and each IznosMinusPopust, rounded to 2 places, is added to the
    ''' group's Osnovica. Each group's tax is then Osnovica/100*Stopa, written to Iznos. Tax is
    ''' rounded per rate, not per line: bases 100.00 and 40.00 at 25% give one row with Osnovica
    ''' 140.00 and Iznos 35.00.
    ''' </summary>
    Public Function RekapitulacijaPorezi(ByVal m_TablicaPorezi As DataTable, ByVal m_TablicaArtikli As DataTable) As Decimal
        'POREZI
        m_TablicaPorezi.Rows.Clear()
        Dim StopaPDV As Decimal
        Dim Osnovica As Decimal
        Dim RedList() As DataRow
        Dim red As DataRow
        Dim lastporez As Decimal = 0

        For ix As Integer = 0 To m_TablicaArtikli.Rows.Count - 1
            'aj dodaj porez
            If m_TablicaArtikli.Rows(ix).Item("TBP").ToString.Length > 0 Then
                'ako postoji već porez, provjeri postoji li već ovaj
                StopaPDV = kGlavna.DajPorezStopa(CInt(m_TablicaArtikli.Rows(ix).Item("TBP")))
                ' Math.Round without a mode rounds halves to even, so 2.345 gives 2.34, unlike the
                ' away-from-zero rounding in RacunajFiksniTecajEuro.
                Osnovica = Math.Round(CDec(m_TablicaArtikli.Rows(ix).Item("IznosMinusPopust")), 2)
                'tu je back u backu jer može imati više temeljnica sa istom stopom

                RedList = m_TablicaPorezi.Select("IDPorez =" + m_TablicaArtikli.Rows(ix).Item("TBP").ToString)
                If RedList.Length = 1 Then
                    'jesam ga našao barem jednom
                    RedList(0).Item("Osnovica") = CDec(RedList(0).Item("Osnovica")) + Osnovica
                Else
                    'nisam našao - dodaj ga
                    red = m_TablicaPorezi.NewRow
                    red.Item("IDPorez") = m_TablicaArtikli.Rows(ix).Item("TBP")
                    red.Item("Stopa") = StopaPDV
                    red.Item("Osnovica") = Osnovica
                    m_TablicaPorezi.Rows.Add(red)
                End If
            End If
        Next
        'nakon svega izmjeniPoreznaStopa
        Dim ukupno_iznosi_osnovica_PDV As Decimal = Decimal.Zero
        For pr As Integer = 0 To m_TablicaPorezi.Rows.Count - 1
            'dodaj pdv program
            StopaPDV = CDec(m_TablicaPorezi.Rows(pr).Item("Stopa"))
            Osnovica = CDec(m_TablicaPorezi.Rows(pr).Item("Osnovica"))
            ' Rounding uses the company's invoice decimal count and midpoint mode, so the stored
            ' tax follows the invoice settings.
            lastporez = Math.Round((Osnovica / 100 * StopaPDV), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

            m_TablicaPorezi.Rows(pr).Item("Iznos") = lastporez
            'kraj pdv
            'nakon porezne stope dodaj i iznose
            ukupno_iznosi_osnovica_PDV = ukupno_iznosi_osnovica_PDV + lastporez
        Next
        Return ukupno_iznosi_osnovica_PDV
    End Function
    ''' <summary>
    ''' Formats a document number for display. Only document type R follows the company's numbering
    ''' option; every other type uses the padded number, a slash and the four-digit year. Format
    ''' "00#" pads to at least three digits, so 7 gives "007" and 1234 stays "1234". If the option
    ''' matches none of the three cases, the result stays an empty string.
    ''' </summary>
    Public Function DajBrojRacuna(DokumentVrsta As Integer, DokumentBroj As Integer, DokumentDatum As Date, DokumentDodatno As String) As String
        Dim vratifakturu As String = String.Empty
        If DokumentVrsta = TipFakture.R Then
            Select Case bOpcijeTvrtka.NumeriranjeRacuna
                Case NumColNum.Broj_Godina
                    vratifakturu = Format(DokumentBroj, "00#") & "/" & Format(DokumentDatum, "yyyy")
                Case NumColNum.Godina_Mjesec_Broj
                    ' There is no separator between the month and the number: number 7 in March
                    ' gives the four-digit year, "-", "03" and then "007".
                    vratifakturu = Format(DokumentDatum, "yyyy") & "-" & Format(DokumentDatum, "MM") & Format(DokumentBroj, "00#")
                Case NumColNum.CustomString
                    If bOpcijeTvrtka.NumeriranjeCustomString.Length > 0 Then
                        Dim numeriranjeInfo As String = bOpcijeTvrtka.NumeriranjeCustomString
                        ' Placeholders are replaced case-sensitively by String.Replace, whatever
                        ' Option Compare says. Each token includes its angle brackets, so "<G>"
                        ' cannot match inside "<GG>" and the order does not matter. MMM, MMMM, ddd
                        ' and dddd give month and day names in the current culture.
                        numeriranjeInfo = numeriranjeInfo.Replace("<G>", Format(DokumentDatum, "%y"))
                        numeriranjeInfo = numeriranjeInfo.Replace("<GG>", Format(DokumentDatum, "yy"))
                        numeriranjeInfo = numeriranjeInfo.Replace("<GGG>", Format(DokumentDatum, "yyy"))
                        numeriranjeInfo = numeriranjeInfo.Replace("<GGGG>", Format(DokumentDatum, "yyyy"))
                        numeriranjeInfo = numeriranjeInfo.Replace("<M>", Format(DokumentDatum, "%M"))
                        numeriranjeInfo = numeriranjeInfo.Replace("<MM>", Format(DokumentDatum, "MM"))
                        numeriranjeInfo = numeriranjeInfo.Replace("<MMM>", Format(DokumentDatum, "MMM"))
                        numeriranjeInfo = numeriranjeInfo.Replace("<MMMM>", Format(DokumentDatum, "MMMM"))
                        numeriranjeInfo = numeriranjeInfo.Replace("<D>", Format(DokumentDatum, "%d"))
                        numeriranjeInfo = numeriranjeInfo.Replace("<DD>", Format(DokumentDatum, "dd"))
                        numeriranjeInfo = numeriranjeInfo.Replace("<DDD>", Format(DokumentDatum, "ddd"))
                        numeriranjeInfo = numeriranjeInfo.Replace("<DDDD>", Format(DokumentDatum, "dddd"))
                        ' "<B>" gives the bare number with no padding.
                        numeriranjeInfo = numeriranjeInfo.Replace("<B>", DokumentBroj.ToString)
                        'custom numeriranje
                        For InfoNumeriranjeBroj As Integer = 1 To numeriranjeInfo.Length - 1
                            Dim trazi As String = "<"
                            For i As Integer = 0 To InfoNumeriranjeBroj
                                trazi &= "B"
                            Next
                            trazi &= ">"

                            Dim dodaj As String = String.Empty
                            For i As Integer = 0 To InfoNumeriranjeBroj - 1
                                dodaj &= "0"
                            Next
                            dodaj &= "#"
                            numeriranjeInfo = numeriranjeInfo.Replace(trazi, Format(DokumentBroj, dodaj))
                        Next
                        ' "<DODATNO>" is replaced with the extra document text passed in.
                        If Not IsDBNull(DokumentDodatno) Then
                            numeriranjeInfo = numeriranjeInfo.Replace("<DODATNO>", DokumentDodatno.ToString)
                        End If
                        vratifakturu = numeriranjeInfo
                    Else
                        'error ipak daj po Meniju
                        vratifakturu = Format(DokumentBroj, "00#") & "/" & Format(DokumentDatum, "yyyy")
                    End If
            End Select
        Else
            'za predračune ostaj po meniju - bu je po meniju 00#
            vratifakturu = Format(DokumentBroj, "00#") & "/" & Format(DokumentDatum, "yyyy")
        End If
        Return vratifakturu
    End Function
    ''' <summary>
    ''' Returns a date as a literal to embed in a query or expression. By default it is yyyy-MM-dd
    ''' HH:mm:ss in single quotes; with OLE it is MM/dd/yyyy between # signs; with sat False the
    ''' time is left out. The separators are quoted in the format strings, so they stay "-", ":" and
    ''' "/" whatever the current culture's separators are.
    ''' </summary>
    Public Function Vratidatum(ByVal datum As DateTime, Optional ByVal sat As Boolean = True, Optional ByVal OLE As Boolean = False) As String
        Dim Povrat As String
        Dim StrDatum As String
        If OLE = False Then
            If sat = True Then
                StrDatum = "yyyy'-'MM'-'dd HH':'mm':'ss"
            Else
                StrDatum = "yyyy'-'MM'-'dd"
            End If
        Else
            If sat = True Then
                StrDatum = "MM'/'dd'/'yyyy HH':'mm':'ss"
            Else
                StrDatum = "MM'/'dd'/'yyyy"
            End If
        End If
        If OLE Then
            Povrat = "#" & Format(datum, StrDatum) & "#"
        Else
            Povrat = "'" & Format(datum, StrDatum) & "'"
        End If
        Return Povrat
    End Function

    ''' <summary>
    ''' Spells an amount in words with currency and subunit names. The absolute value is formatted
    ''' with two decimals and split on the culture's group separator, and the magnitude decides how
    ''' many groups there are. The last group holds the whole units and the two decimals. With "."
    ''' and ",": 1234567.89 gives "1", "234" and "567,89", so milion 1, tisuca 234, kuna 567 and
    ''' nula 89. A negative input gets "minus " in front.
    ''' </summary>
    Public Function KuneString(ByVal Vrijednost As Decimal, IDValuta As Integer) As String

        Dim strVrati$ = String.Empty

        'mora biti decimal
        Dim minus As Boolean

        If Vrijednost < 0 Then
            minus = True
            Vrijednost = Math.Abs(Vrijednost)
        End If

        Dim strIznos = FormatNumber(Vrijednost, 2)

        Dim NumberGroupSeparator = Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberGroupSeparator
        Dim NumberDecimalSeparator = Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator


        Dim miljarda, milion, tisuca, kuna, nula As Integer
        Dim strData() As String = strIznos.Split(NumberGroupSeparator)
        Select Case Vrijednost
            Case Is >= 1000000000
                miljarda = CInt(strData(0))
                milion = CInt(strData(1))
                tisuca = CInt(strData(2))
                If strData(3).Contains(NumberDecimalSeparator) Then
                    nula = CInt(strData(3).Split(NumberDecimalSeparator)(1))
                    ' Removing the separator together with the fraction leaves the whole-unit
                    ' digits, e.g. "567,89" becomes "567".
                    kuna = CInt(strData(3).Replace(NumberDecimalSeparator & strData(3).Split(NumberDecimalSeparator)(1), String.Empty))
                Else
                    kuna = CInt(strData(3))
                    nula = 0
                End If
                strVrati = RazbijBroj(miljarda, 0) & RazbijBroj(milion, 1) & RazbijBroj(tisuca, 2)
                strVrati &= RazbijBroj(kuna, 3)
            Case Is >= 1000000
                milion = CInt(strData(0))
                tisuca = CInt(strData(1))
                If strData(2).Contains(NumberDecimalSeparator) Then
                    nula = CInt(strData(2).Split(NumberDecimalSeparator)(1))
                    kuna = CInt(strData(2).Replace(NumberDecimalSeparator & strData(2).Split(NumberDecimalSeparator)(1), String.Empty))
                Else
                    nula = 0
                    kuna = CInt(strData(2))
                End If
                strVrati = RazbijBroj(milion, 1) & RazbijBroj(tisuca, 2) & RazbijBroj(kuna, 3)

            Case Is >= 1000
                tisuca = CInt(strData(0))
                If strData(1).Contains(NumberDecimalSeparator) Then
                    nula = CInt(strData(1).Split(NumberDecimalSeparator)(1))
                    kuna = CInt(strData(1).Replace(NumberDecimalSeparator & strData(1).Split(NumberDecimalSeparator)(1), String.Empty))
                Else
                    nula = 0
                    kuna = CInt(strData(1))
                End If
                strVrati = RazbijBroj(tisuca, 2) & RazbijBroj(kuna, 3)
            Case Is < 1000
                kuna = CInt(strData(0))
                If strData(0).Contains(NumberDecimalSeparator) Then
                    nula = CInt(strData(0).Split(NumberDecimalSeparator)(1))
                    kuna = CInt(strData(0).Replace(NumberDecimalSeparator & strData(0).Split(NumberDecimalSeparator)(1), String.Empty))
                Else
                    nula = 0
                End If
                strVrati = RazbijBroj(kuna, 3)
        End Select

        'dodaj kune na kraj
        If CInt(Vrijednost) > 0 Then
            Select Case Vrijednost
                Case Is < 21
                    Select Case kuna
                        Case 2, 3, 4
                            strVrati &= " " & kGlavna.DajNazivIspisValuta(IDValuta, True)
                        Case Else
                            strVrati &= " " & kGlavna.DajNazivIspisValuta(IDValuta, False)
                    End Select
                Case Else
                    Dim Zadnji As Integer = CInt(kuna.ToString.Substring(kuna.ToString.Length - 1, 1))
                    Select Case Zadnji
                        Case 2, 3, 4
                            strVrati &= " " & kGlavna.DajNazivIspisValuta(IDValuta, True)
                        Case Else
                            strVrati &= " " & kGlavna.DajNazivIspisValuta(IDValuta, False)
                    End Select
            End Select
        End If
        ' Subunits are worded only when the fraction is nonzero. The conjunction is added only
        ' when whole units were worded. The subunit name form follows 2, 3 and 4 below 9, or the
        ' last digit from 9 up, so 50 takes the False form and 23 the True form.
        If nula > 0 Then
            'dodaj lipe 
            If CInt(Vrijednost) > 0 Then
                strVrati = strVrati & " " & bTrenutniJezik.Veznik & " "
            End If
            strVrati &= RazbijBroj(nula, 3)
            If nula < 9 Then
                Select Case nula
                    Case 2, 3, 4
                        strVrati &= " " & kGlavna.DajPodNazivIspisValuta(IDValuta, True)
                    Case Else
                        strVrati &= " " & kGlavna.DajPodNazivIspisValuta(IDValuta, False)

                End Select
            Else
                '2, 3, 4'22,23,24
                Dim Zadnji As Integer = CInt(nula.ToString.Substring(nula.ToString.Length - 1, 1))
                Select Case Zadnji
                    Case 2, 3, 4
                        strVrati &= " " & kGlavna.DajPodNazivIspisValuta(IDValuta, True)
                    Case Else
                        strVrati &= " " & kGlavna.DajPodNazivIspisValuta(IDValuta, False)

                End Select
            End If

        End If

        If minus = True Then
            strVrati = "minus " & strVrati
        End If

        Return strVrati

    End Function

    ''' <summary>
    ''' Words a group of 0 to 999 through the language's DajStringBroj, then adds the scale word for
    ''' that group. Leading parts use form 3, and only the final part uses the caller's koji. For
    ''' 347 that is the words for 300, 40 and 7. For 315 it is 300 and 15, since values up to 20 are
    ''' worded whole. 47 gives 40 and 7.
    ''' </summary>
    Private Function RazbijBroj(ByVal broj As Integer, ByVal koji As Integer) As String
        Dim strBroj As String = broj.ToString

        If broj > 99 And strBroj.Length = 3 Then
            Dim st As Integer = CInt(strBroj.Substring(0, 1)) * 100
            Dim nd As Integer = broj - st

            ' Remainders above 20 are split into tens and units: for 347, nd 47 and rd 7 leave nd
            ' 40.
            If nd > 20 Then
                Dim rd As Integer = strBroj.Substring(2, 1)
                'Second digit larger than 20, do some division
                nd -= rd
                strBroj = bTrenutniJezik.DajStringBroj(st, 3) & bTrenutniJezik.DajStringBroj(nd, 3) _
                          & bTrenutniJezik.DajStringBroj(rd, koji)
            Else
                strBroj = bTrenutniJezik.DajStringBroj(st, 3) & bTrenutniJezik.DajStringBroj(nd, koji)
            End If

        ElseIf broj > 20 Then
            Dim rd As Integer = broj.ToString.Substring(1, 1)
            Dim st As Integer = CInt(broj.ToString.Substring(0, 1)) * 10
            strBroj = bTrenutniJezik.DajStringBroj(st, 3) & bTrenutniJezik.DajStringBroj(rd, koji)
        Else
            'No need for division
            strBroj = bTrenutniJezik.DajStringBroj(broj, koji)
        End If

        'Add extra words
        If broj > 0 Then
            Select Case koji
                Case 0
                    Select Case broj

                        ' Only counts of 2, 3 and 4 take MilijardaM.
                        Case 2, 3, 4
                            strBroj &= " " & bTrenutniJezik.MilijardaM & " "
                        Case Else
                            strBroj &= " " & bTrenutniJezik.Milijarda & " "
                    End Select
                Case 1
                    Select Case broj
                        ' Only exactly one million uses Milion; every other count uses MilionM.
                        Case 1

                            strBroj &= " " & bTrenutniJezik.Milion & " "
                        Case Else
                            strBroj &= " " & bTrenutniJezik.MilionM & " "
                    End Select

                Case 2
                    ' Thousands from 12 to 14 take Tisuca even though their last digit is 2, 3 or
                    ' 4. Otherwise a last digit of 2, 3 or 4 selects TisucaM, so 23 gives TisucaM
                    ' and 13 gives Tisuca.
                    If broj > 11 And broj < 15 Then
                        strBroj &= " " & bTrenutniJezik.Tisuca & " "
                    Else
                        Dim Zadnji As Integer = CInt(broj.ToString.Substring(broj.ToString.Length - 1, 1))
                        Select Case Zadnji
                            Case 2, 3, 4
                                strBroj &= " " & bTrenutniJezik.TisucaM & " "
                            Case Else
                                strBroj &= " " & bTrenutniJezik.Tisuca & " "

                        End Select

                    End If
            End Select
        End If
        Return strBroj
    End Function

    ''' <summary>
    ''' Escapes &amp;, &lt;, &gt; and the double quote for XML text or double-quoted attributes.
    ''' &amp; goes first so the entities added afterwards are not escaped again. Nothing gives an
    ''' empty string.
    ''' </summary>
    Public Function FormatXml(ByVal nesto As String) As String
        If nesto IsNot Nothing Then
            Return nesto.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "&quot;")
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Resolves this machine's host name and returns the last IPv4 address in the list, since each
    ''' match overwrites the previous one. An empty string means none was found.
    ''' </summary>
    Public Function GetIPv4Address() As String
        Dim IP4Address As String = String.Empty
        For Each IPA As IPAddress In Dns.GetHostEntry(Dns.GetHostName).AddressList
            If IPA.AddressFamily = AddressFamily.InterNetwork Then
                IP4Address = IPA.ToString
            End If
        Next
        Return IP4Address
    End Function


End Module
