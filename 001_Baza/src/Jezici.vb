Option Compare Text

Imports System.Collections.Generic

Namespace Global.Jezici

    ''' <summary>
    ''' The language that documents are printed in: the column captions and labels, and the words that
    ''' KuneString spells amounts with. The base language is Croatian and its texts stand here. Another
    ''' language is read from the languages database (ConnectionStringJezici): table Jezici (ID, Naziv,
    ''' Osnovni) names the languages, table JeziciTekst (IDJezik, Naziv, Tekst) holds a text for a
    ''' caption named as the property here; a caption the language leaves out keeps the Croatian text.
    ''' </summary>
    Public Class TrenutniJezik

        ''' <summary>
        ''' The Croatian texts, keyed by the name each property below passes to Tekst. UcitajJezik
        ''' copies them into _Tekstovi before it reads a language, so a caption that the language
        ''' lacks keeps its Croatian wording. The comparer, not Option Compare Text, is what makes
        ''' the keys case-insensitive.
        ''' </summary>
        Private ReadOnly _Osnovni As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"Sifra", "Šifra"}, {"NazivArtikla", "Naziv"}, {"Rbr", "Rbr."}, {"KataloskiBroj", "Kataloški broj"},
            {"MjernaJedinica", "JM"}, {"Kolicina", "Količina"}, {"Cijena", "Cijena"}, {"RabatIznos", "Rabat"},
            {"RabatPosto", "Rabat %"}, {"CijenaMinusRabat", "Cijena s rabatom"}, {"PopustPosto", "Popust %"},
            {"PopustIznos", "Popust"}, {"PorezKolona", "PDV %"}, {"Iznos", "Iznos"}, {"NabavnaCijena", "Nabavna cijena"},
            {"PorezIznosKolona", "Iznos PDV-a"}, {"PorezPlusIznosKolona", "Iznos s PDV-om"},
            {"BrojPonude", "Ponuda broj: "}, {"BrojRacuna", "Račun broj: "}, {"DatumIsporuke", "Datum isporuke: "},
            {"DevizniRacun", "Devizni račun: "}, {"DokumentUkupno", "UKUPNO"}, {"FaktureIzradioTekst", "Račun izradio: "},
            {"PonudeIzradioTekst", "Ponudu izradio: "}, {"IBAN_TEXT", "IBAN: "}, {"OIB_TEXT", "OIB: "}, {"MB", "MB: "},
            {"PDV_ID", "PDV ID: "}, {"SWIFT_TEXT", "SWIFT: "}, {"TECAJ_TEXT", "Tečaj: "}, {"VALUTA_TEXT", "Valuta: "},
            {"ValutaPlacanja", "Valuta plaćanja: "}, {"ZiroRacun", "Žiro račun: "}, {"PozivNaBroj", "Poziv na broj: "},
            {"NacinPlacanja", "Način plaćanja: "}, {"IznosIznos", "Iznos"}, {"IznosUkupno", "Ukupno"},
            {"PopustUkupno", "Popust"}, {"PorezUkupno", "PDV"}, {"RabatUkupno", "Rabat"}, {"Stranica", "Stranica"},
            {"RobuPredao", "Robu predao"}, {"RobuPreuzeo", "Robu preuzeo"},
            {"Global_KupovnaCijena", "Kupovna cijena"}, {"Global_KupovnaUkupno", "Kupovna vrijednost"},
            {"Global_Ovisni", "Ovisni troškovi"}, {"Global_Porez", "Porez"}, {"Global_PoreznaStopa", "Porezna stopa"},
            {"Global_ProdajnaVrijednostMalo", "Prodajna vrijednost"}, {"Global_Sveukupno", "Sveukupno"},
            {"Milijarda", "milijardi"}, {"MilijardaM", "milijarde"}, {"Milion", "milijun"}, {"MilionM", "milijuna"},
            {"Tisuca", "tisuća"}, {"TisucaM", "tisuće"}, {"Veznik", "i"}}

        ''' <summary>
        ''' The texts in use, which each UcitajJezik fills again from scratch. Because its keys also
        ''' ignore case, a database row named "sifra" replaces "Sifra". A Naziv that is not in
        ''' _Osnovni is still stored, but no property reads it.
        ''' </summary>
        Private ReadOnly _Tekstovi As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>The language loaded now; DajIDJezikOsnovni's ID while the base language is loaded.</summary>
        Public ReadOnly Property IDJezik As Integer

        ''' <summary>
        ''' Loading runs while the object is built, through DajIDJezikOsnovni and then UcitajJezik,
        ''' which is two connections to the languages database. Both catch their errors, so a
        ''' missing or unreadable database still leaves a usable object with the Croatian texts and
        ''' IDJezik 0.
        ''' </summary>
        Public Sub New()
            UcitajOsnovni()
        End Sub

        ''' <summary>
        ''' The ID of the base language: the language marked Osnovni in the languages database, 0 where
        ''' none is marked or the database can't be read.
        ''' </summary>
        Public Function DajIDJezikOsnovni() As Integer
            ' Any failure, such as a missing file or table, or a null Baza.bOpcijeLokalno, is
            ' caught here, and the function returns 0.
            Try
                Using cn As New SQLite.SQLiteConnection(Baza.bOpcijeLokalno.ConnectionStringJezici)
                    cn.Open()
                    ' Osnovni must equal 1 exactly; if several languages are marked, the one with
                    ' the lowest ID wins.
                    Using cmd As New SQLite.SQLiteCommand("SELECT ID FROM Jezici WHERE Osnovni = 1 ORDER BY ID LIMIT 1", cn)
                        Dim id As Object = cmd.ExecuteScalar()
                        ' ExecuteScalar gives Nothing when no row matches and DBNull when ID is
                        ' NULL. Both fall through to the 0 below. CInt converts the 64-bit integer
                        ' that SQLite returns.
                        If id IsNot Nothing AndAlso Not IsDBNull(id) Then Return CInt(id)
                    End Using
                End Using
            Catch ex As Exception
                ' The failure is logged only when a logger has been set; otherwise it passes
                ' silently.
                If Baza.bLogger IsNot Nothing Then Baza.bLogger.Warning(ex, "Jezici: osnovni jezik")
            End Try
            ' 0 means both "none marked" and "unreadable". UcitajJezik(0) then just loads any
            ' JeziciTekst rows that carry IDJezik 0.
            Return 0
        End Function

        ''' <summary>
        ''' Each call re-reads the base language's ID, so a change to the Osnovni mark in the
        ''' database takes effect on the next call.
        ''' </summary>
        Public Sub UcitajOsnovni()
            UcitajJezik(DajIDJezikOsnovni())
        End Sub

        ''' <summary>
        ''' Loads a language's texts over the Croatian ones. An ID the database doesn't hold, or a
        ''' database that can't be read, leaves the Croatian texts.
        ''' </summary>
        Public Sub UcitajJezik(ByVal inIDJezik As Integer)
            ' Resetting to Croatian first means no text from the previously loaded language
            ' survives a switch.
            _Tekstovi.Clear()
            For Each par In _Osnovni
                _Tekstovi(par.Key) = par.Value
            Next
            ' IDJezik is set before the read, so it names the requested language even when the
            ' read fails and only Croatian texts remain.
            _IDJezik = inIDJezik
            Try
                Using cn As New SQLite.SQLiteConnection(Baza.bOpcijeLokalno.ConnectionStringJezici)
                    cn.Open()
                    ' Every caption row for the language is read; rows for captions this class has
                    ' no property for do no harm.
                    Using cmd As New SQLite.SQLiteCommand("SELECT Naziv, Tekst FROM JeziciTekst WHERE IDJezik = @IDJezik", cn)
                        cmd.Parameters.AddWithValue("@IDJezik", inIDJezik)
                        Using citac = cmd.ExecuteReader()
                            Do While citac.Read
                                ' A NULL Tekst is skipped and keeps the Croatian text, while an
                                ' empty string does replace it. A NULL Naziv makes GetString
                                ' throw: the Catch ends the loop, and the rows read before it stay
                                ' applied.
                                If Not citac.IsDBNull(1) Then _Tekstovi(citac.GetString(0)) = citac.GetString(1)
                            Loop
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                ' The language ID fills the {IDJezik} placeholder of the structured log message.
                If Baza.bLogger IsNot Nothing Then Baza.bLogger.Warning(ex, "Jezici: jezik {IDJezik}", inIDJezik)
            End Try
        End Sub

        ''' <summary>
        ''' After any UcitajJezik, _Tekstovi holds every _Osnovni key, so the lookup normally
        ''' succeeds. A name found in neither dictionary throws KeyNotFoundException from _Osnovni.
        ''' </summary>
        Private Function Tekst(ByVal naziv As String) As String
            Dim vrati As String = Nothing
            If _Tekstovi.TryGetValue(naziv, vrati) Then Return vrati
            Return _Osnovni(naziv)
        End Function

        ''' <summary>
        ''' Indexed directly by the number from 0 to 20. Index 0 is empty, so a zero adds no word to
        ''' the spelled amount.
        ''' </summary>
        Private Shared ReadOnly Jedinice() As String = {"", "jedan", "dva", "tri", "četiri", "pet", "šest", "sedam", "osam", "devet", "deset",
            "jedanaest", "dvanaest", "trinaest", "četrnaest", "petnaest", "šesnaest", "sedamnaest", "osamnaest", "devetnaest", "dvadeset"}
        ''' <summary>
        ''' Indexed by the tens digit, so 40 to 49 all give "četrdeset"; the units come from a
        ''' separate call.
        ''' </summary>
        Private Shared ReadOnly Desetice() As String = {"", "deset", "dvadeset", "trideset", "četrdeset", "pedeset", "šezdeset", "sedamdeset", "osamdeset", "devedeset"}
        ''' <summary>
        ''' Indexed by the hundreds digit, from 1 to 9.
        ''' </summary>
        Private Shared ReadOnly Stotice() As String = {"", "sto", "dvjesto", "tristo", "četiristo", "petsto", "šesto", "sedamsto", "osamsto", "devetsto"}

        ''' <summary>
        ''' One number as a word, as KuneString joins them: 0 to 20, a whole ten or a whole hundred.
        ''' koji is the group the word ends (0 billions, 1 millions, 2 thousands, 3 units): one and two
        ''' take the feminine form before milijarda and tisuća. 0 gives an empty string.
        ''' </summary>
        Public Function DajStringBroj(ByVal broj As Integer, ByVal koji As Integer) As String
            ' Only the hundreds digit counts, so 345 gives "tristo"; the caller then passes 45
            ' (giving "četrdeset") and 5 (giving "pet"). broj must stay from 0 to 999: 1000
            ' indexes Stotice(10) and a negative number indexes Jedinice(-1), and both throw
            ' IndexOutOfRangeException.
            If broj >= 100 Then Return Stotice(broj \ 100)
            ' Strictly above 20, so 20 itself is still taken from Jedinice as "dvadeset".
            If broj > 20 Then Return Desetice(broj \ 10)
            ' For example, 2 with koji 2 gives "dvije" (as in "dvije tisuće"), while 2 with koji 1
            ' gives "dva" (as in "dva milijuna").
            If koji = 0 OrElse koji = 2 Then
                If broj = 1 Then Return "jedna"
                If broj = 2 Then Return "dvije"
            End If
            ' Reached only for 0 to 20, apart from the feminine cases above.
            Return Jedinice(broj)
        End Function

        ''' <summary>
        ''' Each caption property reads Tekst with its own name. A new caption needs both a property
        ''' here and a key in _Osnovni; otherwise Tekst throws.
        ''' </summary>
        Public ReadOnly Property Sifra As String
            Get
                Return Tekst("Sifra")
            End Get
        End Property
        Public ReadOnly Property NazivArtikla As String
            Get
                Return Tekst("NazivArtikla")
            End Get
        End Property
        Public ReadOnly Property Rbr As String
            Get
                Return Tekst("Rbr")
            End Get
        End Property
        Public ReadOnly Property KataloskiBroj As String
            Get
                Return Tekst("KataloskiBroj")
            End Get
        End Property
        Public ReadOnly Property MjernaJedinica As String
            Get
                Return Tekst("MjernaJedinica")
            End Get
        End Property
        Public ReadOnly Property Kolicina As String
            Get
                Return Tekst("Kolicina")
            End Get
        End Property
        Public ReadOnly Property Cijena As String
            Get
                Return Tekst("Cijena")
            End Get
        End Property
        Public ReadOnly Property RabatIznos As String
            Get
                Return Tekst("RabatIznos")
            End Get
        End Property
        Public ReadOnly Property RabatPosto As String
            Get
                Return Tekst("RabatPosto")
            End Get
        End Property
        Public ReadOnly Property CijenaMinusRabat As String
            Get
                Return Tekst("CijenaMinusRabat")
            End Get
        End Property
        Public ReadOnly Property PopustPosto As String
            Get
                Return Tekst("PopustPosto")
            End Get
        End Property
        Public ReadOnly Property PopustIznos As String
            Get
                Return Tekst("PopustIznos")
            End Get
        End Property
        Public ReadOnly Property PorezKolona As String
            Get
                Return Tekst("PorezKolona")
            End Get
        End Property
        Public ReadOnly Property Iznos As String
            Get
                Return Tekst("Iznos")
            End Get
        End Property
        Public ReadOnly Property NabavnaCijena As String
            Get
                Return Tekst("NabavnaCijena")
            End Get
        End Property
        Public ReadOnly Property PorezIznosKolona As String
            Get
                Return Tekst("PorezIznosKolona")
            End Get
        End Property
        Public ReadOnly Property PorezPlusIznosKolona As String
            Get
                Return Tekst("PorezPlusIznosKolona")
            End Get
        End Property
        ''' <summary>
        ''' The document labels such as this one keep their trailing ": " in the text itself, so a
        ''' translation has to include the separator too.
        ''' </summary>
        Public ReadOnly Property BrojPonude As String
            Get
                Return Tekst("BrojPonude")
            End Get
        End Property
        Public ReadOnly Property BrojRacuna As String
            Get
                Return Tekst("BrojRacuna")
            End Get
        End Property
        Public ReadOnly Property DatumIsporuke As String
            Get
                Return Tekst("DatumIsporuke")
            End Get
        End Property
        Public ReadOnly Property DevizniRacun As String
            Get
                Return Tekst("DevizniRacun")
            End Get
        End Property
        Public ReadOnly Property DokumentUkupno As String
            Get
                Return Tekst("DokumentUkupno")
            End Get
        End Property
        Public ReadOnly Property FaktureIzradioTekst As String
            Get
                Return Tekst("FaktureIzradioTekst")
            End Get
        End Property
        Public ReadOnly Property PonudeIzradioTekst As String
            Get
                Return Tekst("PonudeIzradioTekst")
            End Get
        End Property
        ''' <summary>
        ''' The texts of the *_TEXT labels also end in ": ", so the value is printed straight after
        ''' them.
        ''' </summary>
        Public ReadOnly Property IBAN_TEXT As String
            Get
                Return Tekst("IBAN_TEXT")
            End Get
        End Property
        Public ReadOnly Property OIB_TEXT As String
            Get
                Return Tekst("OIB_TEXT")
            End Get
        End Property
        Public ReadOnly Property MB As String
            Get
                Return Tekst("MB")
            End Get
        End Property
        Public ReadOnly Property PDV_ID As String
            Get
                Return Tekst("PDV_ID")
            End Get
        End Property
        Public ReadOnly Property SWIFT_TEXT As String
            Get
                Return Tekst("SWIFT_TEXT")
            End Get
        End Property
        Public ReadOnly Property TECAJ_TEXT As String
            Get
                Return Tekst("TECAJ_TEXT")
            End Get
        End Property
        Public ReadOnly Property VALUTA_TEXT As String
            Get
                Return Tekst("VALUTA_TEXT")
            End Get
        End Property
        Public ReadOnly Property ValutaPlacanja As String
            Get
                Return Tekst("ValutaPlacanja")
            End Get
        End Property
        Public ReadOnly Property ZiroRacun As String
            Get
                Return Tekst("ZiroRacun")
            End Get
        End Property
        Public ReadOnly Property PozivNaBroj As String
            Get
                Return Tekst("PozivNaBroj")
            End Get
        End Property
        Public ReadOnly Property NacinPlacanja As String
            Get
                Return Tekst("NacinPlacanja")
            End Get
        End Property
        ''' <summary>
        ''' IznosIznos and IznosUkupno are separate captions from Iznos, and each can be translated
        ''' on its own although two share the Croatian word "Iznos".
        ''' </summary>
        Public ReadOnly Property IznosIznos As String
            Get
                Return Tekst("IznosIznos")
            End Get
        End Property
        Public ReadOnly Property IznosUkupno As String
            Get
                Return Tekst("IznosUkupno")
            End Get
        End Property
        Public ReadOnly Property PopustUkupno As String
            Get
                Return Tekst("PopustUkupno")
            End Get
        End Property
        Public ReadOnly Property PorezUkupno As String
            Get
                Return Tekst("PorezUkupno")
            End Get
        End Property
        Public ReadOnly Property RabatUkupno As String
            Get
                Return Tekst("RabatUkupno")
            End Get
        End Property
        Public ReadOnly Property Stranica As String
            Get
                Return Tekst("Stranica")
            End Get
        End Property
        Public ReadOnly Property RobuPredao As String
            Get
                Return Tekst("RobuPredao")
            End Get
        End Property
        Public ReadOnly Property RobuPreuzeo As String
            Get
                Return Tekst("RobuPreuzeo")
            End Get
        End Property
        ''' <summary>
        ''' The Global_ captions are separate keys with their own Croatian texts, such as "Kupovna
        ''' cijena".
        ''' </summary>
        Public ReadOnly Property Global_KupovnaCijena As String
            Get
                Return Tekst("Global_KupovnaCijena")
            End Get
        End Property
        Public ReadOnly Property Global_KupovnaUkupno As String
            Get
                Return Tekst("Global_KupovnaUkupno")
            End Get
        End Property
        Public ReadOnly Property Global_Ovisni As String
            Get
                Return Tekst("Global_Ovisni")
            End Get
        End Property
        Public ReadOnly Property Global_Porez As String
            Get
                Return Tekst("Global_Porez")
            End Get
        End Property
        Public ReadOnly Property Global_PoreznaStopa As String
            Get
                Return Tekst("Global_PoreznaStopa")
            End Get
        End Property
        Public ReadOnly Property Global_ProdajnaVrijednostMalo As String
            Get
                Return Tekst("Global_ProdajnaVrijednostMalo")
            End Get
        End Property
        Public ReadOnly Property Global_Sveukupno As String
            Get
                Return Tekst("Global_Sveukupno")
            End Get
        End Property
        ''' <summary>
        ''' Each number word has two keys: the plain one holds one form ("milijardi") and the M one
        ''' the other ("milijarde").
        ''' </summary>
        Public ReadOnly Property Milijarda As String
            Get
                Return Tekst("Milijarda")
            End Get
        End Property
        Public ReadOnly Property MilijardaM As String
            Get
                Return Tekst("MilijardaM")
            End Get
        End Property
        Public ReadOnly Property Milion As String
            Get
                Return Tekst("Milion")
            End Get
        End Property
        Public ReadOnly Property MilionM As String
            Get
                Return Tekst("MilionM")
            End Get
        End Property
        ''' <summary>
        ''' Tisuca and TisucaM hold "tisuća" and "tisuće"; with DajStringBroj's feminine "jedna" and
        ''' "dvije" for group 2 they make phrases such as "dvije tisuće".
        ''' </summary>
        Public ReadOnly Property Tisuca As String
            Get
                Return Tekst("Tisuca")
            End Get
        End Property
        Public ReadOnly Property TisucaM As String
            Get
                Return Tekst("TisucaM")
            End Get
        End Property
        ''' <summary>
        ''' The joining word, "i" in Croatian, kept in the language table so that it can be
        ''' translated like any other caption.
        ''' </summary>
        Public ReadOnly Property Veznik As String
            Get
                Return Tekst("Veznik")
            End Get
        End Property

    End Class

    ''' <summary>
    ''' The document templates kept in the languages database (table Predlosci: ID, Vrsta, Naziv,
    ''' Opcije), that every workstation loads.
    ''' </summary>
    Public Class Predlosci

        ''' <summary>A template's stored options (the XML its XmlOpcije writes); empty when there is none.</summary>
        Public Function DajPredlozak(ByVal inID As Integer) As String
            ' Each call opens its own connection. Unlike TrenutniJezik, nothing is caught here, so
            ' a missing database, a missing table or a null Baza.bOpcijeLokalno throws to the
            ' caller.
            Using cn As New SQLite.SQLiteConnection(Baza.bOpcijeLokalno.ConnectionStringJezici)
                cn.Open()
                Using cmd As New SQLite.SQLiteCommand("SELECT Opcije FROM Predlosci WHERE ID = @ID", cn)
                    ' A bound parameter, so the ID is never pasted into the SQL text.
                    cmd.Parameters.AddWithValue("@ID", inID)
                    Dim xml As Object = cmd.ExecuteScalar()
                    ' No matching row gives Nothing and a NULL Opcije gives DBNull, and both
                    ' become String.Empty.
                    If xml Is Nothing OrElse IsDBNull(xml) Then Return String.Empty
                    ' ToString returns the stored value as text, whatever SQLite type it was kept
                    ' as.
                    Return xml.ToString
                End Using
            End Using
        End Function

    End Class

End Namespace
