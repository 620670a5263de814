Option Compare Text
Imports System.ComponentModel
Imports System.Drawing

''' <summary>
''' Print layout template for invoices. Most switches are kept as Byte or Integer 0/1 fields behind
''' Boolean properties. XmlOpcije and UcitajOpcije persist public writable properties by name
''' through reflection, so renaming a public property also renames its XML attribute, and values
''' saved under the old name no longer load into it.
''' </summary>
Public Class PredlozakFaktura
    Inherits BarcodePredlozak
    ''' <summary>
    ''' The four image paths start as empty strings rather than Nothing. XmlOpcije writes each
    ''' String value through ToString, so even a template that never set a path has a value to
    ''' write. On load, each path is copied from its attribute text exactly as it stands.
    ''' </summary>
    Private _LogoPathString As String = String.Empty
    Private _LogoDolePathString As String = String.Empty
    Private _PecatPathString As String = String.Empty
    Private _PotpisPathString As String = String.Empty
    ''' <summary>
    ''' Byte switch with a default of 0. FaktureTekstIznadDatuma reads it as True only for exactly
    ''' 1. The text in the next field keeps its wording whether the switch is on or off. The two are
    ''' saved as separate attributes, so switching back on restores the same text.
    ''' </summary>
    Private _FaktureTekstIznadDatuma As Byte
    Private _FaktureTekstIznadDatumaTekst As String = "Mjesto i datum izrade"
    ''' <summary>
    ''' Number of copies, 1 until loaded or set. It is saved as its plain number and read back with
    ''' CInt, so text such as "2.5" loads as 2 (CInt rounds halves to the even neighbour).
    ''' Non-numeric text throws inside the attribute's own Try, which leaves the current value in
    ''' place.
    ''' </summary>
    Private _FaktureIspisBrojKopija As Integer = 1
    Private _FaktureIzradio As Byte = 0
    Private _FakturePoslovnaJedinica As Byte = 0
    Private _FakturePoslovnaJedinicaTekst As String = "Poslovna jedinica : "
    ''' <summary>
    ''' Stored as an Integer although FaktureBrojOdobrenje exposes it as a switch. The setter only
    ''' writes 0 or 1, and the getter treats every value other than 1 as False, so the default 0
    ''' reads as off.
    ''' </summary>
    Private _FaktureBrojOdobrenje As Integer
    ''' <summary>
    ''' Left and right margins default to 2. Being Decimals, they travel as OA currency in the XML,
    ''' so 2 is written as "20000" and read back as 2. A value with more than four decimal places
    ''' comes back rounded to four.
    ''' </summary>
    Private _FakturaMargineLijevo As Decimal = 2
    Private _FakturaMargineDesno As Decimal = 2
    ''' <summary>
    ''' This Byte is reached only through a Private property. The public-only reflection in
    ''' XmlOpcije and UcitajOpcije cannot see that property, so the value is never written to or
    ''' read from the XML and starts at 0.
    ''' </summary>
    Private _FakturaRedosljedNazivSifra As Byte
    ''' <summary>
    ''' The switches from here to _FakturaInozemniIspisSlovima all start at 1 (on). Their properties
    ''' are Boolean, so the XML holds "True" or "False" and never the byte itself. Each of these
    ''' getters compares against 0 rather than 1, so only 0 reads as False.
    ''' </summary>
    Private _FakturaIspisSlovima As Byte = 1
    Private _FakturaInozemniTecaj As Byte = 1
    Private _FakturaInozemniTecajIstiRed As Byte = 1
    Private _FakturaInozemniSWIFT As Byte = 1
    Private _FakturaInozemniIBAN As Byte = 1
    Private _FakturaInozemniDevizniRacun As Byte = 1
    Private _FakturaInozemniIspisSlovima As Byte = 1
    ''' <summary>
    ''' _FakturaMargine starts at 1, so FakturaMargine reads True. NotFakturaMargine, which only
    ''' negates it, reads False until the FakturaMargine setter changes the field.
    ''' </summary>
    Private _FakturaMargine As Byte = 1
    ''' <summary>
    ''' Stamp switch off and stamp size 0 by 0 by default. The sizes are Decimals and travel as OA
    ''' currency like the other measurements. _FakturaAutoPecatSize is an Integer behind a Boolean
    ''' property whose getter reads any nonzero value as True. The position is a plain Integer saved
    ''' as its number.
    ''' </summary>
    Private _FakturaPECAT As Byte = 0
    Private _FakturaPecatSirina As Decimal = 0
    Private _FakturaPecatVisina As Decimal = 0
    Private _FakturaAutoPecatSize As Integer = 0
    Private _FakturaPecatPozicija As Integer = 0
    Private _FakturaDatumOtprema As Byte = 0
    Private _FakturaTekstPrijeArtikala As String = String.Empty
    ''' <summary>
    ''' The Byte switch and the text before the date are separate attributes. The text keeps its
    ''' initializer wording until a load or the setter replaces it. An empty attribute in the XML
    ''' loads as an empty string, not as that default wording.
    ''' </summary>
    Private _FakturaTesktIspredDatumaBool As Byte
    Private _FakturaTesktIspredDatuma As String = "Datum računa : "
    ''' <summary>
    ''' Payment switch (Byte) and its position (Integer) have no initializer, so both start at 0.
    ''' The switch therefore reads False, and its getter needs exactly 1. The position is saved as a
    ''' number and loaded with CInt.
    ''' </summary>
    Private _FakturaNacinPlacanja As Byte
    Private _FakturaNacinPlacanjaPozicija As Integer
    ''' <summary>
    ''' The extra line under article rows is off by default. Its colour is WhiteSmoke, which saves
    ''' as "255;245;245;245", and its width is 0.5. The switch has no initializer, and its getter
    ''' reads any nonzero byte as True.
    ''' </summary>
    Private _FakturaArtikliDodatnoCrta As Byte
    Private _FakturaArtikliDodatnoCrtaBoja As Color = Color.WhiteSmoke
    Private _FakturaArtikliDodatnoCrtaSirina As Decimal = 0.5D
    ''' <summary>
    ''' The bold total and the tax recap both start at 1. IspisRekapitulacijaPoreza tests for a
    ''' value above 0. Besides its own attribute name, PrevediOpciju also routes
    ''' IspisRekapitulacijaPorezaPonude to that property when loading from another template.
    ''' </summary>
    Private _FakturaUkupnoBold As Byte = 1
    Private _IspisRekapitulacijaPoreza As Byte = 1
    ''' <summary>
    ''' The header and footer identifier switches from here to _FakturaFooterIBAN all start at 0
    ''' (off). Each of their getters needs exactly 1 to read True, and the setters only ever write 0
    ''' or 1.
    ''' </summary>
    Private _FakturaFooterMBS As Byte = 0
    Private _FakturaFooterOIB As Byte = 0
    Private _FakturaFooterTemeljniKapital As Byte = 0
    Private _FakturaFooterOdgovornaOsoba As Byte = 0
    Private _FakturaHeaderOIB As Byte = 0
    Private _FakturaHeaderPDV_ID As Byte = 0
    Private _FakturaHeaderIBAN As Byte = 0
    Private _FakturaFooterIBAN As Byte = 0
    ''' <summary>
    ''' No initializer, so this starts at the Byte default of 0. Its getter tests for 0, so a new
    ''' template reads False, and any nonzero value would read True.
    ''' </summary>
    Private _FakturaNaslovValutaPlacanja As Byte
    ''' <summary>
    ''' Both title texts start empty. PrevediOpciju never yields these two properties. Only an
    ''' attribute whose name matches NaslovFaktura or NaslovFakturaMalo exactly, case included, can
    ''' fill them, because GetProperty compares names with case.
    ''' </summary>
    Private _NaslovFaktura As String = String.Empty
    Private _NaslovFakturaMalo As String = String.Empty
    ''' <summary>
    ''' Four Integer alignment and offset fields, all 0 by default. The two behind Boolean
    ''' properties (PrimateljAlajnDodatnoLijevo and PrimateljAlajnDodatnoDesno) read True only for
    ''' 1. _FakturaPrimateljAlajn and _FakturaR1Alajn pass their number through unchanged.
    ''' </summary>
    Private _FakturaPrimateljAlajn As Integer
    ''' <summary>
    ''' The CM offsets are Decimals, 0 by default, and are saved as OA currency. For example, 1.25
    ''' is written as "12500". They are independent of the Integer switches declared below them, so
    ''' setting one leaves the other as it was.
    ''' </summary>
    Private _PrimateljAlajnDodatnoLijevoCM As Decimal
    Private _PrimateljAlajnDodatnoDesnoCM As Decimal
    Private _PrimateljAlajnDodatnoLijevo As Integer
    Private _PrimateljAlajnDodatnoDesno As Integer
    Private _FakturaR1Alajn As Integer
    ''' <summary>
    ''' Three spacing values, all 0 by default. Like every Decimal in this class, they are written
    ''' as OA currency and read back through Decimal.FromOACurrency.
    ''' </summary>
    Private _FakturaRazmakZaglavljePrimatelj As Decimal
    Private _FakturaRazmakNaslov As Decimal
    Private _FakturaRazmakNakonContent As Decimal
    Private _RacunTXTDodatni As String = String.Empty
    Private _FakturaAutoLogoSize As Integer = 0
    Private _RacunR1 As Byte = 1
    ''' <summary>
    ''' _FakturaZaglavljeTekst and _FakturaZaglavljeLogo are plain Integers with a default of 0.
    ''' They are saved and loaded as their numbers, with no mapping to a switch, so any Integer set
    ''' here survives a save and load unchanged.
    ''' </summary>
    Private _FakturaZaglavljeTekst As Integer = 0
    ''' <summary>
    ''' Company detail switches. Name, address, seat, country, MB and account start at 1 (on).
    ''' Contact, mail, phone, fax and mobile start at 0 (off). Every getter in this group needs
    ''' exactly 1 to read True.
    ''' </summary>
    Private _FakturaIspisNazivTvrtka As Byte = 1
    Private _FakturaIspisAdresaTvrtka As Byte = 1
    Private _FakturaIspisSjedisteTvrtka As Byte = 1
    Private _FakturaIspisSjedisteDrzava As Byte = 1
    Private _FakturaIspisMBTvrtke As Byte = 1
    Private _FakturaIspisZiroTvrtka As Byte = 1
    Private _FakturaIspisKontaktTvrtka As Byte = 0
    Private _FakturaIspisMail As Byte = 0
    Private _FakturaIspisTelefon As Byte = 0
    Private _FakturaIspisFax As Byte = 0
    Private _FakturaIspisMobitel As Byte = 0
    Private _FakturaZaglavljeLogo As Integer = 0
    ''' <summary>
    ''' Border switches: Gore, Top, Dole and Artikli start on, and Rubovi starts off. The widths
    ''' below all default to 1 except the article spacing, which is 0. Every border colour starts
    ''' black, and the colours travel in the A;R;G;B form.
    ''' </summary>
    Private _FakturaGraniceGore As Byte = 1
    Private _FakturaGraniceTop As Byte = 1
    Private _FakturaGraniceRubovi As Byte = 0
    Private _FakturaGraniceDole As Byte = 1
    Private _FakturaGraniceArtikli As Byte = 1
    Private _FakturaIspisBanka As Byte = 1
    Private _FakturaDonjaSirina As Decimal = 1
    Private _FakturaGornjaSirina As Decimal = 1
    Private _FakturaArtikliRazmak As Decimal = 0
    Private _FakturaVrhSirina As Decimal = 1
    Private _FakturaArtikliSirina As Decimal = 1
    Private _FakturaRuboviSirina As Decimal = 1
    Private _IspisFakturaBojaVrh As Color = Color.Black
    Private _FakturaBojaGore As Color = Color.Black
    Private _IspisFakturaBojaArtikli As Color = Color.Black
    Private _IspisFakturaBojaDole As Color = Color.Black
    Private _IspisFakturaBojaRubovi As Color = Color.Black
    ''' <summary>
    ''' Article column switches. Their properties are Private, so these bytes are never saved or
    ''' loaded through the XML attributes. With these defaults, Sifra, Mjera, Cijena and Iznos are
    ''' on and the rest are off. FakturaBrojKolona reads the fields directly, while
    ''' InitRedosljedKolona reads them through the Private properties.
    ''' </summary>
    Private _FakturaArtikliSifra As Byte = 1
    Private _FakturaArtikliDodatno As Byte = 0
    Private _FakturaArtikliPorezIznos As Byte = 0
    Private _FakturaArtikliIznosPlusPorez As Byte = 0
    Private _FakturaArtikliMjera As Byte = 1
    Private _FakturaArtikliKataloski As Byte = 0
    Private _FakturaArtikliRabatKN As Byte = 0
    Private _FakturaArtikliRabatPosto As Byte = 0
    Private _FakturaArtikliPopust As Byte = 0
    Private _FakturaArtikliPopustPosto As Byte = 0
    Private _FakturaArtikliPoreznaStopa As Byte = 0
    Private _FakturaArtikliCijena As Byte = 1
    Private _FakturaArtikliIznos As Byte = 1
    Private _FakturaArtikliCijenaRabat As Byte = 0
    ''' <summary>
    ''' Article picture settings: the switch is off and the height is 2, a Decimal saved as OA
    ''' currency. The auto size is an Integer passed through as a number. Unlike the column switches
    ''' above, FakturaArtikliSlika is public, so its switch is saved and loaded.
    ''' </summary>
    Private _FakturaArtikliSlika As Byte = 0
    Private _FakturaArtikliSlikaVisina As Decimal = 2
    Private _FakturaArtikliSlikaPozicija As Integer = 0
    Private _FakturaArtikliSlikaAutoSize As Integer
    ''' <summary>
    ''' Footer logo settings. The Integer placement starts at 0, the Byte switch is off, the size is
    ''' 6 by 2, and auto size is on (1). FakturaLOGO_DOLE and FakturaDoleAutoLogoSize both read any
    ''' nonzero value as True.
    ''' </summary>
    Private _FakturaFooterLogo As Integer = 0
    Private _FakturaLOGO_DOLE As Byte = 0
    Private _FakturaLogoDoleSirina As Decimal = 6
    Private _FakturaLogoDoleVisina As Decimal = 2
    Private _FakturaDoleAutoLogoSize As Integer = 1
    ''' <summary>
    ''' Signature switch, on by default. Its getter needs exactly 1.
    ''' </summary>
    Private _FakturaPotpisDirektora As Byte = 1
    ''' <summary>
    ''' Each font field gets its own new Tahoma instance, so the defaults never share a Font object.
    ''' The font setters store whatever Font reference they are given. A load replaces the field
    ''' with a new Font built from the attribute, so it never alters the old instance.
    ''' </summary>
    Private _FakturaFontV As Font = New Font("Tahoma", 10.0!, FontStyle.Bold)
    Private _FakturaFontVNaziv As Font = New Font("Tahoma", 10.0!, FontStyle.Bold)
    Private _FakturaFontM As Font = New Font("Tahoma", 9.0!, FontStyle.Regular)
    Private _FakturaFontDodatno As Font = New Font("Tahoma", 8.0!, FontStyle.Regular)
    Private _FakturaFontF As Font = New Font("Tahoma", 8.0!, FontStyle.Regular)
    Private _FakturaFontNaslov As Font = New Font("Tahoma", 9.0!, FontStyle.Regular)
    ''' <summary>
    ''' Default colours for the extra-text font, title, content, header and footer. The extra text,
    ''' header and footer start DarkGray, and the title and content start black.
    ''' </summary>
    Private _FakturaFontDodatnoBoja As Color = Color.DarkGray
    Private _FakturaBojaNaslov As Color = Color.Black
    Private _FakturaBojaContent As Color = Color.Black
    Private _FakturaBojaHeader As Color = Color.DarkGray
    Private _FakturaBojaFooter As Color = Color.DarkGray
    ''' <summary>
    ''' Top logo: the switch is off and the size is 6 by 3. FakturaLOGO compares against 0, so any
    ''' nonzero byte would read as True.
    ''' </summary>
    Private _FakturaLOGO As Byte = 0
    Private _FakturaLogoSirina As Decimal = 6
    Private _FakturaLogoVisina As Decimal = 3
    ''' <summary>
    ''' Partner OIB placement switch, on by default. Its getter needs exactly 1.
    ''' </summary>
    Private _FakturaOIBPartnerLijevo As Byte = 1
    ''' <summary>
    ''' Footer detail switches, stored as Integers behind Boolean properties. Name, address, seat,
    ''' phone, mobile, email, country, web and fax start at 1. _FakturaFooterZiro and
    ''' _FakturaFooterBanka have no initializer, so they start at 0. Each getter needs exactly 1.
    ''' </summary>
    Private _FakturaFooterImeTvrtke As Integer = 1
    Private _FakturaFooterAdresa As Integer = 1
    Private _FakturaFooterSjediste As Integer = 1
    Private _FakturaFooterTelefon As Integer = 1
    Private _FakturaFooterMobitel As Integer = 1
    Private _FakturaFooterEmail As Integer = 1
    Private _FakturaFooterDrzava As Integer = 1
    Private _FakturaFooterWeb As Integer = 1
    Private _FakturaFooterFax As Integer = 1
    Private _FakturaFooterZiro As Integer
    Private _FakturaFooterBanka As Integer
    ''' <summary>
    ''' The line under the header is on, black, with width 1. This width is an Integer, so it is
    ''' saved as a whole number. The Decimal widths elsewhere go through OA currency instead.
    ''' </summary>
    Private _FakturaHeaderLinijaIspod As Byte = 1
    Private _FakturaHeaderLinijaIspodBoja As Color = Color.Black
    Private _FakturaHeaderLinijaIspodWidth As Integer = 1
    ''' <summary>
    ''' Settings for the combined foreign block: the line is on, DarkGray, 0.5 wide, and the block
    ''' has two Tahoma fonts of 8 and 10 points. Each font is a separate instance, as with the fonts
    ''' above.
    ''' </summary>
    Private _FakturaInoKombiniraniLinija As Byte = 1
    Private _FakturaInoKombiniraniBoja As Color = Color.DarkGray
    Private _FakturaInoKombiniraniLinijaWidth As Decimal = 0.5D
    Private _FakturaInoKombiniraniFont As Font = New Font("Tahoma", 8.0!, FontStyle.Regular)
    Private _FakturaInoKombiniraniFontVeliki As Font = New Font("Tahoma", 10.0!, FontStyle.Regular)
    ''' <summary>
    ''' These three Bytes have no initializer, so they start at 0. The middle one sits behind a
    ''' Private property. That 0 is also what makes the RedniBroj column start hidden in
    ''' InitRedosljedKolona and leaves it out of FakturaBrojKolona.
    ''' </summary>
    Private _FakturaRobuPreuzeo As Byte
    Private _RedniBrojeviArtikliFaktura As Byte
    Private _SjedisteDatumRacun As Byte
    ''' <summary>
    ''' The footer extra text starts empty, both alignments start at 1, and the Decimal gap starts
    ''' at 12. The alignment properties are named FakturaFooterAlajn and
    ''' FakturaFooterDodatniTekstAlajn. Those property names, not these field names, become the XML
    ''' attribute names.
    ''' </summary>
    Private _FakturaFooterDodatniTekst As String = String.Empty
    Private _FakturaFooterAlign As Integer = 1
    Private _FakturaFooterDodatniRazmak As Decimal = 12
    Private _FakturaFooterDodatniTekstAlign As Integer = 1
    ''' <summary>
    ''' The line above the footer is on, black, with an Integer width of 1. It matches the header
    ''' line settings, and the width is likewise saved as a whole number.
    ''' </summary>
    Private _FakturaFooterLinijaIznad As Byte = 1
    Private _FakturaFooterLinijaIznadBoja As Color = Color.Black
    Private _FakturaFooterLinijaIznadWidth As Integer = 1
    ''' <summary>
    ''' The Predujam texts and the two Predujam titles all start empty. They are separate properties
    ''' from the invoice texts and titles.
    ''' </summary>
    Private _FakturaPredujamTekstPrijeArtikala As String = String.Empty
    Private _FakturaPredujamTekstPoslijeArtikala As String = String.Empty
    Private _NaslovFakturaPredujam As String = String.Empty
    Private _NaslovFakturaPredujamStorno As String = String.Empty
    ''' <summary>
    ''' Alignment for the quantity text, an Integer that starts at 2 and is saved as that number.
    ''' </summary>
    Private _KolicinaTekstAlajn As Integer = 2
    ''' <summary>
    ''' PropertySetDefault reads attributes on properties only, so this attribute on a field has no
    ''' effect there.
    ''' </summary>
    <DefaultValue(0)> Private _DocumentOrientation As Integer
    ''' <summary>
    ''' No initializer, so this starts at 0. UcitajOpcije assigns this field directly rather than
    ''' going through IspisHUB, so a load raises no change notice for IspisHUB.
    ''' </summary>
    Private _IspisHUB As Byte
    ''' <summary>
    ''' The three MaloprodajniNacin switches: _FakturaMaloprodajniNacin and
    ''' _FakturaPredujamMaloprodajniNacin start off, and the Veleprodaja exclusion starts on. All
    ''' three getters compare against 0.
    ''' </summary>
    Private _FakturaMaloprodajniNacin As Byte = 0
    Private _FakturaMaloprodajniNacinIskljuciVeleprodaja As Byte = 1
    Private _FakturaPredujamMaloprodajniNacin As Byte = 0
    ''' <summary>
    ''' This field is Public, but GetProperties returns properties only. The XML therefore carries
    ''' the value solely through QRFiskalizacijaPozicija. With no initializer, it starts at the
    ''' enum's zero value.
    ''' </summary>
    Public _QRFiskalizacijaPozicija As Tipovi.Class1.DocumentContentAlign
    ''' <summary>
    ''' The Category attribute keeps this out of the attribute load. Its data travels in a separate
    ''' HUB element, and the constructor fills the backing field _PredlozakHUB.
    ''' </summary>
    <Category("Opcija")> Property PredlozakHUB() As PredlozakHUB
    ''' <summary>
    ''' The value is stored as given with no range check and saved as its plain number, so whatever
    ''' is set here comes back unchanged after XmlOpcije and UcitajOpcije.
    ''' </summary>
    Property KolicinaTekstAlajn() As Integer
        Get
            Return _KolicinaTekstAlajn
        End Get
        Set(ByVal Value As Integer)
            _KolicinaTekstAlajn = Value
            NotifyPropertyChanged("KolicinaTekstAlajn")
        End Set
    End Property
    ''' <summary>
    ''' The property type is Integer, not an enum. XmlOpcije and UcitajOpcije therefore handle it in
    ''' their Int32 cases, not in the PredlozakOrientation enum case.
    ''' </summary>
    Property DocumentOrientation() As Integer
        Get
            Return _DocumentOrientation
        End Get
        Set(ByVal Value As Integer)
            _DocumentOrientation = Value
            NotifyPropertyChanged("DocumentOrientation")
        End Set
    End Property
    ''' <summary>
    ''' The DefaultValue attribute keeps this out of the attribute load and lets PropertySetDefault
    ''' reset it to False. The getter returns True only for a stored 1.
    ''' </summary>
    <DefaultValue(False)> Property IspisHUB() As Boolean
        Get
            If _IspisHUB = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _IspisHUB = 1 Else _IspisHUB = 0
            NotifyPropertyChanged("IspisHUB")
        End Set
    End Property

    ''' <summary>
    ''' As with most switches here, the getter needs exactly 1, and the setter writes only 0 or 1.
    ''' </summary>
    Property FakturaInoKombiniraniLinija() As Boolean
        Get
            If _FakturaInoKombiniraniLinija = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaInoKombiniraniLinija = 1 Else _FakturaInoKombiniraniLinija = 0
            NotifyPropertyChanged("FakturaInoKombiniraniLinija")
        End Set
    End Property
    ''' <summary>
    ''' The setter stores the Font reference it receives. Each font loaded from XML is built new
    ''' from its own attribute, so loaded fonts share no instance, except for the FakturaFontVNaziv
    ''' fallback after a load.
    ''' </summary>
    Property FakturaInoKombiniraniFont() As Font
        Get
            Return _FakturaInoKombiniraniFont
        End Get
        Set(ByVal Value As Font)
            _FakturaInoKombiniraniFont = Value
            NotifyPropertyChanged("FakturaInoKombiniraniFont")
        End Set
    End Property
    Property FakturaInoKombiniraniFontVeliki() As Font
        Get
            Return _FakturaInoKombiniraniFontVeliki
        End Get
        Set(ByVal Value As Font)
            _FakturaInoKombiniraniFontVeliki = Value
            NotifyPropertyChanged("FakturaInoKombiniraniFontVeliki")
        End Set
    End Property
    Property FakturaInoKombiniraniBoja() As Color
        Get
            Return _FakturaInoKombiniraniBoja
        End Get
        Set(ByVal Value As Color)
            _FakturaInoKombiniraniBoja = Value
            NotifyPropertyChanged("FakturaInoKombiniraniBoja")
        End Set
    End Property
    Property FakturaInoKombiniraniLinijaWidth() As Decimal
        Get
            Return _FakturaInoKombiniraniLinijaWidth
        End Get
        Set(ByVal Value As Decimal)
            _FakturaInoKombiniraniLinijaWidth = Value
            NotifyPropertyChanged("FakturaInoKombiniraniLinijaWidth")
        End Set
    End Property
    Property FaktureBrojOdobrenje() As Boolean
        Get
            If _FaktureBrojOdobrenje = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FaktureBrojOdobrenje = 1 Else _FaktureBrojOdobrenje = 0
            NotifyPropertyChanged("FaktureBrojOdobrenje")
        End Set
    End Property
    Property FaktureTekstIznadDatuma() As Boolean
        Get
            If _FaktureTekstIznadDatuma = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FaktureTekstIznadDatuma = 1 Else _FaktureTekstIznadDatuma = 0
            NotifyPropertyChanged("FaktureTekstIznadDatuma")
        End Set
    End Property
    ''' <summary>
    ''' The text is saved even while FaktureTekstIznadDatuma is off, so switching it back on
    ''' restores the same wording without re-entering it.
    ''' </summary>
    Property FaktureTekstIznadDatumaTekst() As String
        Get
            Return _FaktureTekstIznadDatumaTekst
        End Get
        Set(ByVal Value As String)
            _FaktureTekstIznadDatumaTekst = Value
            NotifyPropertyChanged("FaktureTekstIznadDatumaTekst")
        End Set
    End Property
    ''' <summary>
    ''' Any nonzero stored value reads as True here, while most switches in this class read True
    ''' only for exactly 1.
    ''' </summary>
    Property FakturaArtikliDodatnoCrta() As Boolean
        Get
            If _FakturaArtikliDodatnoCrta = 0 Then Return False Else Return True
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaArtikliDodatnoCrta = 1 Else _FakturaArtikliDodatnoCrta = 0
            NotifyPropertyChanged("FakturaArtikliDodatnoCrta")
        End Set
    End Property
    ''' <summary>
    ''' The field has no initializer and this getter compares against 0, so a new template reads
    ''' False.
    ''' </summary>
    Property FakturaNaslovValutaPlacanja() As Boolean
        Get
            If _FakturaNaslovValutaPlacanja = 0 Then Return False Else Return True
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaNaslovValutaPlacanja = 1 Else _FakturaNaslovValutaPlacanja = 0
            NotifyPropertyChanged("FakturaNaslovValutaPlacanja")
        End Set
    End Property
    Property FakturaFontNaslov() As Font
        Get
            Return _FakturaFontNaslov
        End Get
        Set(ByVal Value As Font)
            _FakturaFontNaslov = Value
            NotifyPropertyChanged("FakturaFontNaslov")
        End Set
    End Property
    Property FakturaBojaNaslov() As Color
        Get
            Return _FakturaBojaNaslov
        End Get
        Set(ByVal Value As Color)
            _FakturaBojaNaslov = Value
            NotifyPropertyChanged("FakturaBojaNaslov")
        End Set
    End Property
    ''' <summary>
    ''' The width is an Integer, so a fractional value cannot be kept. For example, XML text "1.5"
    ''' loads through CInt as 2.
    ''' </summary>
    Property FakturaHeaderLinijaIspodWidth() As Integer
        Get
            Return _FakturaHeaderLinijaIspodWidth
        End Get
        Set(ByVal Value As Integer)
            _FakturaHeaderLinijaIspodWidth = Value
            NotifyPropertyChanged("FakturaHeaderLinijaIspodWidth")
        End Set
    End Property
    Property FakturaHeaderLinijaIspodBoja() As Color
        Get
            Return _FakturaHeaderLinijaIspodBoja
        End Get
        Set(ByVal Value As Color)
            _FakturaHeaderLinijaIspodBoja = Value
            NotifyPropertyChanged("FakturaHeaderLinijaIspodBoja")
        End Set
    End Property
    Property FakturaHeaderLinijaIspod() As Boolean
        Get
            If _FakturaHeaderLinijaIspod = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaHeaderLinijaIspod = 1 Else _FakturaHeaderLinijaIspod = 0
            NotifyPropertyChanged("FakturaHeaderLinijaIspod")
        End Set
    End Property
    Property FakturaFooterLinijaIznadWidth() As Integer
        Get
            Return _FakturaFooterLinijaIznadWidth
        End Get
        Set(ByVal Value As Integer)
            _FakturaFooterLinijaIznadWidth = Value
            NotifyPropertyChanged("FakturaFooterLinijaIznadWidth")
        End Set
    End Property
    Property FakturaFooterLinijaIznadBoja() As Color
        Get
            Return _FakturaFooterLinijaIznadBoja
        End Get
        Set(ByVal Value As Color)
            _FakturaFooterLinijaIznadBoja = Value
            NotifyPropertyChanged("FakturaFooterLinijaIznadBoja")
        End Set
    End Property
    Property FakturaFooterLinijaIznad() As Boolean
        Get
            If _FakturaFooterLinijaIznad = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaFooterLinijaIznad = 1 Else _FakturaFooterLinijaIznad = 0
            NotifyPropertyChanged("FakturaFooterLinijaIznad")
        End Set
    End Property
    Property SjedisteDatumRacun() As Boolean
        Get
            If _SjedisteDatumRacun = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _SjedisteDatumRacun = 1 Else _SjedisteDatumRacun = 0
            NotifyPropertyChanged("SjedisteDatumRacun")
        End Set
    End Property
    Property FakturaPrimateljAlajn() As Integer
        Get
            Return _FakturaPrimateljAlajn
        End Get
        Set(ByVal Value As Integer)
            _FakturaPrimateljAlajn = Value
            NotifyPropertyChanged("FakturaPrimateljAlajn")
        End Set
    End Property
    ''' <summary>
    ''' This Decimal offset and the switch PrimateljAlajnDodatnoDesno are separate properties with
    ''' separate attributes, so changing one never changes the other.
    ''' </summary>
    Property PrimateljAlajnDodatnoDesnoCM() As Decimal
        Get
            Return _PrimateljAlajnDodatnoDesnoCM
        End Get
        Set(ByVal Value As Decimal)
            _PrimateljAlajnDodatnoDesnoCM = Value
            NotifyPropertyChanged("PrimateljAlajnDodatnoDesnoCM")
        End Set
    End Property
    Property PrimateljAlajnDodatnoLijevoCM() As Decimal
        Get
            Return _PrimateljAlajnDodatnoLijevoCM
        End Get
        Set(ByVal Value As Decimal)
            _PrimateljAlajnDodatnoLijevoCM = Value
            NotifyPropertyChanged("PrimateljAlajnDodatnoLijevoCM")
        End Set
    End Property
    Property PrimateljAlajnDodatnoDesno() As Boolean
        Get
            If _PrimateljAlajnDodatnoDesno = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _PrimateljAlajnDodatnoDesno = 1 Else _PrimateljAlajnDodatnoDesno = 0
            NotifyPropertyChanged("PrimateljAlajnDodatnoDesno")
        End Set
    End Property
    Property PrimateljAlajnDodatnoLijevo() As Boolean
        Get
            If _PrimateljAlajnDodatnoLijevo = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _PrimateljAlajnDodatnoLijevo = 1 Else _PrimateljAlajnDodatnoLijevo = 0
            NotifyPropertyChanged("PrimateljAlajnDodatnoLijevo")
        End Set
    End Property
    ''' <summary>
    ''' -1 is a third state meaning "not loaded". The getter reads it as False.
    ''' </summary>
    Private _PrimateljPDVID As Integer = -1
    ''' <summary>
    ''' The setter never writes -1. Once code or XML has set this property, the field holds 0 or 1
    ''' until the next UcitajOpcije resets it to -1.
    ''' </summary>
    Property PrimateljPDVID() As Boolean
        Get
            If _PrimateljPDVID = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _PrimateljPDVID = 1 Else _PrimateljPDVID = 0
            NotifyPropertyChanged("PrimateljPDVID")
        End Set
    End Property
    ''' <summary>
    ''' The attribute name comes from this property, FakturaFooterAlajn, while the field is spelled
    ''' _FakturaFooterAlign. Renaming the property would orphan values already saved. Renaming the
    ''' field would not affect them.
    ''' </summary>
    Property FakturaFooterAlajn() As Integer
        Get
            Return _FakturaFooterAlign
        End Get
        Set(ByVal Value As Integer)
            _FakturaFooterAlign = Value
            NotifyPropertyChanged("FakturaFooterAlajn")
        End Set
    End Property
    Property FakturaFooterDodatniRazmak() As Decimal
        Get
            Return _FakturaFooterDodatniRazmak
        End Get
        Set(ByVal Value As Decimal)
            _FakturaFooterDodatniRazmak = Value
            NotifyPropertyChanged("FakturaFooterDodatniRazmak")
        End Set
    End Property
    Property FakturaFooterDodatniTekst() As String
        Get
            Return _FakturaFooterDodatniTekst
        End Get
        Set(ByVal Value As String)
            _FakturaFooterDodatniTekst = Value
            NotifyPropertyChanged("FakturaFooterDodatniTekst")
        End Set
    End Property
    ''' <summary>
    ''' As with FakturaFooterAlajn, the XML attribute takes this property's name, and the
    ''' differently spelled field plays no part in it.
    ''' </summary>
    Property FakturaFooterDodatniTekstAlajn() As Integer
        Get
            Return _FakturaFooterDodatniTekstAlign
        End Get
        Set(ByVal Value As Integer)
            _FakturaFooterDodatniTekstAlign = Value
            NotifyPropertyChanged("FakturaFooterDodatniTekstAlajn")
        End Set
    End Property
    Property FakturaR1Alajn() As Integer
        Get
            Return _FakturaR1Alajn
        End Get
        Set(ByVal Value As Integer)
            _FakturaR1Alajn = Value
            NotifyPropertyChanged("FakturaR1Alajn")
        End Set
    End Property
    ''' <summary>
    ''' Only an attribute named NaslovFaktura sets this property from XML, because PrevediOpciju
    ''' clears any translated match that lands here.
    ''' </summary>
    Property NaslovFaktura() As String
        Get
            Return _NaslovFaktura
        End Get
        Set(ByVal Value As String)
            _NaslovFaktura = Value
            NotifyPropertyChanged("NaslovFaktura")
        End Set
    End Property
    ''' <summary>
    ''' The path is stored exactly as given, an empty string included. This class only saves and
    ''' loads the text.
    ''' </summary>
    Property LogoPathString() As String
        Get
            Return _LogoPathString
        End Get
        Set(ByVal Value As String)
            _LogoPathString = Value
            NotifyPropertyChanged("LogoPathString")
        End Set
    End Property
    Property LogoDolePathString() As String
        Get
            Return _LogoDolePathString
        End Get
        Set(ByVal Value As String)
            _LogoDolePathString = Value
            NotifyPropertyChanged("LogoDolePathString")
        End Set
    End Property
    Property PecatPathString() As String
        Get
            Return _PecatPathString
        End Get
        Set(ByVal Value As String)
            _PecatPathString = Value
            NotifyPropertyChanged("PecatPathString")
        End Set
    End Property
    Property PotpisPathString() As String
        Get
            Return _PotpisPathString
        End Get
        Set(ByVal Value As String)
            _PotpisPathString = Value
            NotifyPropertyChanged("PotpisPathString")
        End Set
    End Property

    ''' <summary>
    ''' PrevediOpciju blocks only NaslovFaktura and NaslovFakturaMalo. A foreign name can still
    ''' arrive here: "NaslovPonudaPredujam" becomes "NaslovFakturaPredujam" through the word swap,
    ''' and that name matches this property.
    ''' </summary>
    Property NaslovFakturaPredujam() As String
        Get
            Return _NaslovFakturaPredujam
        End Get
        Set(ByVal Value As String)
            _NaslovFakturaPredujam = Value
            NotifyPropertyChanged("NaslovFakturaPredujam")
        End Set
    End Property
    Property NaslovFakturaPredujamStorno() As String
        Get
            Return _NaslovFakturaPredujamStorno
        End Get
        Set(ByVal Value As String)
            _NaslovFakturaPredujamStorno = Value
            NotifyPropertyChanged("NaslovFakturaPredujamStorno")
        End Set
    End Property
    Property FakturaRazmakZaglavljePrimatelj() As Decimal
        Get
            Return _FakturaRazmakZaglavljePrimatelj
        End Get
        Set(ByVal Value As Decimal)
            _FakturaRazmakZaglavljePrimatelj = Value
            NotifyPropertyChanged("FakturaRazmakZaglavljePrimatelj")
        End Set
    End Property
    Property FakturaRazmakNaslov() As Decimal
        Get
            Return _FakturaRazmakNaslov
        End Get
        Set(ByVal Value As Decimal)
            _FakturaRazmakNaslov = Value
            NotifyPropertyChanged("FakturaRazmakNaslov")
        End Set
    End Property
    Property FakturaRazmakNakonContent() As Decimal
        Get
            Return _FakturaRazmakNakonContent
        End Get
        Set(ByVal Value As Decimal)
            _FakturaRazmakNakonContent = Value
            NotifyPropertyChanged("FakturaRazmakNakonContent")
        End Set
    End Property
    Property NaslovFakturaMalo() As String
        Get
            Return _NaslovFakturaMalo
        End Get
        Set(ByVal Value As String)
            _NaslovFakturaMalo = Value
            NotifyPropertyChanged("NaslovFakturaMalo")
        End Set
    End Property
    ''' <summary>
    ''' The footer switches from FakturaFooterFax to FakturaFooterImeTvrtke all share one shape: an
    ''' Integer field, exactly 1 reads True, and the setter writes only 0 or 1.
    ''' </summary>
    Property FakturaFooterFax() As Boolean
        Get
            If _FakturaFooterFax = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaFooterFax = 1 Else _FakturaFooterFax = 0
            NotifyPropertyChanged("FakturaFooterFax")
        End Set
    End Property
    Property FakturaFooterZiro() As Boolean
        Get
            If _FakturaFooterZiro = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaFooterZiro = 1 Else _FakturaFooterZiro = 0
            NotifyPropertyChanged("FakturaFooterZiro")
        End Set
    End Property
    Property FakturaFooterBanka() As Boolean
        Get
            If _FakturaFooterBanka = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaFooterBanka = 1 Else _FakturaFooterBanka = 0
            NotifyPropertyChanged("FakturaFooterBanka")
        End Set
    End Property
    Property FakturaBojaContent() As Color
        Get
            Return _FakturaBojaContent
        End Get
        Set(ByVal Value As Color)
            _FakturaBojaContent = Value
            NotifyPropertyChanged("FakturaBojaContent")
        End Set
    End Property
    Property FakturaFooterWeb() As Boolean
        Get
            If _FakturaFooterWeb = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaFooterWeb = 1 Else _FakturaFooterWeb = 0
            NotifyPropertyChanged("FakturaFooterWeb")
        End Set
    End Property
    Property FakturaFooterEmail() As Boolean
        Get
            If _FakturaFooterEmail = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaFooterEmail = 1 Else _FakturaFooterEmail = 0
            NotifyPropertyChanged("FakturaFooterEmail")
        End Set
    End Property
    Property FakturaFooterDrzava() As Boolean
        Get
            If _FakturaFooterDrzava = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaFooterDrzava = 1 Else _FakturaFooterDrzava = 0
            NotifyPropertyChanged("FakturaFooterDrzava")
        End Set
    End Property
    Property FakturaFooterMobitel() As Boolean
        Get
            If _FakturaFooterMobitel = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaFooterMobitel = 1 Else _FakturaFooterMobitel = 0
            NotifyPropertyChanged("FakturaFooterMobitel")
        End Set
    End Property
    Property FakturaFooterTelefon() As Boolean
        Get
            If _FakturaFooterTelefon = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaFooterTelefon = 1 Else _FakturaFooterTelefon = 0
            NotifyPropertyChanged("FakturaFooterTelefon")
        End Set
    End Property
    Property FakturaFooterSjediste() As Boolean
        Get
            If _FakturaFooterSjediste = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaFooterSjediste = 1 Else _FakturaFooterSjediste = 0
            NotifyPropertyChanged("FakturaFooterSjediste")
        End Set
    End Property
    Property FakturaFooterAdresa() As Boolean
        Get
            If _FakturaFooterAdresa = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaFooterAdresa = 1 Else _FakturaFooterAdresa = 0
            NotifyPropertyChanged("FakturaFooterAdresa")
        End Set
    End Property
    Property FakturaFooterImeTvrtke() As Boolean
        Get
            If _FakturaFooterImeTvrtke = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaFooterImeTvrtke = 1 Else _FakturaFooterImeTvrtke = 0
            NotifyPropertyChanged("FakturaFooterImeTvrtke")
        End Set
    End Property
    ''' <summary>
    ''' Unlike the Integer footer fields next to it, this one is not a switch. It is saved and
    ''' loaded as its number.
    ''' </summary>
    Property FakturaFooterLogo() As Integer
        Get
            Return _FakturaFooterLogo
        End Get
        Set(ByVal Value As Integer)
            _FakturaFooterLogo = Value
            NotifyPropertyChanged("FakturaFooterLogo")
        End Set
    End Property
    Property FakturaBojaFooter() As Color
        Get
            Return _FakturaBojaFooter
        End Get
        Set(ByVal Value As Color)
            _FakturaBojaFooter = Value
            NotifyPropertyChanged("FakturaBojaFooter")
        End Set
    End Property
    Property FakturaBojaHeader() As Color
        Get
            Return _FakturaBojaHeader
        End Get
        Set(ByVal Value As Color)
            _FakturaBojaHeader = Value
            NotifyPropertyChanged("FakturaBojaHeader")
        End Set
    End Property
    Property FakturaFontF() As Font
        Get
            Return _FakturaFontF
        End Get
        Set(ByVal Value As Font)
            _FakturaFontF = Value
            NotifyPropertyChanged("FakturaFontF")
        End Set
    End Property
    Property FakturaFontM() As Font
        Get
            Return _FakturaFontM
        End Get
        Set(ByVal Value As Font)
            _FakturaFontM = Value
            NotifyPropertyChanged("FakturaFontM")
        End Set
    End Property
    Property FakturaFontDodatnoBoja() As Color
        Get
            Return _FakturaFontDodatnoBoja
        End Get
        Set(ByVal Value As Color)
            _FakturaFontDodatnoBoja = Value
            NotifyPropertyChanged("FakturaFontDodatnoBoja")
        End Set
    End Property
    Property FakturaFontDodatno() As Font
        Get
            Return _FakturaFontDodatno
        End Get
        Set(ByVal Value As Font)
            _FakturaFontDodatno = Value
            NotifyPropertyChanged("FakturaFontDodatno")
        End Set
    End Property
    Property FakturaFontV() As Font
        Get
            Return _FakturaFontV
        End Get
        Set(ByVal Value As Font)
            _FakturaFontV = Value
            NotifyPropertyChanged("FakturaFontV")
        End Set
    End Property
    ''' <summary>
    ''' After a load that left the name font as Nothing, this returns the same Font object as
    ''' FakturaFontV. Setting a new font here gives it its own instance again.
    ''' </summary>
    Property FakturaFontVNaziv() As Font
        Get
            Return _FakturaFontVNaziv
        End Get
        Set(ByVal Value As Font)
            _FakturaFontVNaziv = Value
            NotifyPropertyChanged("FakturaFontVNaziv")
        End Set
    End Property
    ''' <summary>
    ''' Private, so the public-only property lookups in XmlOpcije and UcitajOpcije never reach it.
    ''' The field's value is what FakturaBrojKolona and InitRedosljedKolona read.
    ''' </summary>
    <Category("Opcija")> Private Property RedniBrojeviArtikliFaktura() As Boolean
        Get
            If _RedniBrojeviArtikliFaktura = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _RedniBrojeviArtikliFaktura = 1 Else _RedniBrojeviArtikliFaktura = 0
            NotifyPropertyChanged("RedniBrojeviArtikliFaktura")
        End Set
    End Property
    Property FakturaPotpisDirektora() As Boolean
        Get
            If _FakturaPotpisDirektora = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaPotpisDirektora = 1 Else _FakturaPotpisDirektora = 0
            NotifyPropertyChanged("FakturaPotpisDirektora")
        End Set
    End Property
    Property FakturaRobuPreuzeo() As Boolean
        Get
            If _FakturaRobuPreuzeo = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaRobuPreuzeo = 1 Else _FakturaRobuPreuzeo = 0
            NotifyPropertyChanged("FakturaRobuPreuzeo")
        End Set
    End Property
    ''' <summary>
    ''' The Private column switches from here on mirror the _FakturaArtikli fields.
    ''' InitRedosljedKolona reads them to decide which columns start visible.
    ''' </summary>
    <Category("Opcija")> Private Property FakturaArtikliCijenaRabat() As Boolean
        Get
            If _FakturaArtikliCijenaRabat = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaArtikliCijenaRabat = 1 Else _FakturaArtikliCijenaRabat = 0
            NotifyPropertyChanged("FakturaArtikliCijenaRabat")
        End Set
    End Property
    <Category("Opcija")> Private Property FakturaArtikliRabatKN() As Boolean
        Get
            If _FakturaArtikliRabatKN = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaArtikliRabatKN = 1 Else _FakturaArtikliRabatKN = 0
            NotifyPropertyChanged("FakturaArtikliRabatKN")
        End Set
    End Property
    <Category("Opcija")> Private Property FakturaArtikliPopust() As Boolean
        Get
            If _FakturaArtikliPopust = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaArtikliPopust = 1 Else _FakturaArtikliPopust = 0
            NotifyPropertyChanged("FakturaArtikliPopust")
        End Set
    End Property
    <Category("Opcija")> Private Property FakturaArtikliPopustPosto() As Boolean
        Get
            If _FakturaArtikliPopustPosto = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaArtikliPopustPosto = 1 Else _FakturaArtikliPopustPosto = 0
            NotifyPropertyChanged("FakturaArtikliPopustPosto")
        End Set
    End Property
    <Category("Opcija")> Private Property FakturaArtikliPoreznaStopa() As Boolean
        Get
            If _FakturaArtikliPoreznaStopa = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaArtikliPoreznaStopa = 1 Else _FakturaArtikliPoreznaStopa = 0
            NotifyPropertyChanged("FakturaArtikliPoreznaStopa")
        End Set
    End Property
    ''' <summary>
    ''' This property is public, unlike the column switches next to it, so the picture switch is
    ''' written and read like the other options.
    ''' </summary>
    Property FakturaArtikliSlika() As Boolean
        Get
            If _FakturaArtikliSlika = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaArtikliSlika = 1 Else _FakturaArtikliSlika = 0
            NotifyPropertyChanged("FakturaArtikliSlika")
        End Set
    End Property
    Private ReadOnly Property FakturaArtikliSlikaPozicija() As Integer
        Get
            Return 0
        End Get
    End Property
    Property FakturaArtikliSlikaVisina() As Decimal
        Get
            Return _FakturaArtikliSlikaVisina
        End Get
        Set(ByVal Value As Decimal)
            _FakturaArtikliSlikaVisina = Value
            NotifyPropertyChanged("FakturaArtikliSlikaVisina")
        End Set
    End Property
    Property FakturaArtikliSlikaAutoSize() As Integer
        Get
            Return _FakturaArtikliSlikaAutoSize
        End Get
        Set(ByVal Value As Integer)
            _FakturaArtikliSlikaAutoSize = Value
            NotifyPropertyChanged("FakturaArtikliSlikaAutoSize")
        End Set
    End Property
    <Category("Opcija")> Private Property FakturaArtikliMjera() As Boolean
        Get
            If _FakturaArtikliMjera = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaArtikliMjera = 1 Else _FakturaArtikliMjera = 0
            NotifyPropertyChanged("FakturaArtikliMjera")
        End Set
    End Property
    <Category("Opcija")> Private Property FakturaArtikliKataloski() As Boolean
        Get
            If _FakturaArtikliKataloski = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaArtikliKataloski = 1 Else _FakturaArtikliKataloski = 0
            NotifyPropertyChanged("FakturaArtikliKataloski")
        End Set
    End Property
    <Category("Opcija")> Private Property FakturaArtikliSifra() As Boolean
        Get
            If _FakturaArtikliSifra = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaArtikliSifra = 1 Else _FakturaArtikliSifra = 0
            NotifyPropertyChanged("FakturaArtikliSifra")
        End Set
    End Property
    ''' <summary>
    ''' All three MaloprodajniNacin getters compare against 0, so any nonzero byte would read True.
    ''' </summary>
    Property FakturaMaloprodajniNacin() As Boolean
        Get
            If _FakturaMaloprodajniNacin = 0 Then Return False Else Return True
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaMaloprodajniNacin = 1 Else _FakturaMaloprodajniNacin = 0
            NotifyPropertyChanged("FakturaMaloprodajniNacin")
        End Set
    End Property
    Property FakturaMaloprodajniNacinIskljuciVeleprodaja() As Boolean
        Get
            If _FakturaMaloprodajniNacinIskljuciVeleprodaja = 0 Then Return False Else Return True
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaMaloprodajniNacinIskljuciVeleprodaja = 1 Else _FakturaMaloprodajniNacinIskljuciVeleprodaja = 0
            NotifyPropertyChanged("FakturaMaloprodajniNacinIskljuciVeleprodaja")
        End Set
    End Property
    Property FakturaPredujamMaloprodajniNacin() As Boolean
        Get
            If _FakturaPredujamMaloprodajniNacin = 0 Then Return False Else Return True
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaPredujamMaloprodajniNacin = 1 Else _FakturaPredujamMaloprodajniNacin = 0
            NotifyPropertyChanged("FakturaPredujamMaloprodajniNacin")
        End Set
    End Property
    <Category("Opcija")> Private Property FakturaArtikliCijena() As Boolean
        Get
            If _FakturaArtikliCijena = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaArtikliCijena = 1 Else _FakturaArtikliCijena = 0
            NotifyPropertyChanged("FakturaArtikliCijena")
        End Set
    End Property
    <Category("Opcija")> Private Property FakturaArtikliIznos() As Boolean
        Get
            If _FakturaArtikliIznos = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaArtikliIznos = 1 Else _FakturaArtikliIznos = 0
            NotifyPropertyChanged("FakturaArtikliIznos")
        End Set
    End Property
    <Category("Opcija")> Private Property FakturaArtikliPorezIznos() As Boolean
        Get
            If _FakturaArtikliPorezIznos = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaArtikliPorezIznos = 1 Else _FakturaArtikliPorezIznos = 0
            NotifyPropertyChanged("FakturaArtikliPorezIznos")
        End Set
    End Property
    <Category("Opcija")> Private Property FakturaArtikliIznosPlusPorez() As Boolean
        Get
            If _FakturaArtikliIznosPlusPorez = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaArtikliIznosPlusPorez = 1 Else _FakturaArtikliIznosPlusPorez = 0
            NotifyPropertyChanged("OtpremnicaArtikliIznosPlusPorez")
        End Set
    End Property
    Property FakturaFooterTemeljniKapital() As Boolean
        Get
            If _FakturaFooterTemeljniKapital = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaFooterTemeljniKapital = 1 Else _FakturaFooterTemeljniKapital = 0
            NotifyPropertyChanged("FakturaFooterTemeljniKapital")
        End Set
    End Property
    Property FakturaFooterOdgovornaOsoba() As Boolean
        Get
            If _FakturaFooterOdgovornaOsoba = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaFooterOdgovornaOsoba = 1 Else _FakturaFooterOdgovornaOsoba = 0
            NotifyPropertyChanged("FakturaFooterOdgovornaOsoba")
        End Set
    End Property
    Property FakturaHeaderPDV_ID() As Boolean
        Get
            If _FakturaHeaderPDV_ID = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaHeaderPDV_ID = 1 Else _FakturaHeaderPDV_ID = 0
            NotifyPropertyChanged("FakturaHeaderPDV_ID")
        End Set
    End Property
    Property FakturaHeaderOIB() As Boolean
        Get
            If _FakturaHeaderOIB = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaHeaderOIB = 1 Else _FakturaHeaderOIB = 0
            NotifyPropertyChanged("FakturaHeaderOIB")
        End Set
    End Property
    Property FakturaFooterOIB() As Boolean
        Get
            If _FakturaFooterOIB = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaFooterOIB = 1 Else _FakturaFooterOIB = 0
            NotifyPropertyChanged("FakturaFooterOIB")
        End Set
    End Property
    Property FakturaHeaderIBAN() As Boolean
        Get
            If _FakturaHeaderIBAN = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaHeaderIBAN = 1 Else _FakturaHeaderIBAN = 0
            NotifyPropertyChanged("FakturaHeaderIBAN")
        End Set
    End Property
    Property FakturaFooterIBAN() As Boolean
        Get
            If _FakturaFooterIBAN = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaFooterIBAN = 1 Else _FakturaFooterIBAN = 0
            NotifyPropertyChanged("FakturaFooterIBAN")
        End Set
    End Property
    Property FakturaFooterMBS() As Boolean
        Get
            If _FakturaFooterMBS = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaFooterMBS = 1 Else _FakturaFooterMBS = 0
            NotifyPropertyChanged("FakturaFooterMBS")
        End Set
    End Property
    ''' <summary>
    ''' This property is public and saved, but it does not feed FakturaBrojKolona or
    ''' InitRedosljedKolona. The Dodatno columns there always start hidden.
    ''' </summary>
    Property FakturaArtikliDodatno() As Boolean
        Get
            If _FakturaArtikliDodatno = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaArtikliDodatno = 1 Else _FakturaArtikliDodatno = 0
            NotifyPropertyChanged("FakturaArtikliDodatno")
        End Set
    End Property
    Property FakturaBojaGore() As Color
        Get
            Return _FakturaBojaGore
        End Get
        Set(ByVal Value As Color)
            _FakturaBojaGore = Value
            NotifyPropertyChanged("FakturaBojaGore")
        End Set
    End Property
    Property IspisFakturaBojaVrh() As Color
        Get
            Return _IspisFakturaBojaVrh
        End Get
        Set(ByVal Value As Color)
            _IspisFakturaBojaVrh = Value
            NotifyPropertyChanged("IspisFakturaBojaVrh")
        End Set
    End Property
    ''' <summary>
    ''' Border widths are Decimals and go through OA currency in the XML. For example, 1 is written
    ''' as "10000".
    ''' </summary>
    Property FakturaRuboviSirina() As Decimal
        Get
            Return _FakturaRuboviSirina
        End Get
        Set(ByVal Value As Decimal)
            _FakturaRuboviSirina = Value
            NotifyPropertyChanged("FakturaRuboviSirina")
        End Set
    End Property
    Property FakturaArtikliDodatnoCrtaSirina() As Decimal
        Get
            Return _FakturaArtikliDodatnoCrtaSirina
        End Get
        Set(ByVal Value As Decimal)
            _FakturaArtikliDodatnoCrtaSirina = Value
            NotifyPropertyChanged("FakturaArtikliDodatnoCrtaSirina")
        End Set
    End Property
    Property FakturaMargineDesno() As Decimal
        Get
            Return _FakturaMargineDesno
        End Get
        Set(ByVal Value As Decimal)
            _FakturaMargineDesno = Value
            NotifyPropertyChanged("FakturaMargineDesno")
        End Set
    End Property
    Property FakturaMargineLijevo() As Decimal
        Get
            Return _FakturaMargineLijevo
        End Get
        Set(ByVal Value As Decimal)
            _FakturaMargineLijevo = Value
            NotifyPropertyChanged("FakturaMargineLijevo")
        End Set
    End Property
    Property FakturaLogoSirina() As Decimal
        Get
            Return _FakturaLogoSirina
        End Get
        Set(ByVal Value As Decimal)
            _FakturaLogoSirina = Value
            NotifyPropertyChanged("FakturaLogoSirina")
        End Set
    End Property
    Property FakturaLogoVisina() As Decimal
        Get
            Return _FakturaLogoVisina
        End Get
        Set(ByVal Value As Decimal)
            _FakturaLogoVisina = Value
            NotifyPropertyChanged("FakturaLogoVisina")
        End Set
    End Property
    Property FakturaLogoDoleSirina() As Decimal
        Get
            Return _FakturaLogoDoleSirina
        End Get
        Set(ByVal Value As Decimal)
            _FakturaLogoDoleSirina = Value
            NotifyPropertyChanged("FakturaLogoDoleSirina")
        End Set
    End Property
    Property FakturaLogoDoleVisina() As Decimal
        Get
            Return _FakturaLogoDoleVisina
        End Get
        Set(ByVal Value As Decimal)
            _FakturaLogoDoleVisina = Value
            NotifyPropertyChanged("FakturaLogoDoleVisina")
        End Set
    End Property
    Property FakturaArtikliSirina() As Decimal
        Get
            Return _FakturaArtikliSirina
        End Get
        Set(ByVal Value As Decimal)
            _FakturaArtikliSirina = Value
            NotifyPropertyChanged("FakturaArtikliSirina")
        End Set
    End Property
    Property FakturaVrhSirina() As Decimal
        Get
            Return _FakturaVrhSirina
        End Get
        Set(ByVal Value As Decimal)
            _FakturaVrhSirina = Value
            NotifyPropertyChanged("FakturaVrhSirina")
        End Set
    End Property
    Property FakturaArtikliRazmak() As Decimal
        Get
            Return _FakturaArtikliRazmak
        End Get
        Set(ByVal Value As Decimal)
            _FakturaArtikliRazmak = Value
            NotifyPropertyChanged("FakturaArtikliRazmak")
        End Set
    End Property
    Property FakturaGornjaSirina() As Decimal
        Get
            Return _FakturaGornjaSirina
        End Get
        Set(ByVal Value As Decimal)
            _FakturaGornjaSirina = Value
            NotifyPropertyChanged("FakturaGornjaSirina")
        End Set
    End Property
    Property IspisFakturaBojaRubovi() As Color
        Get
            Return _IspisFakturaBojaRubovi
        End Get
        Set(ByVal Value As Color)
            _IspisFakturaBojaRubovi = Value
            NotifyPropertyChanged("IspisFakturaBojaRubovi")
        End Set
    End Property
    Property IspisFakturaBojaDole() As Color
        Get
            Return _IspisFakturaBojaDole
        End Get
        Set(ByVal Value As Color)
            _IspisFakturaBojaDole = Value
            NotifyPropertyChanged("IspisFakturaBojaDole")
        End Set
    End Property
    Property IspisFakturaBojaArtikli() As Color
        Get
            Return _IspisFakturaBojaArtikli
        End Get
        Set(ByVal Value As Color)
            _IspisFakturaBojaArtikli = Value
            NotifyPropertyChanged("IspisFakturaBojaArtikli")
        End Set
    End Property
    Property FakturaDonjaSirina() As Decimal
        Get
            Return _FakturaDonjaSirina
        End Get
        Set(ByVal Value As Decimal)
            _FakturaDonjaSirina = Value
            NotifyPropertyChanged("FakturaDonjaSirina")
        End Set
    End Property
    Property FakturaIspisBanka() As Boolean
        Get
            If _FakturaIspisBanka = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaIspisBanka = 1 Else _FakturaIspisBanka = 0
            NotifyPropertyChanged("FakturaIspisBanka")
        End Set
    End Property
    Property FakturaGraniceArtikli() As Boolean
        Get
            If _FakturaGraniceArtikli = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaGraniceArtikli = 1 Else _FakturaGraniceArtikli = 0
            NotifyPropertyChanged("FakturaGraniceArtikli")
        End Set
    End Property
    Property FakturaGraniceDole() As Boolean
        Get
            If _FakturaGraniceDole = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaGraniceDole = 1 Else _FakturaGraniceDole = 0
            NotifyPropertyChanged("FakturaGraniceDole")
        End Set
    End Property
    Property FakturaGraniceRubovi() As Boolean
        Get
            If _FakturaGraniceRubovi = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaGraniceRubovi = 1 Else _FakturaGraniceRubovi = 0
            NotifyPropertyChanged("FakturaGraniceRubovi")
        End Set
    End Property
    Property FakturaGraniceTop() As Boolean
        Get
            If _FakturaGraniceTop = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaGraniceTop = 1 Else _FakturaGraniceTop = 0
            NotifyPropertyChanged("FakturaGraniceTop")
        End Set
    End Property
    Property FakturaGraniceGore() As Boolean
        Get
            If _FakturaGraniceGore = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaGraniceGore = 1 Else _FakturaGraniceGore = 0
            NotifyPropertyChanged("FakturaGraniceGore")
        End Set
    End Property
    <Category("Opcija")> Private Property FakturaArtikliRabatPosto() As Boolean
        Get
            If _FakturaArtikliRabatPosto = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaArtikliRabatPosto = 1 Else _FakturaArtikliRabatPosto = 0
            NotifyPropertyChanged("FakturaArtikliRabatPosto")
        End Set
    End Property
    Property FakturaIspisMail() As Boolean
        Get
            If _FakturaIspisMail = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaIspisMail = 1 Else _FakturaIspisMail = 0
            NotifyPropertyChanged("FakturaIspisMail")
        End Set
    End Property
    Property FakturaIspisMobitel() As Boolean
        Get
            If _FakturaIspisMobitel = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaIspisMobitel = 1 Else _FakturaIspisMobitel = 0
            NotifyPropertyChanged("FakturaIspisMobitel")
        End Set
    End Property
    Property FakturaIspisTelefon() As Boolean
        Get
            If _FakturaIspisTelefon = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaIspisTelefon = 1 Else _FakturaIspisTelefon = 0
            NotifyPropertyChanged("FakturaIspisTelefon")
        End Set
    End Property
    Property FakturaIspisFax() As Boolean
        Get
            If _FakturaIspisFax = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaIspisFax = 1 Else _FakturaIspisFax = 0
            NotifyPropertyChanged("FakturaIspisFax")
        End Set
    End Property
    Property FakturaIspisKontaktTvrtka() As Boolean
        Get
            If _FakturaIspisKontaktTvrtka = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaIspisKontaktTvrtka = 1 Else _FakturaIspisKontaktTvrtka = 0
            NotifyPropertyChanged("FakturaIspisKontaktTvrtka")
        End Set
    End Property
    Property FakturaIspisMBTvrtke() As Boolean
        Get
            If _FakturaIspisMBTvrtke = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaIspisMBTvrtke = 1 Else _FakturaIspisMBTvrtke = 0
            NotifyPropertyChanged("FakturaIspisMBTvrtke")
        End Set
    End Property
    Property FakturaIspisZiroTvrtka() As Boolean
        Get
            If _FakturaIspisZiroTvrtka = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaIspisZiroTvrtka = 1 Else _FakturaIspisZiroTvrtka = 0
            NotifyPropertyChanged("FakturaIspisZiroTvrtka")
        End Set
    End Property
    Property FakturaIspisSjedisteDrzava() As Boolean
        Get
            If _FakturaIspisSjedisteDrzava = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaIspisSjedisteDrzava = 1 Else _FakturaIspisSjedisteDrzava = 0
            NotifyPropertyChanged("FakturaIspisSjedisteDrzava")
        End Set
    End Property
    Property FakturaIspisSjedisteTvrtka() As Boolean
        Get
            If _FakturaIspisSjedisteTvrtka = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaIspisSjedisteTvrtka = 1 Else _FakturaIspisSjedisteTvrtka = 0
            NotifyPropertyChanged("FakturaIspisSjedisteTvrtka")
        End Set
    End Property
    Property FakturaIspisAdresaTvrtka() As Boolean
        Get
            If _FakturaIspisAdresaTvrtka = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaIspisAdresaTvrtka = 1 Else _FakturaIspisAdresaTvrtka = 0
            NotifyPropertyChanged("FakturaIspisAdresaTvrtka")
        End Set
    End Property
    Property FakturaIspisNazivTvrtka() As Boolean
        Get
            If _FakturaIspisNazivTvrtka = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaIspisNazivTvrtka = 1 Else _FakturaIspisNazivTvrtka = 0
            NotifyPropertyChanged("FakturaIspisNazivTvrtka")
        End Set
    End Property
    ''' <summary>
    ''' The field is an Integer, and any nonzero value reads as True.
    ''' </summary>
    Property FakturaAutoLogoSize() As Boolean
        Get
            If _FakturaAutoLogoSize = 0 Then Return False Else Return True
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaAutoLogoSize = 1 Else _FakturaAutoLogoSize = 0
            NotifyPropertyChanged("FakturaAutoLogoSize")
        End Set
    End Property
    ''' <summary>
    ''' Backed by an Integer, like FakturaAutoLogoSize, and any nonzero value reads as True.
    ''' </summary>
    Property FakturaAutoPecatSize() As Boolean
        Get
            If _FakturaAutoPecatSize = 0 Then Return False Else Return True
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaAutoPecatSize = 1 Else _FakturaAutoPecatSize = 0
            NotifyPropertyChanged("FakturaAutoPecatSize")
        End Set
    End Property
    Property FakturaOIBPartnerLijevo() As Boolean
        Get
            If _FakturaOIBPartnerLijevo = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaOIBPartnerLijevo = 1 Else _FakturaOIBPartnerLijevo = 0
            NotifyPropertyChanged("FakturaOIBPartnerLijevo")
        End Set
    End Property
    Property FakturaZaglavljeTekst() As Integer
        Get
            Return _FakturaZaglavljeTekst
        End Get
        Set(ByVal Value As Integer)
            _FakturaZaglavljeTekst = Value
        End Set
    End Property
    Property FakturaZaglavljeLogo() As Integer
        Get
            Return _FakturaZaglavljeLogo
        End Get
        Set(ByVal Value As Integer)
            _FakturaZaglavljeLogo = Value
            NotifyPropertyChanged("FakturaZaglavljeLogo")
        End Set
    End Property
    ''' <summary>
    ''' Kept as a Byte rather than a switch, so it is saved and loaded as its number.
    ''' </summary>
    Property RacunR1() As Byte
        Get
            Return _RacunR1
        End Get
        Set(ByVal Value As Byte)
            _RacunR1 = Value
            NotifyPropertyChanged("RacunR1")
        End Set
    End Property
    Property RacunTXTDodatni() As String
        Get
            Return _RacunTXTDodatni
        End Get
        Set(ByVal Value As String)
            _RacunTXTDodatni = Value
            NotifyPropertyChanged("RacunTXTDodatni")
        End Set
    End Property
    Property FakturaPredujamTekstPrijeArtikala() As String
        Get
            Return _FakturaPredujamTekstPrijeArtikala
        End Get
        Set(ByVal Value As String)
            _FakturaPredujamTekstPrijeArtikala = Value
            NotifyPropertyChanged("FakturaPredujamTekstPrijeArtikala")
        End Set
    End Property
    Property FakturaPredujamTekstPoslijeArtikala() As String
        Get
            Return _FakturaPredujamTekstPoslijeArtikala
        End Get
        Set(ByVal Value As String)
            _FakturaPredujamTekstPoslijeArtikala = Value
            NotifyPropertyChanged("FakturaPredujamTekstPoslijeArtikala")
        End Set
    End Property
    Property FakturaLOGO() As Boolean
        Get
            If _FakturaLOGO = 0 Then Return False Else Return True
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaLOGO = 1 Else _FakturaLOGO = 0
            NotifyPropertyChanged("FakturaLOGO")
        End Set
    End Property
    Property FakturaLOGO_DOLE() As Boolean
        Get
            If _FakturaLOGO_DOLE = 0 Then Return False Else Return True
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaLOGO_DOLE = 1 Else _FakturaLOGO_DOLE = 0
            NotifyPropertyChanged("FakturaLOGO_DOLE")
        End Set
    End Property
    Property FakturaDoleAutoLogoSize() As Boolean
        Get
            If _FakturaDoleAutoLogoSize = 0 Then Return False Else Return True
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaDoleAutoLogoSize = 1 Else _FakturaDoleAutoLogoSize = 0
            NotifyPropertyChanged("FakturaDoleAutoLogoSize")
        End Set
    End Property
    ''' <summary>
    ''' FakturaPECAT and FakturaDatumOtprema compare against 0, like the logo switches.
    ''' </summary>
    Property FakturaPECAT() As Boolean
        Get
            If _FakturaPECAT = 0 Then Return False Else Return True
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaPECAT = 1 Else _FakturaPECAT = 0
            NotifyPropertyChanged("FakturaPECAT")
        End Set
    End Property
    Property FakturaDatumOtprema() As Boolean
        Get
            If _FakturaDatumOtprema = 0 Then Return False Else Return True
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaDatumOtprema = 1 Else _FakturaDatumOtprema = 0
            NotifyPropertyChanged("FakturaDatumOtprema")
        End Set
    End Property
    Property FakturaPecatPozicija() As Integer
        Get
            Return _FakturaPecatPozicija
        End Get
        Set(ByVal Value As Integer)
            _FakturaPecatPozicija = Value
            NotifyPropertyChanged("FakturaPecatPozicija")
        End Set
    End Property
    Property FakturaPecatSirina() As Decimal
        Get
            Return _FakturaPecatSirina
        End Get
        Set(ByVal Value As Decimal)
            _FakturaPecatSirina = Value
            NotifyPropertyChanged("FakturaPecatSirina")
        End Set
    End Property
    Property FakturaPecatVisina() As Decimal
        Get
            Return _FakturaPecatVisina
        End Get
        Set(ByVal Value As Decimal)
            _FakturaPecatVisina = Value
            NotifyPropertyChanged("FakturaPecatVisina")
        End Set
    End Property
    Property FakturaNacinPlacanjaPozicija() As Integer
        Get
            Return _FakturaNacinPlacanjaPozicija
        End Get
        Set(ByVal Value As Integer)
            _FakturaNacinPlacanjaPozicija = Value
            NotifyPropertyChanged("FakturaNacinPlacanjaPozicija")
        End Set
    End Property
    Property FakturaNacinPlacanja() As Boolean
        Get
            If _FakturaNacinPlacanja = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaNacinPlacanja = 1 Else _FakturaNacinPlacanja = 0
            NotifyPropertyChanged("FakturaNacinPlacanja")
        End Set
    End Property
    Property FakturaUkupnoBold() As Boolean
        Get
            If _FakturaUkupnoBold = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaUkupnoBold = 1 Else _FakturaUkupnoBold = 0
            NotifyPropertyChanged("FakturaUkupnoBold")
        End Set
    End Property
    Property FakturaArtikliDodatnoCrtaBoja() As Color
        Get
            Return _FakturaArtikliDodatnoCrtaBoja
        End Get
        Set(ByVal Value As Color)
            _FakturaArtikliDodatnoCrtaBoja = Value
            NotifyPropertyChanged("FakturaArtikliDodatnoCrtaBoja")
        End Set
    End Property
    <Category("Opcija")> Private Property FakturaRedosljedNazivSifra() As Byte
        Get
            Return _FakturaRedosljedNazivSifra
        End Get
        Set(ByVal Value As Byte)
            _FakturaRedosljedNazivSifra = Value
            NotifyPropertyChanged("FakturaRedosljedNazivSifra")
        End Set
    End Property
    Property FakturaIspisSlovima() As Boolean
        Get
            If _FakturaIspisSlovima = 0 Then Return False Else Return True
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaIspisSlovima = 1 Else _FakturaIspisSlovima = 0
            NotifyPropertyChanged("FakturaIspisSlovima")
        End Set
    End Property
    Property FakturaInozemniIspisSlovima() As Boolean
        Get
            If _FakturaInozemniIspisSlovima = 0 Then Return False Else Return True
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaInozemniIspisSlovima = 1 Else _FakturaInozemniIspisSlovima = 0
            NotifyPropertyChanged("FakturaInozemniIspisSlovima")
        End Set
    End Property
    Property FakturaInozemniSWIFT() As Boolean
        Get
            If _FakturaInozemniSWIFT = 0 Then Return False Else Return True
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaInozemniSWIFT = 1 Else _FakturaInozemniSWIFT = 0
            NotifyPropertyChanged("FakturaInozemniSWIFT")
        End Set
    End Property
    Property FakturaInozemniIBAN() As Boolean
        Get
            If _FakturaInozemniIBAN = 0 Then Return False Else Return True
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaInozemniIBAN = 1 Else _FakturaInozemniIBAN = 0
            NotifyPropertyChanged("FakturaInozemniIBAN")
        End Set
    End Property
    Property FakturaInozemniDevizniRacun() As Boolean
        Get
            If _FakturaInozemniDevizniRacun = 0 Then Return False Else Return True
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaInozemniDevizniRacun = 1 Else _FakturaInozemniDevizniRacun = 0
            NotifyPropertyChanged("FakturaInozemniDevizniRacun")
        End Set
    End Property
    Property FakturaInozemniTecaj() As Boolean
        Get
            If _FakturaInozemniTecaj = 0 Then Return False Else Return True
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaInozemniTecaj = 1 Else _FakturaInozemniTecaj = 0
            NotifyPropertyChanged("FakturaInozemniTecaj")
        End Set
    End Property
    Property FakturaInozemniTecajIstiRed() As Boolean
        Get
            If _FakturaInozemniTecajIstiRed = 0 Then Return False Else Return True
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaInozemniTecajIstiRed = 1 Else _FakturaInozemniTecajIstiRed = 0
            NotifyPropertyChanged("FakturaInozemniTecajIstiRed")
        End Set
    End Property
    Property FakturaMargine() As Boolean
        Get
            If _FakturaMargine = 0 Then Return False Else Return True
        End Get
        Set(ByVal Value As Boolean)
            ' The field is written first, so that when NotFakturaMargine's notice fires on the
            ' next line, its getter already returns the new negation.
            If Value = True Then _FakturaMargine = 1 Else _FakturaMargine = 0
            ' Assigning NotFakturaMargine only raises its change notice. The value assigned is
            ' ignored, and the getter works it out again from FakturaMargine.
            NotFakturaMargine = True
            NotifyPropertyChanged("FakturaMargine")
        End Set
    End Property
    ''' <summary>
    ''' Always the negation of FakturaMargine. The Category attribute keeps it out of the attribute
    ''' load.
    ''' </summary>
    <Category("Opcija")> Property NotFakturaMargine() As Boolean
        Get
            ' This property has no field. The value is worked out on each read, so it always
            ' matches the current FakturaMargine.
            Return Not FakturaMargine
        End Get
        Set(ByVal Value As Boolean)
            ' Setting this property from a bound control therefore leaves everything as it was and
            ' just raises the notice again.
            NotifyPropertyChanged("NotFakturaMargine")
        End Set
    End Property
    Property FakturaTekstPrijeArtikala() As String
        Get
            Return _FakturaTekstPrijeArtikala
        End Get
        Set(ByVal Value As String)
            _FakturaTekstPrijeArtikala = Value
            NotifyPropertyChanged("FakturaTekstPrijeArtikala")
        End Set
    End Property
    Property FakturaTesktIspredDatumaBool() As Boolean
        Get
            ' Any value above 0 reads as True.
            Return _FakturaTesktIspredDatumaBool > 0
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturaTesktIspredDatumaBool = 1 Else _FakturaTesktIspredDatumaBool = 0
            NotifyPropertyChanged("FakturaTesktIspredDatumaBool")
        End Set
    End Property
    Property FakturaTesktIspredDatuma() As String
        Get
            Return _FakturaTesktIspredDatuma
        End Get
        Set(ByVal Value As String)
            _FakturaTesktIspredDatuma = Value
            NotifyPropertyChanged("FakturaTesktIspredDatuma")
        End Set
    End Property
    ''' <summary>
    ''' Reads any value above 0 as True. With its default of 1, a new template reads True.
    ''' </summary>
    Property IspisRekapitulacijaPoreza() As Boolean
        Get
            Return _IspisRekapitulacijaPoreza > 0
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _IspisRekapitulacijaPoreza = 1 Else _IspisRekapitulacijaPoreza = 0
            NotifyPropertyChanged("IspisRekapitulacijaPoreza")
        End Set
    End Property
    ''' <summary>
    ''' Stored with no lower bound, so 0 or a negative count is kept and saved as it is.
    ''' </summary>
    Property FaktureIspisBrojKopija() As Integer
        Get
            Return _FaktureIspisBrojKopija
        End Get
        Set(ByVal Value As Integer)
            _FaktureIspisBrojKopija = Value
            NotifyPropertyChanged("FaktureIspisBrojKopija")
        End Set
    End Property
    Property FaktureIzradio() As Boolean
        Get
            If _FaktureIzradio = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FaktureIzradio = 1 Else _FaktureIzradio = 0
            NotifyPropertyChanged("FaktureIzradio")
        End Set
    End Property
    Property FakturePoslovnaJedinica() As Boolean
        Get
            If _FakturePoslovnaJedinica = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _FakturePoslovnaJedinica = 1 Else _FakturePoslovnaJedinica = 0
            NotifyPropertyChanged("FakturePoslovnaJedinica")
        End Set
    End Property
    Property FakturePoslovnaJedinicaTekst() As String
        Get
            Return _FakturePoslovnaJedinicaTekst
        End Get
        Set(ByVal Value As String)
            _FakturePoslovnaJedinicaTekst = Value
            NotifyPropertyChanged("FakturePoslovnaJedinicaTekst")
        End Set
    End Property
    ''' <summary>
    ''' PropertyType.ToString names this nested enum "Tipovi.Class1+DocumentContentAlign", with a
    ''' plus sign. That is the exact text the enum cases in XmlOpcije and UcitajOpcije test for.
    ''' </summary>
    Property QRFiskalizacijaPozicija() As Tipovi.Class1.DocumentContentAlign
        Get
            Return _QRFiskalizacijaPozicija
        End Get
        Set(ByVal Value As Tipovi.Class1.DocumentContentAlign)
            _QRFiskalizacijaPozicija = Value
            NotifyPropertyChanged("QRFiskalizacijaPozicija")
        End Set
    End Property
    ''' <summary>
    ''' Sets every public property that carries DefaultValueAttribute to the attribute's value.
    ''' Attributes on fields are not seen.
    ''' </summary>
    Function PropertySetDefault() As Boolean
        ' Holds the custom attributes of one property at a time. It is replaced on each pass of
        ' the loop.
        Dim objs() As Object

        ' GetProperties without flags returns public instance and static properties, including
        ' those inherited from BarcodePredlozak. Private properties, such as the column switches,
        ' are never reset here.
        For Each pin As Reflection.PropertyInfo In Me.GetType.GetProperties
            ' False excludes attributes inherited from base class declarations.
            objs = pin.GetCustomAttributes(False)
            ' Of the properties declared in this class, only IspisHUB carries
            ' DefaultValueAttribute. Here the call sets it to False through its setter, which
            ' writes 0 and raises its notice.
            If objs.Length > 0 Then
                For i As Integer = 0 To objs.Length - 1
                    If TypeOf objs(i) Is DefaultValueAttribute Then
                        ' If the attribute value does not fit the property type, SetValue throws.
                        ' Nothing here catches it, so the exception reaches the caller.
                        pin.SetValue(Me, CType(objs(i), DefaultValueAttribute).Value, Nothing)
                    End If

                Next
            End If
        Next
    End Function
    ''' <summary>
    ''' Maps an option name from another document type's template onto a property of this class.
    ''' Returns Nothing when nothing matches.
    ''' </summary>
    Private Function PrevediOpciju(name As String) As Reflection.PropertyInfo
        Dim OpcijaProperty As Reflection.PropertyInfo = Nothing
        ' Any exception here leaves Nothing, and the caller then ignores the attribute.
        Try
            ' Option Compare Text makes these Case matches ignore case. The listed names have an
            ' invoice counterpart that the word replacement below would not reach.
            Select Case name
                ' The general word swap would turn "OtpremniceIzradioTekst" into
                ' "FaktureIzradioTekst", which is not a property, so these names are mapped by
                ' hand.
                Case "NarudzbeniceIzradioTekst", "OtpremniceIzradioTekst"
                    OpcijaProperty = Me.GetType.GetProperty("FaktureIzradio")
                ' The swap would give names such as "FakturaTXTDodatni", which is not a property.
                ' The invoice counterpart is RacunTXTDodatni.
                Case "NarudzbenicaTekstPoslijeArtikala", "PonudaTXTDodatni", "OtpremnicaTXTDodatni"
                    OpcijaProperty = Me.GetType.GetProperty("RacunTXTDodatni")
                ' "SjedisteDatumOtpremnica" would become "SjedisteDatumFaktura", but the invoice
                ' property is SjedisteDatumRacun.
                Case "SjedisteDatumNarudzbenica", "SjedisteDatumOtpremnica"
                    OpcijaProperty = Me.GetType.GetProperty("SjedisteDatumRacun")
                ' "IspisPonudaBojaGore" would become "IspisFakturaBojaGore", while the invoice
                ' property is FakturaBojaGore, without the Ispis prefix.
                Case "IspisNarudzbenicaBojaGore", "IspisPonudaBojaGore"
                    OpcijaProperty = Me.GetType.GetProperty("FakturaBojaGore")
                ' The swap would give "FaktureIspisMaloprodaja", which does not exist here.
                Case "PonudeIspisMaloprodaja"
                    OpcijaProperty = Me.GetType.GetProperty("FakturaMaloprodajniNacin")
                ' This is a separate Case from the SjedisteDatum pair above, but it ends at the
                ' same property.
                Case "SjedisteDatumPonuda"
                    OpcijaProperty = Me.GetType.GetProperty("SjedisteDatumRacun")
                ' The swap would give "IspisRekapitulacijaPorezaFakture". The invoice property has
                ' no suffix.
                Case "IspisRekapitulacijaPorezaPonude"
                    OpcijaProperty = Me.GetType.GetProperty("IspisRekapitulacijaPoreza")

                ' A swapped name that is not a public property yields Nothing. For example,
                ' "OtpremnicaArtikliSifra" becomes "FakturaArtikliSifra", which is Private, so the
                ' attribute is ignored. A lower-case "ponuda" inside a name is not replaced at
                ' all.
                Case Else
                    ' The general rule turns "Otpremnica", "Ponuda" and "Narudzbenica" into
                    ' "Faktura", and "Otpremnice", "Ponude" and "Narudzbenice" into "Fakture". For
                    ' example, "PonudeIspisBrojKopija" becomes "FaktureIspisBrojKopija".
                    ' String.Replace and GetProperty are case-sensitive, unlike the Case matches
                    ' above.
                    OpcijaProperty = Me.GetType.GetProperty(name.Replace("Otpremnica", "Faktura").Replace("Ponuda", "Faktura").Replace("Narudzbenica", "Faktura").Replace("Otpremnice", "Fakture").Replace("Ponude", "Fakture").Replace("Narudzbenice", "Fakture"))
            End Select

            ' Titles are never carried over. A name that maps onto NaslovFaktura or
            ' NaslovFakturaMalo, for example "NaslovPonuda", is dropped so the invoice keeps its
            ' own title.
            If OpcijaProperty IsNot Nothing AndAlso (OpcijaProperty.Name = "NaslovFaktura" Or OpcijaProperty.Name = "NaslovFakturaMalo") Then OpcijaProperty = Nothing
        Catch ex As Exception
        End Try
        Return OpcijaProperty
    End Function
    ''' <summary>
    ''' Fills this template from XML of the form XmlOpcije writes. When UcitavamIzPredloska is set,
    ''' names without a matching property are translated from other document types through
    ''' PrevediOpciju. Returns False when the XML cannot be parsed or the option element cannot be
    ''' read.
    ''' </summary>
    Function UcitajOpcije(strXml As String, UcitavamIzPredloska As Boolean) As Boolean
        Try
            ' -1 marks "not present in the XML". Until it is replaced, the PrimateljPDVID getter
            ' reads it as False.
            _PrimateljPDVID = -1
            ' LoadXml throws on empty or malformed text. The outer Catch then returns False, and
            ' no attribute from that text is applied.
            Dim xmlDoc As New Xml.XmlDocument
            xmlDoc.LoadXml(strXml)
            Dim RootNode As Xml.XmlNode
            ' Option Compare Text makes this comparison ignore case. The InnerText of an
            ' XmlDeclaration is the text between "<?xml" and "?>". Only a declaration reading
            ' exactly version="1.0" standalone="yes" is stepped over to reach the root at index 1.
            ' Any other declaration stays as RootNode. It has no children, so nNode below is
            ' Nothing, reading its attributes throws, and the function returns False.
            If xmlDoc.ChildNodes(0).InnerText = "version=""1.0"" standalone=""yes""" Then
                ' After the matching declaration, index 1 is the root element.
                RootNode = xmlDoc.ChildNodes(1)
            Else
                ' XmlOpcije writes no declaration, so for its output index 0 is already the root
                ' element.
                RootNode = xmlDoc.ChildNodes(0)
            End If
            ' Only the first element under the root carries the option attributes. HUB data and
            ' column order are read from the whole document further down.
            Dim nNode As Xml.XmlNode = RootNode.ChildNodes(0)
            Dim propinfo As Reflection.PropertyInfo
            ' XML forbids two attributes with the same name, so LoadXml has already rejected such
            ' input. A translated name can still land on a property that another attribute also
            ' fills. In that case the attribute later in document order wins.
            For Each atr As Xml.XmlAttribute In nNode.Attributes ' iteracija kroz sve Atributes od nNode Stavki
                ' Each attribute has its own Try. One value that fails to convert skips only that
                ' attribute, the rest still load, and the result stays True.
                Try
                    ' GetProperty compares names with case, so an attribute named "fakturalogo"
                    ' finds nothing directly.
                    propinfo = Me.GetType.GetProperty(atr.Name)
                    ' Translation runs only when the exact name found nothing, so a name that
                    ' already matches a property is never rewritten.
                    If UcitavamIzPredloska = True AndAlso propinfo Is Nothing Then propinfo = PrevediOpciju(atr.Name)
                    ' Properties with any custom attribute, such as Category or DefaultValue, are
                    ' skipped, so IspisHUB, NotFakturaMargine and PredlozakHUB never load from
                    ' attributes. ReadOnly properties fail CanWrite. GetProperty without binding
                    ' flags finds only public properties, so the Private column switches are never
                    ' set from XML.
                    If propinfo IsNot Nothing AndAlso propinfo.GetCustomAttributes(False).Length = 0 AndAlso propinfo.CanWrite Then
                        Select Case propinfo.PropertyType.ToString
                            ' An empty attribute loads as an empty string.
                            Case "System.String" : propinfo.SetValue(Me, atr.Value, Nothing)
                            ' CBool accepts "True"/"False", which XmlOpcije writes, and also
                            ' numeric text, where any nonzero value is True.
                            Case "System.Boolean" : propinfo.SetValue(Me, CBool(atr.Value), Nothing)
                            ' CByte throws for values outside 0 to 255, so such an attribute is
                            ' skipped.
                            Case "System.Byte" : propinfo.SetValue(Me, CByte(atr.Value), Nothing)
                            ' CInt rounds fractional text, so "2.5" loads as 2. Decimal text goes
                            ' through CLng in the same way: "2.5" becomes 2 and then loads as
                            ' 0.0002.
                            Case "System.Int32" : propinfo.SetValue(Me, CInt(atr.Value), Nothing)
                            ' Decimals are stored as OLE Automation currency, which is the value
                            ' times 10,000 as a whole number. For example, "25000" loads as 2.5
                            ' and "5000" as 0.5.
                            Case "System.Decimal" : propinfo.SetValue(Me, Decimal.FromOACurrency(CLng(atr.Value)), Nothing)
                            Case "System.Drawing.Color"
                                ' Colours are saved as "A;R;G;B", so Color.Black is "255;0;0;0".
                                ' Any other part count leaves the colour unchanged. A non-numeric
                                ' part, or a part outside 0 to 255 (which Color.FromArgb rejects),
                                ' throws, and the attribute is skipped.
                                Dim data() As String = atr.Value.Split(";".ToCharArray)
                                If data.Length = 4 Then
                                    Dim A As Integer = CInt(data(0))
                                    Dim R As Integer = CInt(data(1))
                                    Dim G As Integer = CInt(data(2))
                                    Dim B As Integer = CInt(data(3))
                                    ' The values are passed in A, R, G, B order, the same order
                                    ' XmlOpcije writes them in.
                                    propinfo.SetValue(Me, System.Drawing.Color.FromArgb(A, R, G, B), Nothing)
                                End If
                            Case "System.Drawing.Font"
                                ' A font that cannot be decoded comes back as Nothing, and the
                                ' font already in place is kept.
                                Dim ftx As Font = FontUcitajFont(atr.Value.ToString)
                                If ftx IsNot Nothing Then propinfo.SetValue(Me, ftx, Nothing)
                            ' Only these two enum types have their own case, and the value is
                            ' taken from its integer text.
                            Case "Tipovi.Class1+PredlozakOrientation", "Tipovi.Class1+DocumentContentAlign"
                                ' An enum is set from its integer value. Any failure leaves the
                                ' current value.
                                Try : propinfo.SetValue(Me, CInt(atr.Value), Nothing) : Catch ex As Exception : End Try
                            Case "System.DateTime"
                                ' The text must be the Int64 that Date.FromBinary expects, as
                                ' XmlOpcije writes it. Anything else keeps the current value.
                                Try : propinfo.SetValue(Me, Date.FromBinary(CLng(atr.Value)), Nothing) : Catch ex As Exception : End Try
                            ' The column list is not an attribute; ReadRedosljedXml handles it
                            ' below.
                            Case "Baza.SortableBindingList`1[Baza.Kolona]"
                            Case Else
                                ' SetValue does not convert a string to another type. For any
                                ' other property type this throws, and the attribute is skipped.
                                propinfo.SetValue(Me, atr.Value, Nothing)
                        End Select
                    End If
                Catch ex As Exception
                End Try
            Next
            'Ako postoji HUB'
            If RootNode("HUB") IsNot Nothing Then
                ' A HUB element under the root holds the HUB data, which XmlOpcije writes only
                ' when HUB printing is on.
                PredlozakHUB.UcitajOpcije(xmlDoc)
                ' PredlozakHUB receives the whole document, not only the HUB element. The field is
                ' set directly, so IspisHUB raises no notice.
                _IspisHUB = 1
            Else
                ' Without HUB data, HUB printing is switched off whatever an earlier load had set.
                _IspisHUB = 0
            End If
            ' This runs after the attribute loop, so column order is read even when some
            ' attributes failed. An exception thrown here fails the whole load.
            ReadRedosljedXml(xmlDoc)
            ' True means parsing, the HUB step and the column read all succeeded. Single
            ' attributes that failed to convert do not change it.
            UcitajOpcije = True
        Catch ex As Exception
            ' On failure, the attributes applied before the exception stay in place, because
            ' nothing is rolled back.
            UcitajOpcije = False
        End Try
        ' This runs after the Try, so even a failed load takes the company PDV ID setting when the
        ' XML did not supply one.
        If _PrimateljPDVID = -1 Then PrimateljPDVID = bOpcijeTvrtka.PartnerIspisPDV_ID
        ' If the name font is Nothing, it falls back to the same Font instance as FakturaFontV.
        If _FakturaFontVNaziv Is Nothing Then _FakturaFontVNaziv = _FakturaFontV

        ' If the list is empty after reading the document, for example because the XML had no
        ' column data, the default columns are built from the current switch fields.
        If RedosljedKolona.Count = 0 Then InitRedosljedKolona()
        ' Handlers are attached after the list is final, so later column edits set ImaPromijene.
        AddHandlerRedosljedKolona()
    End Function
    ''' <summary>
    ''' Writes the public writable properties as attributes. It is the reverse of UcitajOpcije.
    ''' </summary>
    Function XmlOpcije() As String
        ' GetProperties returns no fixed order, so attribute order can differ between runs.
        ' UcitajOpcije looks each name up and does not depend on that order.
        Dim Rs As String = String.Empty, pInf As Reflection.PropertyInfo = Nothing, pInfAtr As Reflection.PropertyInfo() = Me.GetType.GetProperties
        ' The options go as attributes of the first element under <root>, which is the node
        ' UcitajOpcije reads them from.
        Dim xmlDoc As New Xml.XmlDocument : xmlDoc.LoadXml("<root></root>")
        ' The root element is named root, and UcitajOpcije reaches it by position, not by name.
        Dim root As Xml.XmlElement = xmlDoc.DocumentElement ' kreiran root'
        ' Opcije is appended first, so it stays the first child that UcitajOpcije reads. The
        ' column order and the HUB element must come after it.
        Dim eL As Xml.XmlElement = xmlDoc.CreateElement("Opcije") : root.AppendChild(eL)    ' kreiran nODN'
        Dim atxr As Xml.XmlAttribute, cl As Drawing.Color
        For Each pInf In pInfAtr
            ' GetProperties returned only public properties. ProvjeriPropertyAtributi decides
            ' which of those are written.
            If pInf IsNot Nothing AndAlso pInf.CanWrite = True AndAlso ProvjeriPropertyAtributi(pInf) = True Then
                ' The attribute takes the property name exactly, so the property name must not
                ' change if UcitajOpcije's GetProperty is to find it again.
                atxr = xmlDoc.CreateAttribute(pInf.Name)
                ' Values written through ToString must not be Nothing. ToString would throw, and
                ' nothing in XmlOpcije catches that exception.
                Select Case pInf.PropertyType.ToString
                    ' Booleans are written as "True" or "False", which CBool reads back. Byte and
                    ' Integer values are written as their numbers.
                    Case "System.String", "System.Int32", "System.Integer", "System.Byte", "System.Boolean" : atxr.Value = pInf.GetValue(Me, Nothing).ToString
                    ' This is the inverse of the Decimal load: 0.5 is written as "5000" and 12 as
                    ' "120000". Digits past the fourth decimal place are rounded away.
                    Case "System.Decimal" : atxr.Value = Decimal.ToOACurrency(CDec(pInf.GetValue(Me, Nothing))).ToString
                    ' For example, DarkGray is written as "255;169;169;169".
                    Case "System.Drawing.Color"
                        ' The format is "A;R;G;B", which UcitajOpcije splits on ';'.
                        cl = pInf.GetValue(Me, Nothing) : atxr.Value = cl.A.ToString & ";" & cl.R.ToString & ";" & cl.G.ToString & ";" & cl.B.ToString
                    ' This is the counterpart of the enum case in UcitajOpcije, which reads the
                    ' same integer text back.
                    Case "Tipovi.Class1+PredlozakOrientation", "Tipovi.Class1+DocumentContentAlign"
                        ' Enums are written as their integer value. A failure leaves the attribute
                        ' empty.
                        Try : atxr.Value = CStr(CInt(pInf.GetValue(Me, Nothing))) : Catch ex As Exception : End Try
                    ' An empty string from FontDajFontString still creates the attribute, with an
                    ' empty value.
                    Case "System.Drawing.Font"
                        atxr.Value = FontDajFontString(pInf.GetValue(Me, Nothing))
                    ' DateTime values are written as the Int64 from ToBinary.
                    Case "System.DateTime"
                        ' ToBinary keeps the DateTime Kind, and Date.FromBinary restores it on
                        ' load.
                        atxr.Value = CDate(pInf.GetValue(Me, Nothing)).ToBinary.ToString
                    ' The column list is skipped here and handled by WriteRedosljedXml.
                    Case "Baza.SortableBindingList`1[Baza.Kolona]"
                    ' Types without a case here are written through ToString.
                    Case Else
                        atxr.Value = pInf.GetValue(Me, Nothing).ToString
                End Select
                ' Each attribute is attached to Opcije, not to the root.
                eL.Attributes.Append(atxr)
            End If
        Next
        ' The column data is written before the HUB element, and both come after Opcije.
        WriteRedosljedXml(xmlDoc)
        ' The HUB element is written only when HUB printing is on. On load, its presence decides
        ' _IspisHUB.
        If IspisHUB = True Then
            eL = xmlDoc.CreateElement("HUB")
            ' The HUB data is written into the new element before it is attached.
            PredlozakHUB.SpremiOpcije(eL)
            ' The element is appended to the root. That is where UcitajOpcije's RootNode("HUB")
            ' looks for it, by name among the root's children.
            xmlDoc.DocumentElement.AppendChild(eL)
        End If
        ' OuterXml carries no XML declaration, so UcitajOpcije takes its index 0 branch for this
        ' text.
        XmlOpcije = xmlDoc.OuterXml
        xmlDoc = Nothing
    End Function
    ''' <summary>
    ''' Ensures each column raises KolonaChanged exactly once.
    ''' </summary>
    Private Sub AddHandlerRedosljedKolona()
        If RedosljedKolona IsNot Nothing Then
            ' Only the columns in the list at this moment are hooked. A column added later gets no
            ' handler until this runs again.
            For Each k As Kolona In RedosljedKolona
                ' The handler is removed first so repeated loads never attach KolonaChanged twice.
                ' Removing a handler that is not attached does nothing.
                RemoveHandler k.PropertyChanged, AddressOf KolonaChanged
                AddHandler k.PropertyChanged, AddressOf KolonaChanged
            Next
        End If
    End Sub
    ''' <summary>
    ''' Builds the default column list and replaces any columns already present.
    ''' </summary>
    Private Sub InitRedosljedKolona()
        ' Widths are multiples of 100 divided by the count of visible columns. That count is at
        ' least 4, so this never divides by zero. With the default switches the count is 8 and
        ' podjela is 12.5, so Naziv gets 12.5 × 25 = 312.5 and Sifra gets 125.
        Dim podjela As Single = 100 / FakturaBrojKolona()
        ' The list is cleared before it is refilled, so calling this twice still leaves a single
        ' set of 27 columns. The new columns have no handler until AddHandlerRedosljedKolona runs.
        RedosljedKolona.Clear()

        ' Visibility is read from the switch fields as they stand now, so they must hold their
        ' final values before this runs. Naziv and Kolicina are always visible.
        RedosljedKolona.Add(New Kolona("RedniBroj", 1, RedniBrojeviArtikliFaktura, podjela * 5, bTrenutniJezik.Rbr))
        ' The second argument climbs from 1 to 24 in list order. Each width is podjela times a
        ' share, and the share is 10 for most columns.
        RedosljedKolona.Add(New Kolona("Sifra", 2, FakturaArtikliSifra, podjela * 10, bTrenutniJezik.Sifra))
        ' Naziv takes 25 shares, the widest of all, and passes True instead of a switch.
        RedosljedKolona.Add(New Kolona("Naziv", 3, True, podjela * 25, bTrenutniJezik.NazivArtikla))
        RedosljedKolona.Add(New Kolona("KataloskiBroj", 4, FakturaArtikliKataloski, podjela * 10, bTrenutniJezik.KataloskiBroj))
        RedosljedKolona.Add(New Kolona("Mjera", 5, FakturaArtikliMjera, podjela * 10, bTrenutniJezik.MjernaJedinica))
        RedosljedKolona.Add(New Kolona("Kolicina", 6, True, podjela * 10, bTrenutniJezik.Kolicina))

        ' Cijena and Iznos are on by default, so they start visible.
        RedosljedKolona.Add(New Kolona("Cijena", 7, FakturaArtikliCijena, podjela * 10, bTrenutniJezik.Cijena))
        ' Rabat, RabatPosto and CijenaRabat start hidden with the default fields.
        RedosljedKolona.Add(New Kolona("Rabat", 8, FakturaArtikliRabatKN, podjela * 10, bTrenutniJezik.RabatIznos))
        RedosljedKolona.Add(New Kolona("RabatPosto", 9, FakturaArtikliRabatPosto, podjela * 10, bTrenutniJezik.RabatPosto))
        RedosljedKolona.Add(New Kolona("CijenaRabat", 10, FakturaArtikliCijenaRabat, podjela * 10, bTrenutniJezik.CijenaMinusRabat))

        RedosljedKolona.Add(New Kolona("PopustPosto", 11, FakturaArtikliPopustPosto, podjela * 10, bTrenutniJezik.PopustPosto))
        RedosljedKolona.Add(New Kolona("Popust", 12, FakturaArtikliPopust, podjela * 10, bTrenutniJezik.PopustIznos))

        RedosljedKolona.Add(New Kolona("PoreznaStopa", 13, FakturaArtikliPoreznaStopa, podjela * 10, bTrenutniJezik.PorezKolona))
        RedosljedKolona.Add(New Kolona("Iznos", 14, FakturaArtikliIznos, podjela * 10, bTrenutniJezik.Iznos))

        ' The extra article columns start hidden and take their headers from the company settings
        ' rather than the current language.
        RedosljedKolona.Add(New Kolona("Dodatno1", 15, False, podjela * 10, bOpcijeTvrtka.ArtikalDodatno1))
        ' The Dodatno headers are read from the company settings at the moment this runs. A later
        ' change there does not update columns already built.
        RedosljedKolona.Add(New Kolona("Dodatno2", 16, False, podjela * 10, bOpcijeTvrtka.ArtikalDodatno2))
        RedosljedKolona.Add(New Kolona("Dodatno3", 17, False, podjela * 10, bOpcijeTvrtka.ArtikalDodatno3))
        RedosljedKolona.Add(New Kolona("Dodatno4", 18, False, podjela * 10, bOpcijeTvrtka.ArtikalDodatno4))
        RedosljedKolona.Add(New Kolona("Dodatno5", 19, False, podjela * 10, bOpcijeTvrtka.ArtikalDodatno5))
        RedosljedKolona.Add(New Kolona("Dodatno6", 20, False, podjela * 10, bOpcijeTvrtka.ArtikalDodatno6))
        RedosljedKolona.Add(New Kolona("Dodatno7", 21, False, podjela * 10, bOpcijeTvrtka.ArtikalDodatno7))
        RedosljedKolona.Add(New Kolona("Dodatno8", 22, False, podjela * 10, bOpcijeTvrtka.ArtikalDodatno8))
        RedosljedKolona.Add(New Kolona("Dodatno9", 23, False, podjela * 10, bOpcijeTvrtka.ArtikalDodatno9))
        RedosljedKolona.Add(New Kolona("Dodatno10", 24, False, podjela * 10, bOpcijeTvrtka.ArtikalDodatno10))

        ' NabavnaCijena is added before PorezIznos and PorezPlusIznos but carries 27, after their
        ' 25 and 26. For the last three columns, list position and this number therefore differ.
        ' NabavnaCijena always starts hidden.
        RedosljedKolona.Add(New Kolona("NabavnaCijena", 27, False, podjela * 10, bTrenutniJezik.NabavnaCijena))
        ' PorezIznos and PorezPlusIznos follow their Private switches, and both are 0 by default.
        RedosljedKolona.Add(New Kolona("PorezIznos", 25, FakturaArtikliPorezIznos, podjela * 10, bTrenutniJezik.PorezIznosKolona))
        RedosljedKolona.Add(New Kolona("PorezPlusIznos", 26, FakturaArtikliIznosPlusPorez, podjela * 10, bTrenutniJezik.PorezPlusIznosKolona))
    End Sub
    ''' <summary>
    ''' Returns the font as a Base64 string, or an empty string on failure.
    ''' </summary>
    Private Function FontDajFontString(m_font As Font) As String
        ' The string starts empty, and that is also the result whenever serialising fails.
        Dim fs As String = String.Empty
        Try
            ' The font is serialised with BinaryFormatter, encoded as Base64, then passed through
            ' FormatXml. Any failure returns an empty string. On load, an empty value decodes to
            ' an empty stream, Deserialize throws, and the font already in place is kept.
            Dim bf As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
            Dim ms As New System.IO.MemoryStream
            ' Serialize throws for a Nothing font, so a font property left as Nothing is written
            ' as an empty attribute.
            bf.Serialize(ms, m_font)
            fs = FormatXml(Convert.ToBase64String(ms.ToArray))
            ms.Close()
        Catch ex As Exception
        End Try
        Return fs
    End Function
    ''' <summary>
    ''' Returns the decoded font, or Nothing for empty, malformed or disallowed data.
    ''' </summary>
    Private Function FontUcitajFont(InnerText As String) As Font
        Dim vRet As Font = Nothing
        Try
            Dim bf As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
            ' With this binder, the stream can only produce Font, FontStyle and GraphicsUnit.
            bf.Binder = New FontSerializationBinder
            ' Text that is not valid Base64 throws a FormatException here, and the function
            ' returns Nothing.
            Dim b() As Byte = Convert.FromBase64String(InnerText)
            Dim ms As New System.IO.MemoryStream(b)
            ' Deserialize returns an Object, and the assignment converts it to a Font at run time.
            ' A stream whose top object is a FontStyle or a GraphicsUnit passes the binder but
            ' fails this conversion, which gives Nothing.
            vRet = bf.Deserialize(ms)
        Catch ex As Exception
        End Try
        Return vRet
    End Function
    ''' <summary>
    ''' Restricts font deserialisation to the three types a Font needs.
    ''' </summary>
    Private Class FontSerializationBinder
        Inherits System.Runtime.Serialization.SerializationBinder
        ''' <summary>
        ''' Types are matched by name only and assemblyName is ignored, so a font saved under
        ''' another System.Drawing assembly version still binds to the current types.
        ''' </summary>
        Public Overrides Function BindToType(assemblyName As String, typeName As String) As Type
            ' typeName is the full name, namespace included, so a short name such as "Font" is
            ' refused.
            Select Case typeName
                Case "System.Drawing.Font" : Return GetType(Font)
                Case "System.Drawing.FontStyle" : Return GetType(FontStyle)
                Case "System.Drawing.GraphicsUnit" : Return GetType(GraphicsUnit)
            End Select
            ' Any other type name throws here. FontUcitajFont catches the exception and returns
            ' Nothing.
            Throw New System.Runtime.Serialization.SerializationException(typeName)
        End Function
    End Class
    ''' <summary>
    ''' Unlike FakturaBrojKolona, this does not read the _FakturaArtikli fields. It asks
    ''' ArtikliKolonaVidljiva about each column by name.
    ''' </summary>
    Function FakturaPredujamBrojKolona() As Integer
        ' Four fixed columns, plus Sifra and Mjera when ArtikliKolonaVidljiva reports them
        ' visible, give a result from 4 to 6.
        Dim vRet As Integer = 4
        ' With Sifra visible and Mjera hidden, the result is 5.
        If ArtikliKolonaVidljiva("Sifra") = True Then vRet += 1
        If ArtikliKolonaVidljiva("Mjera") = True Then vRet += 1
        Return vRet
    End Function
    Private Function FakturaBrojKolona() As Integer
        ' The base of 6 counts the Cijena and Iznos columns, and each is taken off when its field
        ' is 0. Every other column adds one only when its field is exactly 1. The range is 4 to
        ' 17, and the default fields give 8 because Mjera and Sifra are on.
        Dim vRet As Integer = 6
        ' Worked case: the default fields, but with Iznos at 0 and PoreznaStopa at 1. That gives 6
        ' − 1 + 1 (Mjera) + 1 (PoreznaStopa) + 1 (Sifra) = 8.
        If _FakturaArtikliCijena = 0 Then vRet -= 1
        If _FakturaArtikliIznos = 0 Then vRet -= 1

        ' The setters write only 0 or 1, so for every value a setter can leave, the tests for 0
        ' above and the tests for 1 here agree.
        If _FakturaArtikliCijenaRabat = 1 Then vRet += 1
        If _FakturaArtikliKataloski = 1 Then vRet += 1
        If _FakturaArtikliMjera = 1 Then vRet += 1
        If _FakturaArtikliRabatKN = 1 Then vRet += 1
        If _FakturaArtikliRabatPosto = 1 Then vRet += 1
        If _FakturaArtikliPopust = 1 Then vRet += 1
        If _FakturaArtikliPopustPosto = 1 Then vRet += 1
        If _FakturaArtikliPoreznaStopa = 1 Then vRet += 1
        If _FakturaArtikliSifra = 1 Then vRet += 1
        If _FakturaArtikliPorezIznos = 1 Then vRet += 1
        If _FakturaArtikliIznosPlusPorez = 1 Then vRet += 1

        Return vRet
    End Function
    ''' <summary>
    ''' The field initializers have already set every default by the time this body runs, so the
    ''' template is complete before any load.
    ''' </summary>
    Sub New()
        ' Each new instance becomes bPredlozakFaktura and replaces any earlier one.
        bPredlozakFaktura = Me
        ' The constructor fills the backing field of the auto-implemented property directly.
        ' PredlozakHUB is therefore never Nothing when UcitajOpcije or XmlOpcije call into it.
        _PredlozakHUB = New PredlozakHUB()
        ' The list is created here, so UcitajOpcije can read Count without a null check.
        RedosljedKolona = New SortableBindingList(Of Kolona)
    End Sub

    ''' <summary>
    ''' Any property change in a column marks the template as changed.
    ''' </summary>
    Private Sub KolonaChanged(sender As Object, events As ComponentModel.PropertyChangedEventArgs)
        ' The handler ignores the sender and the property name, so every change to any column
        ' counts the same.
        ImaPromijene = True
    End Sub
End Class
