Option Compare Text

Imports System.IO
Imports System.Xml
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Drawing

''' <summary>
''' Property names are also the XML attribute names, so renaming a public property or changing its
''' type breaks reading of XML saved earlier. The old attribute then finds no property, or fails to
''' convert, and UcitajOpcije skips it without any error, leaving the field at its initializer
''' value.
''' </summary>
Public Class PredlozakPonuda
    Inherits BarcodePredlozak

    ''' <summary>
    ''' These image paths are only stored and persisted as text. Nothing in this class opens or
    ''' checks the files, so an empty or stale path loads and saves unchanged.
    ''' </summary>
    Private _LogoPathString As String = String.Empty
    Private _LogoDolePathString As String = String.Empty
    Private _PecatPathString As String = String.Empty
    Private _PotpisPathString As String = String.Empty

    ''' <summary>
    ''' This flag has no initializer, so it starts at 0 and the Boolean property reads False until a
    ''' load or a setter changes it. The label text on the next line is kept either way.
    ''' </summary>
    Private _PonudeTekstIznadDatuma As Byte
    Private _PonudeTekstIznadDatumaTekst As String = "Mjesto i datum izrade"
    ''' <summary>
    ''' The copy count is a plain Integer with no range check here. Zero or negative values pass
    ''' through XmlOpcije and UcitajOpcije unchanged.
    ''' </summary>
    Private _PonudeIspisBrojKopija As Integer = 1
    Private _PonudeIzradio As Byte = 0
    Private _IspisRekapitulacijaPorezaPonude As Byte = 1
    Private _PonudaOIBPartnerLijevo As Byte = 1

    Private _PonudaArtikliCijena As Byte = 1
    Private _PonudaArtikliIznos As Byte = 1
    Private _PonudaHeaderIBAN As Byte = 0
    Private _PonudaFooterIBAN As Byte = 0

    ''' <summary>
    ''' Margins, like every Decimal option, go through OA currency when saved, so only four decimal
    ''' places survive a save and reload. For example, 1.23456 is stored as 12346 and reads back as
    ''' 1.2346.
    ''' </summary>
    Private _PonudaMargineLijevo As Decimal = 0
    Private _PonudaMargineDesno As Decimal = 0

    Private _PonudeIspisMaloprodaja As Byte
    Private _PonudaRedosljedNazivSifra As Byte
    Private _PonudaIspisSlovima As Byte = 1
    Private _PonudaInozemniTecaj As Byte = 1
    Private _PonudaInozemniTecajIstiRed As Byte = 1
    Private _PonudaInozemniSWIFT As Byte = 1
    Private _PonudaInozemniIBAN As Byte = 1
    Private _PonudaInozemniDevizniRacun As Byte = 1
    Private _PonudaInozemniIspisSlovima As Byte = 1

    ''' <summary>
    ''' This one field backs both PonudaMargine and the derived NotPonudaMargine. NotPonudaMargine
    ''' has no field of its own.
    ''' </summary>
    Private _PonudaMargine As Byte = 1
    Private _PonudaTekstPrijeArtikala As String = String.Empty

    Private _PonudaPECAT As Byte = 0
    Private _PonudaPecatSirina As Decimal = 0
    Private _PonudaPecatVisina As Decimal = 0
    Private _PonudaAutoPecatSize As Integer = 0
    Private _PonudaPecatPozicija As Integer = 0

    Private _PonudaFooterMBS As Byte = 0
    Private _PonudaFooterOIB As Byte = 0
    Private _PonudaFooterTemeljniKapital As Byte = 0
    Private _PonudaFooterOdgovornaOsoba As Byte = 0
    Private _PonudaHeaderOIB As Byte = 0
    Private _PonudaArtikliDodatnoCrta As Byte
    ''' <summary>
    ''' The colour defaults are used until UcitajOpcije overwrites them with an "A;R;G;B" attribute.
    ''' A malformed attribute keeps the default.
    ''' </summary>
    Private _PonudaArtikliDodatnoCrtaBoja As Color = Color.WhiteSmoke
    Private _PonudaArtikliDodatnoCrtaSirina As Decimal = 0.5
    Private _PonudaTesktIspredDatumaBool As Byte
    Private _PonudaTesktIspredDatuma As String = "Datum ponude : "
    Private _PonudaUkupnoBold As Byte = 1
    Private _PonudaNaslovValutaPlacanja As Byte

    Private _NaslovPonuda As String = String.Empty
    Private _PonudaPrimateljAlajn As Integer
    Private _PrimateljAlajnDodatnoLijevoCM As Decimal
    Private _PrimateljAlajnDodatnoDesnoCM As Decimal
    Private _PrimateljAlajnDodatnoLijevo As Integer
    Private _PrimateljAlajnDodatnoDesno As Integer
    Private _PonudaRazmakZaglavljePrimatelj As Decimal
    Private _PonudaRazmakNaslov As Decimal
    Private _PonudaRazmakNakonContent As Decimal

    Private _PonudaFooterLogo As Integer = 0
    Private _PonudaArtikliSlikaPozicija As Integer
    Private _PonudaArtikliSlikaAutoSize As Integer

    Private _PonudaLOGO As Byte = 0
    Private _PonudaLOGO_DOLE As Byte = 0
    Private _PonudaLogoDoleSirina As Decimal = 6
    Private _PonudaLogoDoleVisina As Decimal = 2
    Private _PonudaDoleAutoLogoSize As Integer = 1
    Private _PonudaTXTDodatni As String = String.Empty
    Private _PonudaZaglavljeTekst As Integer = 0
    Private _PonudaAutoLogoSize As Integer = 0

    Private _PonudaIspisNazivTvrtka As Byte = 1
    Private _PonudaIspisAdresaTvrtka As Byte = 1
    Private _PonudaIspisSjedisteTvrtka As Byte = 1
    Private _PonudaIspisSjedisteDrzava As Byte = 1
    Private _PonudaIspisKontaktTvrtka As Byte = 0
    Private _PonudaIspisMBTvrtke As Byte = 1
    Private _PonudaIspisZiroTvrtka As Byte = 1
    Private _PonudaIspisMail As Byte = 0
    Private _PonudaIspisMobitel As Byte = 0
    Private _PonudaIspisTelefon As Byte = 0
    Private _PonudaIspisFax As Byte = 0
    Private _PonudaZaglavljeLogo As Integer = 0
    Private _PonudaGraniceGore As Byte = 1
    Private _PonudaGraniceTop As Byte = 1
    Private _PonudaGraniceRubovi As Byte = 1
    Private _PonudaGraniceDole As Byte = 1
    Private _PonudaGraniceArtikli As Byte = 1
    Private _PonudaIspisBanka As Byte = 1

    ''' <summary>
    ''' The 1.0# literals are Double and are converted to Decimal when the fields are initialized,
    ''' so each width starts at exactly 1.
    ''' </summary>
    Private _PonudaArtikliSirina As Decimal = 1.0#
    Private _PonudaDonjaSirina As Decimal = 1.0#
    Private _PonudaRuboviSirina As Decimal = 1.0#
    Private _PonudaVrhSirina As Decimal = 1.0#
    Private _PonudaArtikliRazmak As Decimal = 0
    Private _PonudaGornjaSirina As Decimal = 1.0#
    Private _PonudaLogoSirina As Decimal = 6
    Private _PonudaLogoVisina As Decimal = 3

    Private _IspisPonudaBojaRubovi As Color = Color.Black
    Private _IspisPonudaBojaArtikli As Color = Color.Black
    Private _IspisPonudaBojaDole As Color = Color.Black
    Private _IspisPonudaBojaGore As Color = Color.Black
    Private _IspisPonudaBojaVrh As Color = Color.Black

    Private _PonudaArtikliDodatno As Byte = 0
    Private _PonudaArtikliSifra As Byte = 1
    Private _PonudaArtikliMjera As Byte = 1
    Private _PonudaArtikliKataloski As Byte = 0
    Private _PonudaArtikliRabatKN As Byte = 1
    Private _PonudaArtikliRabatPosto As Byte = 0
    Private _PonudaArtikliPopust As Byte = 0
    Private _PonudaArtikliPopustPosto As Byte = 0
    Private _PonudaArtikliPoreznaStopa As Byte = 0
    Private _PonudaArtikliCijenaRabat As Byte = 0
    Private _PonudaArtikliPorezIznos As Byte = 0
    Private _PonudaArtikliIznosPlusPorez As Byte = 0
    Private _PonudaPotpisDirektora As Byte = 1
    Private _PonudaArtikliSlika As Byte = 0

    Private _PonudaFooterDodatniRazmak As Decimal = 12

    Private _PonudaArtikliSlikaVisina As Decimal = 2
    ''' <summary>
    ''' Each instance creates its own default fonts. A font loaded from XML replaces the whole Font
    ''' reference through the property setter and does not change the default object in place.
    ''' </summary>
    Private _PonudaFontV As Font = New Font("Tahoma", 10.0!, FontStyle.Bold)
    ''' <summary>
    ''' This font has no initializer and stays Nothing until set. UcitajOpcije points it at
    ''' _PonudaFontV when a load leaves it empty, and the two properties then share one Font object.
    ''' </summary>
    Private _PonudaFontVNaziv As Font
    Private _PonudaFontM As Font = New Font("Tahoma", 9.0!, FontStyle.Regular)
    Private _PonudaFontF As Font = New Font("Tahoma", 8.0!, FontStyle.Regular)
    Private _PonudaFontDodatno As Font = New Font("Tahoma", 8.0!, FontStyle.Regular)
    Private _PonudaFontNaslov As Font = New Font("Tahoma", 9.0!, FontStyle.Regular)
    Private _PonudaFontDodatnoBoja As Color = Color.DarkGray

    Private _PonudaBojaNaslov As Color = Color.Black
    Private _PonudaBojaHeader As Color = Color.DarkGray
    Private _PonudaBojaFooter As Color = Color.DarkGray
    Private _PonudaBojaContent As Color = Color.Black

    ''' <summary>
    ''' Footer flags are Integer fields behind Boolean properties. All of them start at 1, except
    ''' _PonudaFooterZiro and _PonudaFooterBanka, which start at 0 because they have no initializer.
    ''' </summary>
    Private _PonudaFooterImeTvrtke As Integer = 1
    Private _PonudaFooterAdresa As Integer = 1
    Private _PonudaFooterSjediste As Integer = 1
    Private _PonudaFooterTelefon As Integer = 1
    Private _PonudaFooterMobitel As Integer = 1
    Private _PonudaFooterEmail As Integer = 1
    Private _PonudaFooterDrzava As Integer = 1
    Private _PonudaFooterWeb As Integer = 1
    Private _PonudaFooterFax As Integer = 1
    Private _PonudaFooterZiro As Integer
    Private _PonudaFooterBanka As Integer
    ''' <summary>
    ''' The header and footer line widths are Integer, unlike the Decimal border widths above, so
    ''' they persist as plain numbers and not as OA currency.
    ''' </summary>
    Private _PonudaHeaderLinijaIspod As Byte = 1
    Private _PonudaHeaderLinijaIspodBoja As Color = Color.Black
    Private _PonudaHeaderLinijaIspodWidth As Integer = 1
    Private _PonudaFooterLinijaIznad As Byte = 1
    Private _PonudaFooterLinijaIznadBoja As Color = Color.Black
    Private _PonudaFooterLinijaIznadWidth As Integer = 1

    Private _PonudaInoKombiniraniLinija As Byte = 1
    Private _PonudaInoKombiniraniBoja As Color = Color.DarkGray
    Private _PonudaInoKombiniraniLinijaWidth As Decimal = 0.5
    Private _PonudaInoKombiniraniFont As Font = New Font("Tahoma", 8.0!, FontStyle.Regular)
    Private _PonudaInoKombiniraniFontVeliki As Font = New Font("Tahoma", 10.0!, FontStyle.Regular)

    ''' <summary>
    ''' These two flags have no initializer and therefore start at 0. _RedniBrojeviArtikliPonuda
    ''' also sets the Boolean argument of the RedniBroj column in InitRedosljedKolona.
    ''' </summary>
    Private _RedniBrojeviArtikliPonuda As Byte
    Private _SjedisteDatumPonuda As Byte
    Private _PonudaFooterDodatniTekst As String = String.Empty
    Private _PonudaFooterAlign As Integer = 1
    Private _PonudaFooterDodatniTekstAlign As Integer = 1

    Private _PonudeBrojOdobrenje As Integer
    Private _ImaPromijene As Boolean
    Private _KolicinaTekstAlajn As Integer = 2
    ''' <summary>
    ''' -1 marks "not loaded yet". UcitajOpcije resets the field to -1 before reading, and
    ''' afterwards copies the company setting only if no attribute has replaced the -1. Through the
    ''' property getter, -1 reads as False.
    ''' </summary>
    Private _PrimateljPDVID As Integer = -1
    ''' <summary>
    ''' Stored and persisted as a plain Integer with no range check.
    ''' </summary>
    Public Property KolicinaTekstAlajn() As Integer
        Get
            Return _KolicinaTekstAlajn
        End Get
        Set(value As Integer)
            _KolicinaTekstAlajn = value
            NotifyPropertyChanged("KolicinaTekstAlajn")
        End Set
    End Property

    ''' <summary>
    ''' The Category attribute makes GetCustomAttributes return one entry, so both XmlOpcije and
    ''' UcitajOpcije skip this property. The HUB options travel instead in their own HUB element.
    ''' </summary>
    <System.ComponentModel.Category("Opcija")>
    Public Property PredlozakHUB() As PredlozakHUB

    ''' <summary>
    ''' The DefaultValue attribute belongs to the private field declared on the next line, not to
    ''' the DocumentOrientation property. The property therefore has no attributes, and XmlOpcije
    ''' persists it through the enum branch as an integer.
    ''' </summary>
    <System.ComponentModel.DefaultValue(0)>
    Private _DocumentOrientation As Integer
    ''' <summary>
    ''' The enum is kept as an Integer field. The getter casts with CType and the setter stores
    ''' CInt(value), so an integer read from XML that matches no enum member is still kept and
    ''' returned.
    ''' </summary>
    Public Property DocumentOrientation() As Tipovi.Class1.PredlozakOrientation
        Get
            Return CType(_DocumentOrientation, Tipovi.Class1.PredlozakOrientation)
        End Get
        Set(value As Tipovi.Class1.PredlozakOrientation)
            _DocumentOrientation = CInt(value)
            NotifyPropertyChanged("DocumentOrientation")
        End Set
    End Property

    Private _IspisHUB As Byte
    ''' <summary>
    ''' When this is False, XmlOpcije writes no HUB element. A later load then leaves _PredlozakHUB
    ''' as it already was.
    ''' </summary>
    Public Property IspisHUB() As Boolean
        Get
            ' Only a stored 1 reads as True. Any other byte, including 2, reads as False, and the
            ' setter only ever writes 0 or 1.
            If _IspisHUB = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value = True Then
                _IspisHUB = 1
            Else
                _IspisHUB = 0
            End If

            NotifyPropertyChanged("IspisHUB")
        End Set
    End Property

    ''' <summary>
    ''' The Ino-combined line flag, colour, width and two fonts form one group. Each is persisted
    ''' under its own property name.
    ''' </summary>
    Public Property PonudaInoKombiniraniLinija() As Boolean
        Get
            If _PonudaInoKombiniraniLinija = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value = True Then _PonudaInoKombiniraniLinija = 1 Else _PonudaInoKombiniraniLinija = 0
            NotifyPropertyChanged("PonudaInoKombiniraniLinija")
        End Set
    End Property
    Public Property PonudaInoKombiniraniFont() As Font
        Get
            Return _PonudaInoKombiniraniFont
        End Get
        Set(value As Font)
            _PonudaInoKombiniraniFont = value
            NotifyPropertyChanged("PonudaInoKombiniraniFont")
        End Set
    End Property
    Public Property PonudaInoKombiniraniFontVeliki() As Font
        Get
            Return _PonudaInoKombiniraniFontVeliki
        End Get
        Set(value As Font)
            _PonudaInoKombiniraniFontVeliki = value
            NotifyPropertyChanged("PonudaInoKombiniraniFontVeliki")
        End Set
    End Property
    Public Property PonudaInoKombiniraniBoja() As Color
        Get
            Return _PonudaInoKombiniraniBoja
        End Get
        Set(value As Color)
            _PonudaInoKombiniraniBoja = value
            NotifyPropertyChanged("PonudaInoKombiniraniBoja")
        End Set
    End Property
    Public Property PonudaInoKombiniraniLinijaWidth() As Decimal
        Get
            Return _PonudaInoKombiniraniLinijaWidth
        End Get
        Set(value As Decimal)
            _PonudaInoKombiniraniLinijaWidth = value
            NotifyPropertyChanged("PonudaInoKombiniraniLinijaWidth")
        End Set
    End Property

    Public Property LogoPathString() As String
        Get
            Return _LogoPathString
        End Get
        Set(value As String)
            _LogoPathString = value
            NotifyPropertyChanged("LogoPathString")
        End Set
    End Property
    Public Property LogoDolePathString() As String
        Get
            Return _LogoDolePathString
        End Get
        Set(value As String)
            _LogoDolePathString = value
            NotifyPropertyChanged("LogoDolePathString")
        End Set
    End Property

    Public Property PecatPathString() As String
        Get
            Return _PecatPathString
        End Get
        Set(value As String)
            _PecatPathString = value
            NotifyPropertyChanged("PecatPathString")
        End Set
    End Property

    Public Property PotpisPathString() As String
        Get
            Return _PotpisPathString
        End Get
        Set(value As String)
            _PotpisPathString = value
            NotifyPropertyChanged("PotpisPathString")
        End Set
    End Property


    ''' <summary>
    ''' The field is an Integer, but the property is Boolean. It is saved as "True" or "False" and
    ''' read back with CBool.
    ''' </summary>
    Public Property PonudeBrojOdobrenje() As Boolean
        Get
            If _PonudeBrojOdobrenje = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value = True Then _PonudeBrojOdobrenje = 1 Else _PonudeBrojOdobrenje = 0
            NotifyPropertyChanged("PonudeBrojOdobrenje")
        End Set
    End Property
    Public Property PonudeIspisMaloprodaja() As Boolean
        Get
            ' This getter tests for 0, so any nonzero byte reads as True. That differs from
            ' getters such as IspisHUB that need exactly 1.
            If _PonudeIspisMaloprodaja = 0 Then Return False Else Return True
        End Get
        Set(value As Boolean)
            If value Then _PonudeIspisMaloprodaja = 1 Else _PonudeIspisMaloprodaja = 0
            NotifyPropertyChanged("PonudeIspisMaloprodaja")
        End Set
    End Property

    ''' <summary>
    ''' This option is exposed as a raw Byte, not a Boolean. It persists as a number and loads
    ''' through CByte, so a value above 255 fails to convert and that attribute alone is skipped.
    ''' </summary>
    Public Property PonudaRedosljedNazivSifra() As Byte
        Get
            Return _PonudaRedosljedNazivSifra
        End Get
        Set(value As Byte)
            _PonudaRedosljedNazivSifra = value
            NotifyPropertyChanged("PonudaRedosljedNazivSifra")
        End Set
    End Property

    Public Property PonudaIspisSlovima() As Boolean
        Get
            If _PonudaIspisSlovima = 0 Then Return False Else Return True
        End Get
        Set(value As Boolean)
            If value Then _PonudaIspisSlovima = 1 Else _PonudaIspisSlovima = 0
            NotifyPropertyChanged("PonudaIspisSlovima")
        End Set
    End Property

    Public Property PonudaInozemniIspisSlovima() As Boolean
        Get
            If _PonudaInozemniIspisSlovima = 0 Then Return False Else Return True
        End Get
        Set(value As Boolean)
            If value Then _PonudaInozemniIspisSlovima = 1 Else _PonudaInozemniIspisSlovima = 0
            NotifyPropertyChanged("PonudaInozemniIspisSlovima")
        End Set
    End Property
    Public Property PonudaInozemniDevizniRacun() As Boolean
        Get
            If _PonudaInozemniDevizniRacun = 0 Then Return False Else Return True
        End Get
        Set(value As Boolean)
            If value Then _PonudaInozemniDevizniRacun = 1 Else _PonudaInozemniDevizniRacun = 0
            NotifyPropertyChanged("PonudaInozemniDevizniRacun")
        End Set
    End Property
    Public Property PonudaInozemniIBAN() As Boolean
        Get
            If _PonudaInozemniIBAN = 0 Then Return False Else Return True
        End Get
        Set(value As Boolean)
            If value Then _PonudaInozemniIBAN = 1 Else _PonudaInozemniIBAN = 0
            NotifyPropertyChanged("PonudaInozemniIBAN")
        End Set
    End Property
    Public Property PonudaInozemniSWIFT() As Boolean
        Get
            If _PonudaInozemniSWIFT = 0 Then Return False Else Return True
        End Get
        Set(value As Boolean)
            If value Then _PonudaInozemniSWIFT = 1 Else _PonudaInozemniSWIFT = 0
            NotifyPropertyChanged("PonudaInozemniSWIFT")
        End Set
    End Property
    Public Property PonudaInozemniTecaj() As Boolean
        Get
            If _PonudaInozemniTecaj = 0 Then Return False Else Return True
        End Get
        Set(value As Boolean)
            If value Then _PonudaInozemniTecaj = 1 Else _PonudaInozemniTecaj = 0
            NotifyPropertyChanged("PonudaInozemniTecaj")
        End Set
    End Property
    Public Property PonudaInozemniTecajIstiRed() As Boolean
        Get
            If _PonudaInozemniTecajIstiRed = 0 Then Return False Else Return True
        End Get
        Set(value As Boolean)
            If value Then _PonudaInozemniTecajIstiRed = 1 Else _PonudaInozemniTecajIstiRed = 0
            NotifyPropertyChanged("PonudaInozemniTecajIstiRed")
        End Set
    End Property
    ''' <summary>
    ''' Setting this property also touches NotPonudaMargine so that bindings on the derived inverse
    ''' get a change notice.
    ''' </summary>
    Public Property PonudaMargine() As Boolean
        Get
            If _PonudaMargine = 0 Then Return False Else Return True
        End Get
        Set(value As Boolean)
            If value Then _PonudaMargine = 1 Else _PonudaMargine = 0
            ' The assigned value is ignored by NotPonudaMargine's setter. The assignment exists
            ' only to fire its PropertyChanged.
            NotPonudaMargine = True
            NotifyPropertyChanged("PonudaMargine")
        End Set
    End Property

    ''' <summary>
    ''' The value is derived: the getter always returns the inverse of PonudaMargine, and the setter
    ''' only raises a notification. Because the property is writable and has no attributes,
    ''' XmlOpcije saves it and UcitajOpcije sets it, but the loaded value has no effect.
    ''' </summary>
    Public Property NotPonudaMargine() As Boolean
        Get
            Return Not PonudaMargine
        End Get
        Set(value As Boolean)
            NotifyPropertyChanged("NotPonudaMargine")
        End Set
    End Property

    Public Property PonudaPECAT() As Boolean
        Get
            If _PonudaPECAT = 0 Then Return False Else Return True
        End Get
        Set(value As Boolean)
            If value Then _PonudaPECAT = 1 Else _PonudaPECAT = 0
            NotifyPropertyChanged("PonudaPECAT")
        End Set
    End Property

    ''' <summary>
    ''' The stamp position is a plain Integer option with no range check here.
    ''' </summary>
    Public Property PonudaPecatPozicija() As Integer
        Get
            Return _PonudaPecatPozicija
        End Get
        Set(value As Integer)
            _PonudaPecatPozicija = value
            NotifyPropertyChanged("PonudaPecatPozicija")
        End Set
    End Property

    Public Property PonudaPecatSirina() As Decimal
        Get
            Return _PonudaPecatSirina
        End Get
        Set(value As Decimal)
            _PonudaPecatSirina = value
            NotifyPropertyChanged("PonudaPecatSirina")
        End Set
    End Property

    Public Property PonudaPecatVisina() As Decimal
        Get
            Return _PonudaPecatVisina
        End Get
        Set(value As Decimal)
            _PonudaPecatVisina = value
            NotifyPropertyChanged("PonudaPecatVisina")
        End Set
    End Property

    ''' <summary>
    ''' Backed by an Integer field rather than a Byte. The getter still treats any nonzero value as
    ''' True.
    ''' </summary>
    Public Property PonudaAutoPecatSize() As Boolean
        Get
            If _PonudaAutoPecatSize = 0 Then Return False Else Return True
        End Get
        Set(value As Boolean)
            If value Then _PonudaAutoPecatSize = 1 Else _PonudaAutoPecatSize = 0
            NotifyPropertyChanged("PonudaAutoPecatSize")
        End Set
    End Property
    Public Property PonudaArtikliDodatnoCrtaBoja() As Color
        Get
            Return _PonudaArtikliDodatnoCrtaBoja
        End Get
        Set(value As Color)
            _PonudaArtikliDodatnoCrtaBoja = value
            NotifyPropertyChanged("PonudaArtikliDodatnoCrtaBoja")
        End Set
    End Property
    Public Property PonudaBojaNaslov() As Color
        Get
            Return _PonudaBojaNaslov
        End Get
        Set(value As Color)
            _PonudaBojaNaslov = value
            NotifyPropertyChanged("PonudaBojaNaslov")
        End Set
    End Property

    Public Property PonudaFontDodatnoBoja() As Color
        Get
            Return _PonudaFontDodatnoBoja
        End Get
        Set(value As Color)
            _PonudaFontDodatnoBoja = value
            NotifyPropertyChanged("PonudaFontDodatnoBoja")
        End Set
    End Property

    Public Property PonudaFontNaslov() As Font
        Get
            Return _PonudaFontNaslov
        End Get
        Set(value As Font)
            _PonudaFontNaslov = value
            NotifyPropertyChanged("PonudaFontNaslov")
        End Set
    End Property
    Public Property PonudaHeaderLinijaIspodWidth() As Integer
        Get
            Return _PonudaHeaderLinijaIspodWidth
        End Get
        Set(value As Integer)
            _PonudaHeaderLinijaIspodWidth = value
            NotifyPropertyChanged("PonudaHeaderLinijaIspodWidth")
        End Set
    End Property
    Public Property PonudaHeaderLinijaIspodBoja() As Color
        Get
            Return _PonudaHeaderLinijaIspodBoja
        End Get
        Set(value As Color)
            _PonudaHeaderLinijaIspodBoja = value
            NotifyPropertyChanged("PonudaHeaderLinijaIspodBoja")
        End Set
    End Property
    Public Property PonudaHeaderLinijaIspod() As Boolean
        Get
            If _PonudaHeaderLinijaIspod = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value = True Then _PonudaHeaderLinijaIspod = 1 Else _PonudaHeaderLinijaIspod = 0
            NotifyPropertyChanged("PonudaHeaderLinijaIspod")
        End Set
    End Property
    Public Property SjedisteDatumPonuda() As Boolean
        Get
            If _SjedisteDatumPonuda = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value = True Then _SjedisteDatumPonuda = 1 Else _SjedisteDatumPonuda = 0
            NotifyPropertyChanged("SjedisteDatumPonuda")
        End Set
    End Property

    ''' <summary>
    ''' The alignment code is stored as given. The left and right extra offsets below are separate
    ''' Decimal values switched on by their own flags.
    ''' </summary>
    Public Property PonudaPrimateljAlajn() As Integer
        Get
            Return _PonudaPrimateljAlajn
        End Get
        Set(value As Integer)
            _PonudaPrimateljAlajn = value
            NotifyPropertyChanged("PonudaPrimateljAlajn")
        End Set
    End Property

    Public Property PrimateljAlajnDodatnoDesnoCM() As Decimal
        Get
            Return _PrimateljAlajnDodatnoDesnoCM
        End Get
        Set(value As Decimal)
            _PrimateljAlajnDodatnoDesnoCM = value
            NotifyPropertyChanged("PrimateljAlajnDodatnoDesnoCM")
        End Set
    End Property

    Public Property PrimateljAlajnDodatnoLijevoCM() As Decimal
        Get
            Return _PrimateljAlajnDodatnoLijevoCM
        End Get
        Set(value As Decimal)
            _PrimateljAlajnDodatnoLijevoCM = value
            NotifyPropertyChanged("PrimateljAlajnDodatnoLijevoCM")
        End Set
    End Property

    Public Property PrimateljAlajnDodatnoDesno() As Boolean
        Get
            If _PrimateljAlajnDodatnoDesno = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value = True Then _PrimateljAlajnDodatnoDesno = 1 Else _PrimateljAlajnDodatnoDesno = 0
            NotifyPropertyChanged("PrimateljAlajnDodatnoDesno")
        End Set
    End Property

    Public Property PrimateljAlajnDodatnoLijevo() As Boolean
        Get
            If _PrimateljAlajnDodatnoLijevo = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value = True Then _PrimateljAlajnDodatnoLijevo = 1 Else _PrimateljAlajnDodatnoLijevo = 0
            NotifyPropertyChanged("PrimateljAlajnDodatnoLijevo")
        End Set
    End Property

    ''' <summary>
    ''' The getter reads -1 (the "not loaded" marker) as False, so this property can return False
    ''' before UcitajOpcije has filled in the company default.
    ''' </summary>
    Public Property PrimateljPDVID() As Boolean
        Get
            If _PrimateljPDVID = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value = True Then _PrimateljPDVID = 1 Else _PrimateljPDVID = 0
            NotifyPropertyChanged("PrimateljPDVID")
        End Set
    End Property

    ''' <summary>
    ''' PrevediOpciju never maps a foreign option name onto this property, so a template from
    ''' another document kind cannot replace the offer title.
    ''' </summary>
    Public Property NaslovPonuda() As String
        Get
            Return _NaslovPonuda
        End Get
        Set(value As String)
            _NaslovPonuda = value
            NotifyPropertyChanged("NaslovPonuda")
        End Set
    End Property

    Public Property PonudaRazmakZaglavljePrimatelj() As Decimal
        Get
            Return _PonudaRazmakZaglavljePrimatelj
        End Get
        Set(value As Decimal)
            _PonudaRazmakZaglavljePrimatelj = value
            NotifyPropertyChanged("PonudaRazmakZaglavljePrimatelj")
        End Set
    End Property
    Public Property PonudaArtikliDodatnoCrtaSirina() As Decimal
        Get
            Return _PonudaArtikliDodatnoCrtaSirina
        End Get
        Set(value As Decimal)
            _PonudaArtikliDodatnoCrtaSirina = value
            NotifyPropertyChanged("PonudaArtikliDodatnoCrtaSirina")
        End Set
    End Property
    Public Property PonudaUkupnoBold() As Boolean
        Get
            If _PonudaUkupnoBold = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value = True Then _PonudaUkupnoBold = 1 Else _PonudaUkupnoBold = 0
            NotifyPropertyChanged("PonudaUkupnoBold")
        End Set
    End Property
    Public Property PonudaNaslovValutaPlacanja() As Boolean
        Get
            If _PonudaNaslovValutaPlacanja = 0 Then Return False Else Return True
        End Get
        Set(value As Boolean)
            If value Then _PonudaNaslovValutaPlacanja = 1 Else _PonudaNaslovValutaPlacanja = 0
            NotifyPropertyChanged("PonudaNaslovValutaPlacanja")
        End Set
    End Property
    Public Property PonudaFooterZiro() As Boolean
        Get
            If _PonudaFooterZiro = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value Then _PonudaFooterZiro = 1 Else _PonudaFooterZiro = 0
            NotifyPropertyChanged("PonudaFooterZiro")
        End Set
    End Property
    Public Property PonudaFooterBanka() As Boolean
        Get
            If _PonudaFooterBanka = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value Then _PonudaFooterBanka = 1 Else _PonudaFooterBanka = 0
            NotifyPropertyChanged("PonudaFooterBanka")
        End Set
    End Property
    Public Property PonudaRazmakNaslov() As Decimal
        Get
            Return _PonudaRazmakNaslov
        End Get
        Set(value As Decimal)
            _PonudaRazmakNaslov = value
            NotifyPropertyChanged("PonudaRazmakNaslov")
        End Set
    End Property
    Public Property PonudaRazmakNakonContent() As Decimal
        Get
            Return _PonudaRazmakNakonContent
        End Get
        Set(value As Decimal)
            _PonudaRazmakNakonContent = value
            NotifyPropertyChanged("PonudaRazmakNakonContent")
        End Set
    End Property
    Public Property PonudaFooterFax() As Boolean
        Get
            If _PonudaFooterFax = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value Then _PonudaFooterFax = 1 Else _PonudaFooterFax = 0
            NotifyPropertyChanged("PonudaFooterFax")
        End Set
    End Property
    Public Property PonudaBojaContent() As Color
        Get
            Return _PonudaBojaContent
        End Get
        Set(value As Color)
            _PonudaBojaContent = value
            NotifyPropertyChanged("PonudaBojaContent")
        End Set
    End Property
    Public Property PonudaFooterWeb() As Boolean
        Get
            If _PonudaFooterWeb = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value Then _PonudaFooterWeb = 1 Else _PonudaFooterWeb = 0
            NotifyPropertyChanged("PonudaFooterWeb")
        End Set
    End Property
    Public Property PonudaFooterEmail() As Boolean
        Get
            If _PonudaFooterEmail = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value Then _PonudaFooterEmail = 1 Else _PonudaFooterEmail = 0
            NotifyPropertyChanged("PonudaFooterEmail")
        End Set
    End Property
    Public Property PonudaFooterDrzava() As Boolean
        Get
            If _PonudaFooterDrzava = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value Then _PonudaFooterDrzava = 1 Else _PonudaFooterDrzava = 0
            NotifyPropertyChanged("PonudaFooterDrzava")
        End Set
    End Property
    Public Property PonudaFooterMobitel() As Boolean
        Get
            If _PonudaFooterMobitel = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value Then _PonudaFooterMobitel = 1 Else _PonudaFooterMobitel = 0
            NotifyPropertyChanged("PonudaFooterMobitel")
        End Set
    End Property
    Public Property PonudaFooterTelefon() As Boolean
        Get
            If _PonudaFooterTelefon = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value Then _PonudaFooterTelefon = 1 Else _PonudaFooterTelefon = 0
            NotifyPropertyChanged("PonudaFooterTelefon")
        End Set
    End Property
    Public Property PonudaFooterSjediste() As Boolean
        Get
            If _PonudaFooterSjediste = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value Then _PonudaFooterSjediste = 1 Else _PonudaFooterSjediste = 0
            NotifyPropertyChanged("PonudaFooterSjediste")
        End Set
    End Property
    Public Property PonudaFooterLinijaIznadWidth() As Integer
        Get
            Return _PonudaFooterLinijaIznadWidth
        End Get
        Set(value As Integer)
            _PonudaFooterLinijaIznadWidth = value
            NotifyPropertyChanged("PonudaFooterLinijaIznadWidth")
        End Set
    End Property
    Public Property PonudaFooterLinijaIznadBoja() As Color
        Get
            Return _PonudaFooterLinijaIznadBoja
        End Get
        Set(value As Color)
            _PonudaFooterLinijaIznadBoja = value
            NotifyPropertyChanged("PonudaFooterLinijaIznadBoja")
        End Set
    End Property
    Public Property PonudaFooterLinijaIznad() As Boolean
        Get
            If _PonudaFooterLinijaIznad = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value = True Then _PonudaFooterLinijaIznad = 1 Else _PonudaFooterLinijaIznad = 0
            NotifyPropertyChanged("PonudaFooterLinijaIznad")
        End Set
    End Property
    Public Property PonudaFooterAdresa() As Boolean
        Get
            If _PonudaFooterAdresa = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value Then _PonudaFooterAdresa = 1 Else _PonudaFooterAdresa = 0
            NotifyPropertyChanged("PonudaFooterAdresa")
        End Set
    End Property
    Public Property PonudaFooterImeTvrtke() As Boolean
        Get
            If _PonudaFooterImeTvrtke = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value Then _PonudaFooterImeTvrtke = 1 Else _PonudaFooterImeTvrtke = 0
            NotifyPropertyChanged("PonudaFooterImeTvrtke")
        End Set
    End Property
    Public Property PonudaBojaFooter() As Color
        Get
            Return _PonudaBojaFooter
        End Get
        Set(value As Color)
            _PonudaBojaFooter = value
            NotifyPropertyChanged("PonudaBojaFooter")
        End Set
    End Property
    Public Property PonudaBojaHeader() As Color
        Get
            Return _PonudaBojaHeader
        End Get
        Set(value As Color)
            _PonudaBojaHeader = value
            NotifyPropertyChanged("PonudaBojaHeader")
        End Set
    End Property
    Public Property PonudaFontF() As Font
        Get
            Return _PonudaFontF
        End Get
        Set(value As Font)
            _PonudaFontF = value
            NotifyPropertyChanged("PonudaFontF")
        End Set
    End Property
    Public Property PonudaFontM() As Font
        Get
            Return _PonudaFontM
        End Get
        Set(value As Font)
            _PonudaFontM = value
            NotifyPropertyChanged("PonudaFontM")
        End Set
    End Property
    Public Property PonudaFontV() As Font
        Get
            Return _PonudaFontV
        End Get
        Set(value As Font)
            _PonudaFontV = value
            NotifyPropertyChanged("PonudaFontV")
        End Set
    End Property
    ''' <summary>
    ''' May return Nothing on an instance that has never been through UcitajOpcije, because the
    ''' field has no initializer.
    ''' </summary>
    Public Property PonudaFontVNaziv() As Font
        Get
            Return _PonudaFontVNaziv
        End Get
        Set(value As Font)
            _PonudaFontVNaziv = value
            NotifyPropertyChanged("PonudaFontVNaziv")
        End Set
    End Property

    Public Property PonudaPotpisDirektora() As Boolean
        Get
            If _PonudaPotpisDirektora = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value Then _PonudaPotpisDirektora = 1 Else _PonudaPotpisDirektora = 0
            NotifyPropertyChanged("PonudaPotpisDirektora")
        End Set
    End Property

    Public Property PonudaArtikliSlika() As Boolean
        Get
            If _PonudaArtikliSlika = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value Then _PonudaArtikliSlika = 1 Else _PonudaArtikliSlika = 0
            NotifyPropertyChanged("PonudaArtikliSlika")
        End Set
    End Property
    Public Property PonudaArtikliSlikaVisina() As Decimal
        Get
            Return _PonudaArtikliSlikaVisina
        End Get
        Set(value As Decimal)
            _PonudaArtikliSlikaVisina = value
            NotifyPropertyChanged("PonudaArtikliSlikaVisina")
        End Set
    End Property
    Public Property IspisPonudaBojaVrh() As Color
        Get
            Return _IspisPonudaBojaVrh
        End Get
        Set(value As Color)
            _IspisPonudaBojaVrh = value
            NotifyPropertyChanged("IspisPonudaBojaVrh")
        End Set
    End Property
    Public Property IspisPonudaBojaGore() As Color
        Get
            Return _IspisPonudaBojaGore
        End Get
        Set(value As Color)
            _IspisPonudaBojaGore = value
            NotifyPropertyChanged("IspisPonudaBojaGore")
        End Set
    End Property
    Public Property IspisPonudaBojaDole() As Color
        Get
            Return _IspisPonudaBojaDole
        End Get
        Set(value As Color)
            _IspisPonudaBojaDole = value
            NotifyPropertyChanged("IspisPonudaBojaDole")
        End Set
    End Property
    Public Property IspisPonudaBojaArtikli() As Color
        Get
            Return _IspisPonudaBojaArtikli
        End Get
        Set(value As Color)
            _IspisPonudaBojaArtikli = value
            NotifyPropertyChanged("IspisPonudaBojaArtikli")
        End Set
    End Property
    Public Property IspisPonudaBojaRubovi() As Color
        Get
            Return _IspisPonudaBojaRubovi
        End Get
        Set(value As Color)
            _IspisPonudaBojaRubovi = value
            NotifyPropertyChanged("IspisPonudaBojaRubovi")
        End Set
    End Property

    Public Property PonudaLogoSirina() As Decimal
        Get
            Return _PonudaLogoSirina
        End Get
        Set(value As Decimal)
            _PonudaLogoSirina = value
            NotifyPropertyChanged("PonudaLogoSirina")
        End Set
    End Property

    Public Property PonudaLogoDoleSirina() As Decimal
        Get
            Return _PonudaLogoDoleSirina
        End Get
        Set(value As Decimal)
            _PonudaLogoDoleSirina = value
            NotifyPropertyChanged("PonudaLogoDoleSirina")
        End Set
    End Property

    Public Property PonudaLogoDoleVisina() As Decimal
        Get
            Return _PonudaLogoDoleVisina
        End Get
        Set(value As Decimal)
            _PonudaLogoDoleVisina = value
            NotifyPropertyChanged("PonudaLogoDoleVisina")
        End Set
    End Property
    Public Property PonudaMargineDesno() As Decimal
        Get
            Return _PonudaMargineDesno
        End Get
        Set(value As Decimal)
            _PonudaMargineDesno = value
            NotifyPropertyChanged("PonudaMargineDesno")
        End Set
    End Property
    Public Property PonudaMargineLijevo() As Decimal
        Get
            Return _PonudaMargineLijevo
        End Get
        Set(value As Decimal)
            _PonudaMargineLijevo = value
            NotifyPropertyChanged("PonudaMargineLijevo")
        End Set
    End Property
    Public Property PonudaLogoVisina() As Decimal
        Get
            Return _PonudaLogoVisina
        End Get
        Set(value As Decimal)
            _PonudaLogoVisina = value
            NotifyPropertyChanged("PonudaLogoVisina")
        End Set
    End Property
    Public Property PonudaGornjaSirina() As Decimal
        Get
            Return _PonudaGornjaSirina
        End Get
        Set(value As Decimal)
            _PonudaGornjaSirina = value
            NotifyPropertyChanged("PonudaGornjaSirina")
        End Set
    End Property

    Public Property PonudaArtikliRazmak() As Decimal
        Get
            Return _PonudaArtikliRazmak
        End Get
        Set(value As Decimal)
            _PonudaArtikliRazmak = value
            NotifyPropertyChanged("PonudaArtikliRazmak")
        End Set
    End Property
    Public Property PonudaVrhSirina() As Decimal
        Get
            Return _PonudaVrhSirina
        End Get
        Set(value As Decimal)
            _PonudaVrhSirina = value
            NotifyPropertyChanged("PonudaVrhSirina")
        End Set
    End Property
    Public Property PonudaRuboviSirina() As Decimal
        Get
            Return _PonudaRuboviSirina
        End Get
        Set(value As Decimal)
            _PonudaRuboviSirina = value
            NotifyPropertyChanged("PonudaRuboviSirina")
        End Set
    End Property
    Public Property PonudaDonjaSirina() As Decimal
        Get
            Return _PonudaDonjaSirina
        End Get
        Set(value As Decimal)
            _PonudaDonjaSirina = value
            NotifyPropertyChanged("PonudaDonjaSirina")
        End Set
    End Property
    Public Property PonudaArtikliSirina() As Decimal
        Get
            Return _PonudaArtikliSirina
        End Get
        Set(value As Decimal)
            _PonudaArtikliSirina = value
            NotifyPropertyChanged("PonudaArtikliSirina")
        End Set
    End Property
    Public Property PonudaIspisBanka() As Boolean
        Get
            If _PonudaIspisBanka = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value = True Then _PonudaIspisBanka = 1 Else _PonudaIspisBanka = 0
            NotifyPropertyChanged("PonudaIspisBanka")
        End Set
    End Property

    Public Property PonudaGraniceArtikli() As Boolean
        Get
            If _PonudaGraniceArtikli = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value = True Then _PonudaGraniceArtikli = 1 Else _PonudaGraniceArtikli = 0
            NotifyPropertyChanged("PonudaGraniceArtikli")
        End Set
    End Property
    Public Property PonudaGraniceDole() As Boolean
        Get
            If _PonudaGraniceDole = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value = True Then _PonudaGraniceDole = 1 Else _PonudaGraniceDole = 0
            NotifyPropertyChanged("PonudaGraniceDole")
        End Set
    End Property
    Public Property PonudaGraniceRubovi() As Boolean
        Get
            If _PonudaGraniceRubovi = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value = True Then _PonudaGraniceRubovi = 1 Else _PonudaGraniceRubovi = 0
            NotifyPropertyChanged("PonudaGraniceRubovi")
        End Set
    End Property
    Public Property PonudaGraniceTop() As Boolean
        Get
            If _PonudaGraniceTop = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value = True Then _PonudaGraniceTop = 1 Else _PonudaGraniceTop = 0
            NotifyPropertyChanged("PonudaGraniceTop")
        End Set
    End Property
    Public Property PonudaGraniceGore() As Boolean
        Get
            If _PonudaGraniceGore = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value = True Then _PonudaGraniceGore = 1 Else _PonudaGraniceGore = 0
            NotifyPropertyChanged("PonudaGraniceGore")
        End Set
    End Property
    Public Property PonudaZaglavljeLogo() As Integer
        Get
            Return _PonudaZaglavljeLogo
        End Get
        Set(value As Integer)
            _PonudaZaglavljeLogo = value
            NotifyPropertyChanged("PonudaZaglavljeLogo")
        End Set
    End Property

    Public Property PonudaFooterLogo() As Integer
        Get
            Return _PonudaFooterLogo
        End Get
        Set(value As Integer)
            _PonudaFooterLogo = value
            NotifyPropertyChanged("PonudaFooterLogo")
        End Set
    End Property

    Public Property PonudaDoleAutoLogoSize() As Boolean
        Get
            If _PonudaDoleAutoLogoSize = 0 Then Return False Else Return True
        End Get
        Set(value As Boolean)
            If value Then _PonudaDoleAutoLogoSize = 1 Else _PonudaDoleAutoLogoSize = 0
            NotifyPropertyChanged("PonudaDoleAutoLogoSize")
        End Set
    End Property

    ''' <summary>
    ''' This property is Private, so the public GetProperties and GetProperty calls used for
    ''' persistence never find it. Its value is neither saved nor loaded.
    ''' </summary>
    Private Property PonudaArtikliSlikaPozicija() As Integer
        Get
            Return _PonudaArtikliSlikaPozicija
        End Get
        Set(value As Integer)
            _PonudaArtikliSlikaPozicija = value
            NotifyPropertyChanged("PonudaArtikliSlikaPozicija")
        End Set
    End Property

    ''' <summary>
    ''' Unlike the other auto-size options, this one is exposed as a raw Integer. It persists as a
    ''' number.
    ''' </summary>
    Public Property PonudaArtikliSlikaAutoSize() As Integer
        Get
            Return _PonudaArtikliSlikaAutoSize
        End Get
        Set(value As Integer)
            _PonudaArtikliSlikaAutoSize = value
            NotifyPropertyChanged("PonudaArtikliSlikaAutoSize")
        End Set
    End Property

    Public Property PonudaIspisZiroTvrtka() As Boolean
        Get
            If _PonudaIspisZiroTvrtka = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value = True Then _PonudaIspisZiroTvrtka = 1 Else _PonudaIspisZiroTvrtka = 0
            NotifyPropertyChanged("PonudaIspisZiroTvrtka")
        End Set
    End Property
    Public Property PonudaIspisMBTvrtke() As Boolean
        Get
            If _PonudaIspisMBTvrtke = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value = True Then _PonudaIspisMBTvrtke = 1 Else _PonudaIspisMBTvrtke = 0
            NotifyPropertyChanged("PonudaIspisMBTvrtke")
        End Set
    End Property
    Public Property PonudaIspisSjedisteTvrtka() As Boolean
        Get
            If _PonudaIspisSjedisteTvrtka = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value = True Then _PonudaIspisSjedisteTvrtka = 1 Else _PonudaIspisSjedisteTvrtka = 0
            NotifyPropertyChanged("PonudaIspisSjedisteTvrtka")
        End Set
    End Property
    Public Property PonudaIspisFax() As Boolean
        Get
            If _PonudaIspisFax = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value = True Then _PonudaIspisFax = 1 Else _PonudaIspisFax = 0
            NotifyPropertyChanged("PonudaIspisFax")
        End Set
    End Property
    Public Property PonudaIspisTelefon() As Boolean
        Get
            If _PonudaIspisTelefon = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value = True Then _PonudaIspisTelefon = 1 Else _PonudaIspisTelefon = 0
            NotifyPropertyChanged("PonudaIspisTelefon")
        End Set
    End Property
    Public Property PonudaIspisMail() As Boolean
        Get
            If _PonudaIspisMail = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value = True Then _PonudaIspisMail = 1 Else _PonudaIspisMail = 0
            NotifyPropertyChanged("PonudaIspisMail")
        End Set
    End Property

    Public Property PonudaIspisMobitel() As Boolean
        Get
            If _PonudaIspisMobitel = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value = True Then _PonudaIspisMobitel = 1 Else _PonudaIspisMobitel = 0
            NotifyPropertyChanged("PonudaIspisMobitel")
        End Set
    End Property

    Public Property PonudaIspisSjedisteDrzava() As Boolean
        Get
            If _PonudaIspisSjedisteDrzava = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value = True Then _PonudaIspisSjedisteDrzava = 1 Else _PonudaIspisSjedisteDrzava = 0
            NotifyPropertyChanged("PonudaIspisSjedisteDrzava")
        End Set
    End Property

    Public Property PonudaIspisAdresaTvrtka() As Boolean
        Get
            If _PonudaIspisAdresaTvrtka = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value = True Then _PonudaIspisAdresaTvrtka = 1 Else _PonudaIspisAdresaTvrtka = 0
            NotifyPropertyChanged("PonudaIspisAdresaTvrtka")
        End Set
    End Property

    Public Property PonudaIspisNazivTvrtka() As Boolean
        Get
            If _PonudaIspisNazivTvrtka = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value = True Then _PonudaIspisNazivTvrtka = 1 Else _PonudaIspisNazivTvrtka = 0
            NotifyPropertyChanged("PonudaIspisNazivTvrtka")
        End Set
    End Property

    Public Property PonudaIspisKontaktTvrtka() As Boolean
        Get
            If _PonudaIspisKontaktTvrtka = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value = True Then _PonudaIspisKontaktTvrtka = 1 Else _PonudaIspisKontaktTvrtka = 0
            NotifyPropertyChanged("PonudaIspisKontaktTvrtka")
        End Set
    End Property

    Public Property PonudaAutoLogoSize() As Boolean
        Get
            If _PonudaAutoLogoSize = 0 Then Return False Else Return True
        End Get
        Set(value As Boolean)
            If value Then _PonudaAutoLogoSize = 1 Else _PonudaAutoLogoSize = 0
            NotifyPropertyChanged("PonudaAutoLogoSize")
        End Set
    End Property

    Public Property PonudaZaglavljeTekst() As Integer
        Get
            Return _PonudaZaglavljeTekst
        End Get
        Set(value As Integer)
            _PonudaZaglavljeTekst = value
            NotifyPropertyChanged("PonudaZaglavljeTekst")
        End Set
    End Property

    Public Property PonudaTXTDodatni() As String
        Get
            Return _PonudaTXTDodatni
        End Get
        Set(value As String)
            _PonudaTXTDodatni = value
            NotifyPropertyChanged("PonudaTXTDodatni")
        End Set
    End Property

    Public Property PonudaLOGO() As Boolean
        Get
            If _PonudaLOGO = 0 Then Return False Else Return True
        End Get
        Set(value As Boolean)
            If value Then _PonudaLOGO = 1 Else _PonudaLOGO = 0
            NotifyPropertyChanged("PonudaLOGO")
        End Set
    End Property

    Public Property PonudaLOGO_DOLE() As Boolean
        Get
            If _PonudaLOGO_DOLE = 0 Then Return False Else Return True
        End Get
        Set(value As Boolean)
            If value Then _PonudaLOGO_DOLE = 1 Else _PonudaLOGO_DOLE = 0
            NotifyPropertyChanged("PonudaLOGO_DOLE")
        End Set
    End Property
    Public Property PonudaTesktIspredDatumaBool() As Boolean
        Get
            ' Written with > 0, so any nonzero byte reads as True. The setter still stores only 0
            ' or 1.
            Return _PonudaTesktIspredDatumaBool > 0
        End Get
        Set(value As Boolean)
            If value = True Then _PonudaTesktIspredDatumaBool = 1 Else _PonudaTesktIspredDatumaBool = 0
            NotifyPropertyChanged("PonudaTesktIspredDatumaBool")
        End Set
    End Property
    Public Property PonudaTesktIspredDatuma() As String
        Get
            Return _PonudaTesktIspredDatuma
        End Get
        Set(value As String)
            _PonudaTesktIspredDatuma = value
            NotifyPropertyChanged("PonudaTesktIspredDatuma")
        End Set
    End Property
    Public Property PonudaArtikliDodatnoCrta() As Boolean
        Get
            If _PonudaArtikliDodatnoCrta = 0 Then Return False Else Return True
        End Get
        Set(value As Boolean)
            If value Then _PonudaArtikliDodatnoCrta = 1 Else _PonudaArtikliDodatnoCrta = 0
            NotifyPropertyChanged("PonudaArtikliDodatnoCrta")
        End Set
    End Property
    ''' <summary>
    ''' The public name PonudaFooterAlajn, not the field name _PonudaFooterAlign, is what appears in
    ''' the XML and in the change notification. Renaming the property would orphan saved values.
    ''' </summary>
    Public Property PonudaFooterAlajn() As Integer
        Get

            Return _PonudaFooterAlign
        End Get
        Set(value As Integer)
            _PonudaFooterAlign = value
            NotifyPropertyChanged("PonudaFooterAlajn")
        End Set
    End Property
    Public Property PonudaFooterDodatniTekst() As String
        Get
            Return _PonudaFooterDodatniTekst
        End Get
        Set(value As String)
            _PonudaFooterDodatniTekst = value
            NotifyPropertyChanged("PonudaFooterDodatniTekst")
        End Set
    End Property
    Public Property PonudaFooterDodatniRazmak() As Decimal
        Get
            Return _PonudaFooterDodatniRazmak
        End Get
        Set(value As Decimal)
            _PonudaFooterDodatniRazmak = value
            NotifyPropertyChanged("PonudaFooterDodatniRazmak")
        End Set
    End Property

    ''' <summary>
    ''' As with PonudaFooterAlajn, the persisted key is this property name, which differs in
    ''' spelling from its backing field.
    ''' </summary>
    Public Property PonudaFooterDodatniTekstAlajn() As Integer
        Get
            Return _PonudaFooterDodatniTekstAlign
        End Get
        Set(value As Integer)
            _PonudaFooterDodatniTekstAlign = value
            NotifyPropertyChanged("PonudaFooterDodatniTekstAlajn")
        End Set
    End Property
    Public Property PonudaFontDodatno() As Font
        Get
            Return _PonudaFontDodatno
        End Get
        Set(value As Font)
            _PonudaFontDodatno = value
            NotifyPropertyChanged("PonudaFontDodatno")
        End Set
    End Property
    Public Property PonudaFooterTemeljniKapital() As Boolean
        Get
            If _PonudaFooterTemeljniKapital = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value Then _PonudaFooterTemeljniKapital = 1 Else _PonudaFooterTemeljniKapital = 0
            NotifyPropertyChanged("PonudaFooterTemeljniKapital")
        End Set
    End Property

    Public Property PonudaFooterOdgovornaOsoba() As Boolean
        Get
            If _PonudaFooterOdgovornaOsoba = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value Then _PonudaFooterOdgovornaOsoba = 1 Else _PonudaFooterOdgovornaOsoba = 0
            NotifyPropertyChanged("PonudaFooterOdgovornaOsoba")
        End Set
    End Property

    Public Property PonudaHeaderOIB() As Boolean
        Get
            If _PonudaHeaderOIB = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value Then _PonudaHeaderOIB = 1 Else _PonudaHeaderOIB = 0
            NotifyPropertyChanged("PonudaHeaderOIB")
        End Set
    End Property

    Public Property PonudaFooterOIB() As Boolean
        Get
            If _PonudaFooterOIB = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value Then _PonudaFooterOIB = 1 Else _PonudaFooterOIB = 0
            NotifyPropertyChanged("PonudaFooterOIB")
        End Set
    End Property

    Public Property PonudaFooterMBS() As Boolean
        Get
            If _PonudaFooterMBS = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value Then _PonudaFooterMBS = 1 Else _PonudaFooterMBS = 0
            NotifyPropertyChanged("PonudaFooterMBS")
        End Set
    End Property
    Public Property PonudaArtikliDodatno() As Boolean
        Get
            If _PonudaArtikliDodatno = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value Then _PonudaArtikliDodatno = 1 Else _PonudaArtikliDodatno = 0
            NotifyPropertyChanged("PonudaArtikliDodatno")
        End Set
    End Property
    Public Property PonudaTekstPrijeArtikala() As String
        Get
            Return _PonudaTekstPrijeArtikala
        End Get
        Set(value As String)
            _PonudaTekstPrijeArtikala = value
            NotifyPropertyChanged("PonudaTekstPrijeArtikala")
        End Set
    End Property
    Public Property PonudaOIBPartnerLijevo() As Boolean
        Get
            If _PonudaOIBPartnerLijevo = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value Then _PonudaOIBPartnerLijevo = 1 Else _PonudaOIBPartnerLijevo = 0
            NotifyPropertyChanged("PonudaOIBPartnerLijevo")
        End Set
    End Property
    Public Property IspisRekapitulacijaPorezaPonude() As Boolean
        Get
            ' Any nonzero byte counts as True. The field's initializer of 1 means the tax recap is
            ' on by default.
            Return _IspisRekapitulacijaPorezaPonude > 0
        End Get
        Set(value As Boolean)
            If value Then _IspisRekapitulacijaPorezaPonude = 1 Else _IspisRekapitulacijaPorezaPonude = 0
            NotifyPropertyChanged("IspisRekapitulacijaPorezaPonude")
        End Set
    End Property

    Public Property PonudeIspisBrojKopija() As Integer
        Get
            Return _PonudeIspisBrojKopija
        End Get
        Set(value As Integer)
            _PonudeIspisBrojKopija = value
            NotifyPropertyChanged("PonudeIspisBrojKopija")
        End Set
    End Property


    Public Property PonudeIzradio() As Boolean
        Get
            If _PonudeIzradio = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value = True Then _PonudeIzradio = 1 Else _PonudeIzradio = 0
            NotifyPropertyChanged("PonudeIzradio")
        End Set
    End Property
    Public Property PonudeTekstIznadDatuma() As Boolean
        Get
            If _PonudeTekstIznadDatuma = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value = True Then _PonudeTekstIznadDatuma = 1 Else _PonudeTekstIznadDatuma = 0
            NotifyPropertyChanged("PonudeTekstIznadDatuma")
        End Set
    End Property

    Public Property PonudeTekstIznadDatumaTekst() As String
        Get
            Return _PonudeTekstIznadDatumaTekst
        End Get
        Set(value As String)
            _PonudeTekstIznadDatumaTekst = value
            NotifyPropertyChanged("PonudeTekstIznadDatumaTekst")
        End Set
    End Property
    Public Property PonudaHeaderIBAN() As Boolean
        Get
            If _PonudaHeaderIBAN = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value Then _PonudaHeaderIBAN = 1 Else _PonudaHeaderIBAN = 0
            NotifyPropertyChanged("PonudaHeaderIBAN")
        End Set
    End Property

    Public Property PonudaFooterIBAN() As Boolean
        Get
            If _PonudaFooterIBAN = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value Then _PonudaFooterIBAN = 1 Else _PonudaFooterIBAN = 0
            NotifyPropertyChanged("PonudaFooterIBAN")
        End Set
    End Property

    ''' <summary>
    ''' Maps an option name saved for another document kind onto a property of this class, or
    ''' returns Nothing. UcitajOpcije calls it only when loading from a template, and only after an
    ''' exact name lookup has failed.
    ''' </summary>
    Private Function PrevediOpciju(name As String) As Reflection.PropertyInfo
        Dim f As Reflection.PropertyInfo = Nothing
        Try
            ' Select Case compares case-insensitively here because of Option Compare Text. The
            ' Regex and String.Replace calls below are case-sensitive.
            Select Case name
                ' These names would not translate correctly through the generic rewrite, so they
                ' are mapped to fixed targets. For example, two different "IzradioTekst" options
                ' both feed the single PonudeIzradio flag.
                Case "NarudzbeniceIzradioTekst", "OtpremniceIzradioTekst"
                    f = Me.GetType.GetProperty("PonudeIzradio")
                Case "IspisRekapitulacijaPoreza"
                    f = Me.GetType.GetProperty("IspisRekapitulacijaPorezaPonude")

                Case "NarudzbenicaTekstPoslijeArtikala"
                    f = Me.GetType.GetProperty("PonudaTXTDodatni")
                Case "OtpremnicaBojaGore", "FakturaBojaGore"
                    f = Me.GetType.GetProperty("IspisPonudaBojaGore")
                Case "FakturaMaloprodajniNacin"
                    f = Me.GetType.GetProperty("PonudeIspisMaloprodaja")
                Case Else
                    ' The generic rewrite replaces the anchored prefix "Racuni" before "Racun", so
                    ' RacuniIspisBrojKopija becomes PonudeIspisBrojKopija. In the reverse order it
                    ' would become PonudaiIspisBrojKopija. After that, the Otpremnica, Faktura and
                    ' Narudzbenica stems anywhere in the name become Ponuda or Ponude; for
                    ' example, FakturaFooterWeb becomes PonudaFooterWeb.
                    f = Me.GetType.GetProperty(System.Text.RegularExpressions.Regex.Replace(System.Text.RegularExpressions.Regex.Replace(name, "^Racuni", "Ponude"), "^Racun", "Ponuda").Replace("Otpremnica", "Ponuda").Replace("Faktura", "Ponuda").Replace("Narudzbenica", "Ponuda").Replace("Otpremnice", "Ponude").Replace("Fakture", "Ponude").Replace("Narudzbenice", "Ponude"))
            End Select
            If f IsNot Nothing Then
                ' A translated name that lands on the offer title is dropped. For example,
                ' "NaslovFaktura" rewrites to "NaslovPonuda" and is then discarded.
                If f.Name = "NaslovPonuda" Then
                    f = Nothing
                End If
            End If
        Catch ex As Exception
        End Try

        ' Any exception during lookup is swallowed and leaves f as Nothing, which the caller
        ' treats as "no such option".
        Return f
    End Function

    ''' <summary>
    ''' Loads options from an XML string produced by XmlOpcije, or from a template of another
    ''' document kind when UcitavamIzPredloska is True. It returns False if the XML cannot be parsed
    ''' or the outer block throws. The defaulting steps after the Try run on both success and
    ''' failure.
    ''' </summary>
    Public Function UcitajOpcije(strXml As String, UcitavamIzPredloska As Boolean) As Boolean
        Dim uspjeh As Boolean
        Try

            ' This must happen before the attribute loop so that the check after the loop can tell
            ' whether the XML carried a PrimateljPDVID value.
            _PrimateljPDVID = -1
            Dim doc As XmlDocument = New XmlDocument
            doc.LoadXml(strXml)
            Dim RootNode As XmlNode
            ' Only a declaration whose text is exactly this one (compared case-insensitively) is
            ' skipped in favour of the second node. XmlOpcije writes no declaration, so its output
            ' takes the Else branch with <root> as the first child.
            If doc.ChildNodes(0).InnerText = "version=""1.0"" standalone=""yes""" Then
                RootNode = doc.ChildNodes(1)
            Else
                RootNode = doc.ChildNodes(0)
            End If
            ' The first child of the root must be the options element. XmlOpcije appends Opcije
            ' before any HUB element, so this order must be kept when writing.
            Dim x As XmlNode = RootNode.ChildNodes(0)
            For Each Attribute As XmlAttribute In x.Attributes
                ' Each attribute has its own Try, so a value that fails to convert skips only that
                ' option and the loop continues with the next attribute.
                Try
                    Dim propertyInfo As Reflection.PropertyInfo = Me.GetType.GetProperty(Attribute.Name)
                    ' An exact property name always wins. Translation through PrevediOpciju is
                    ' tried only for template loads and only when no property has that name.
                    If UcitavamIzPredloska = True AndAlso propertyInfo Is Nothing Then
                        propertyInfo = PrevediOpciju(Attribute.Name)
                    End If
                    If propertyInfo Is Nothing = False Then
                        ' Properties with any custom attribute, such as PredlozakHUB with its
                        ' Category attribute, are excluded here just as XmlOpcije excludes them
                        ' when writing.
                        If propertyInfo.GetCustomAttributes(False).Length = 0 Then
                            If propertyInfo.CanWrite = True Then
                                Dim strtype As String = propertyInfo.PropertyType.ToString
                                ' Type names are compared as strings, case-insensitively under
                                ' Option Compare Text. Each branch must match what XmlOpcije wrote
                                ' for the same type.
                                If strtype = "System.String" Then
                                    propertyInfo.SetValue(Me, Attribute.Value, Nothing)
                                ElseIf strtype = "System.Boolean" Then
                                    ' XmlOpcije writes Booleans as "True" or "False", which CBool
                                    ' parses. Numeric text is also accepted, for example "0" gives
                                    ' False and "1" gives True.
                                    propertyInfo.SetValue(Me, CBool(Attribute.Value), Nothing)
                                ElseIf strtype = "System.Byte" Then
                                    propertyInfo.SetValue(Me, CByte(Attribute.Value), Nothing)
                                ElseIf strtype = "System.Int32" Then
                                    propertyInfo.SetValue(Me, CInt(Attribute.Value), Nothing)
                                ElseIf strtype = "System.Decimal" Then
                                    ' Decimals are stored as OA currency, the value times 10000 as
                                    ' a Long. For example, the attribute "15000" becomes 1.5, and
                                    ' 120000 becomes the default footer spacing of 12.
                                    propertyInfo.SetValue(Me, Decimal.FromOACurrency(CLng(Attribute.Value)), Nothing)
                                ElseIf strtype = "Tipovi.Class1+PredlozakOrientation" OrElse strtype = "Tipovi.Class1+DocumentContentAlign" Then
                                    ' The boxed Integer is handed straight to the enum-typed
                                    ' setter. If that assignment fails, the exception is swallowed
                                    ' and the property keeps its value.
                                    Try
                                        propertyInfo.SetValue(Me, CInt(Attribute.Value), Nothing)
                                    Catch ex As Exception
                                    End Try
                                ElseIf strtype = "System.Drawing.Color" Then
                                    ' Colours are stored as "A;R;G;B" in decimal. For example,
                                    ' Color.Black is saved as "255;0;0;0" and rebuilt with
                                    ' FromArgb(255, 0, 0, 0).
                                    Dim sArgb As String() = Attribute.Value.Split(";".ToCharArray)
                                    ' Any other number of parts leaves the colour unchanged. A
                                    ' part outside 0 to 255 makes FromArgb throw, and the
                                    ' per-attribute Catch then skips it.
                                    If sArgb.Length = 4 Then
                                        Dim cA As Integer
                                        Dim cR As Integer
                                        Dim cG As Integer
                                        Dim cB As Integer
                                        cA = CInt(sArgb(0))
                                        cR = CInt(sArgb(1))
                                        cG = CInt(sArgb(2))
                                        cB = CInt(sArgb(3))
                                        propertyInfo.SetValue(Me, Color.FromArgb(cA, cR, cG, cB), Nothing)
                                    End If
                                ElseIf strtype = "System.Drawing.Font" Then
                                    ' FontUcitajFont returns Nothing on any failure. In that case
                                    ' the property keeps its current font instead of being set to
                                    ' Nothing.
                                    Dim newFont As Font = FontUcitajFont(Attribute.Value.ToString)
                                    If newFont Is Nothing = False Then
                                        propertyInfo.SetValue(Me, newFont, Nothing)
                                    End If
                                ElseIf strtype = "System.DateTime" Then
                                    Try
                                        ' The value round-trips DateTime.ToBinary, so the date's
                                        ' Kind is preserved. A failed parse leaves the property
                                        ' unchanged.
                                        propertyInfo.SetValue(Me, Date.FromBinary(CLng(Attribute.Value)), Nothing)
                                    Catch ex As Exception
                                    End Try
                                ElseIf strtype = "Baza.SortableBindingList`1[Baza.Kolona]" Then
                                Else
                                    ' Any other type receives the raw attribute string. This only
                                    ' succeeds where the setter can accept a String; otherwise the
                                    ' per-attribute Catch skips it.
                                    propertyInfo.SetValue(Me, Attribute.Value, Nothing)
                                End If
                            End If
                        End If
                    End If

                Catch ex As Exception
                End Try
            Next
            ' Column order is read from the whole document here, separately from the attribute
            ' loop, which deliberately skips the column list type.
            ReadRedosljedXml(doc)
            ' A HUB element under the root holds the HUB options.
            If RootNode("HUB") IsNot Nothing Then
                _PredlozakHUB.UcitajOpcije(doc)
            End If
            ' Reached only if the loop and the HUB read completed. Per-attribute failures inside
            ' the loop do not make the result False.
            uspjeh = True
        Catch ex As Exception
            uspjeh = False
        End Try
        ' No PrimateljPDVID attribute was read, so the company setting from
        ' bOpcijeTvrtka.PartnerIspisPDV_ID is taken. This also runs after a failed load.
        If _PrimateljPDVID = -1 Then PrimateljPDVID = bOpcijeTvrtka.PartnerIspisPDV_ID
        ' Older XML without a PonudaFontVNaziv attribute leaves the field as Nothing. It then
        ' falls back to the main large font object.
        If _PonudaFontVNaziv Is Nothing Then _PonudaFontVNaziv = _PonudaFontV
        ' If reading produced no columns, the default column set is built from the flags just
        ' loaded, so the flags must be set before this line runs.
        If RedosljedKolona.Count = 0 Then InitRedosljedKolona()
        ' Handlers are attached last so that the columns created or loaded above are all covered,
        ' whichever path created them.
        AddHandlerRedosljedKolona()
        Return uspjeh
    End Function
    ''' <summary>
    ''' Builds the default item-table columns from the current flag fields. Each Boolean argument is
    ''' True when its byte flag is nonzero, while Naziv and Kolicina are always passed True and the
    ''' ten Dodatno columns and NabavnaCijena are always passed False.
    ''' </summary>
    Private Sub InitRedosljedKolona()

        ' w spreads 100 over the count from PonudaBrojKolona. With the field defaults the count is
        ' 9, so w is about 11.11: Naziv gets CInt(277.8) = 278, a w*10 column gets 111, and
        ' RedniBroj gets CInt(55.6) = 56.
        Dim w As Single = CSng(100 / PonudaBrojKolona())
        ' A new list replaces whatever RedosljedKolona held. Handlers for the new columns are
        ' attached later by AddHandlerRedosljedKolona in UcitajOpcije.
        RedosljedKolona = New SortableBindingList(Of Kolona)
        RedosljedKolona.Add(New Kolona("RedniBroj", 1, If(_RedniBrojeviArtikliPonuda = 0, False, True), CInt(w * 5), bTrenutniJezik.Rbr))
        RedosljedKolona.Add(New Kolona("Sifra", 2, If(_PonudaArtikliSifra = 0, False, True), CInt(w * 10), bTrenutniJezik.Sifra))
        RedosljedKolona.Add(New Kolona("Naziv", 3, True, CInt(w * 25), bTrenutniJezik.NazivArtikla))
        RedosljedKolona.Add(New Kolona("KataloskiBroj", 4, If(_PonudaArtikliKataloski = 0, False, True), CInt(w * 10), bTrenutniJezik.KataloskiBroj))
        RedosljedKolona.Add(New Kolona("Mjera", 5, If(_PonudaArtikliMjera = 0, False, True), CInt(w * 10), bTrenutniJezik.MjernaJedinica))
        RedosljedKolona.Add(New Kolona("Kolicina", 6, True, CInt(w * 10), bTrenutniJezik.Kolicina))
        RedosljedKolona.Add(New Kolona("Cijena", 7, If(_PonudaArtikliCijena = 0, False, True), CInt(w * 10), bTrenutniJezik.Cijena))
        RedosljedKolona.Add(New Kolona("Rabat", 8, If(_PonudaArtikliRabatKN = 0, False, True), CInt(w * 10), bTrenutniJezik.RabatIznos))
        RedosljedKolona.Add(New Kolona("RabatPosto", 9, If(_PonudaArtikliRabatPosto = 0, False, True), CInt(w * 10), bTrenutniJezik.RabatPosto))
        RedosljedKolona.Add(New Kolona("CijenaRabat", 10, If(_PonudaArtikliCijenaRabat = 0, False, True), CInt(w * 10), bTrenutniJezik.CijenaMinusRabat))
        RedosljedKolona.Add(New Kolona("PopustPosto", 11, If(_PonudaArtikliPopustPosto = 0, False, True), CInt(w * 10), bTrenutniJezik.PopustPosto))
        RedosljedKolona.Add(New Kolona("Popust", 12, If(_PonudaArtikliPopust = 0, False, True), CInt(w * 10), bTrenutniJezik.PopustIznos))
        RedosljedKolona.Add(New Kolona("PoreznaStopa", 13, If(_PonudaArtikliPoreznaStopa = 0, False, True), CInt(w * 10), bTrenutniJezik.PorezKolona))
        RedosljedKolona.Add(New Kolona("Iznos", 14, If(_PonudaArtikliIznos = 0, False, True), CInt(w * 10), bTrenutniJezik.Iznos))
        ' Captions for the ten extra columns come from the company options in bOpcijeTvrtka rather
        ' than from bTrenutniJezik.
        RedosljedKolona.Add(New Kolona("Dodatno1", 15, False, CInt(w * 10), bOpcijeTvrtka.ArtikalDodatno1))
        RedosljedKolona.Add(New Kolona("Dodatno2", 16, False, CInt(w * 10), bOpcijeTvrtka.ArtikalDodatno2))
        RedosljedKolona.Add(New Kolona("Dodatno3", 17, False, CInt(w * 10), bOpcijeTvrtka.ArtikalDodatno3))
        RedosljedKolona.Add(New Kolona("Dodatno4", 18, False, CInt(w * 10), bOpcijeTvrtka.ArtikalDodatno4))
        RedosljedKolona.Add(New Kolona("Dodatno5", 19, False, CInt(w * 10), bOpcijeTvrtka.ArtikalDodatno5))
        RedosljedKolona.Add(New Kolona("Dodatno6", 20, False, CInt(w * 10), bOpcijeTvrtka.ArtikalDodatno6))
        RedosljedKolona.Add(New Kolona("Dodatno7", 21, False, CInt(w * 10), bOpcijeTvrtka.ArtikalDodatno7))
        RedosljedKolona.Add(New Kolona("Dodatno8", 22, False, CInt(w * 10), bOpcijeTvrtka.ArtikalDodatno8))
        RedosljedKolona.Add(New Kolona("Dodatno9", 23, False, CInt(w * 10), bOpcijeTvrtka.ArtikalDodatno9))
        RedosljedKolona.Add(New Kolona("Dodatno10", 24, False, CInt(w * 10), bOpcijeTvrtka.ArtikalDodatno10))
        ' NabavnaCijena is added before PorezIznos and PorezPlusIznos but carries 27, so the list
        ' position does not follow the second argument here.
        RedosljedKolona.Add(New Kolona("NabavnaCijena", 27, False, CInt(w * 10), bTrenutniJezik.NabavnaCijena))
        RedosljedKolona.Add(New Kolona("PorezIznos", 25, If(_PonudaArtikliPorezIznos = 0, False, True), CInt(w * 10), bTrenutniJezik.PorezIznosKolona))
        RedosljedKolona.Add(New Kolona("PorezPlusIznos", 26, If(_PonudaArtikliIznosPlusPorez = 0, False, True), CInt(w * 10), bTrenutniJezik.PorezPlusIznosKolona))

    End Sub

    ''' <summary>
    ''' Counts columns for width scaling. It starts from 6, subtracts one each for price and amount
    ''' when they are off, and adds one for each other optional column flag equal to exactly 1. The
    ''' result ranges from 4 to 17, so InitRedosljedKolona never divides by zero.
    ''' </summary>
    Private Function PonudaBrojKolona() As Integer
        Dim i As Integer = 6
        If _PonudaArtikliCijena = 0 Then i -= 1
        If _PonudaArtikliIznos = 0 Then i -= 1
        ' The additions test = 1 while the subtractions test = 0. A flag holding 2 therefore
        ' neither adds nor subtracts, although InitRedosljedKolona would still pass True for that
        ' column.
        If _PonudaArtikliCijenaRabat = 1 Then i += 1
        If _PonudaArtikliPorezIznos = 1 Then i += 1
        If _PonudaArtikliIznosPlusPorez = 1 Then i += 1
        If _PonudaArtikliKataloski = 1 Then i += 1
        If _PonudaArtikliMjera = 1 Then i += 1
        If _PonudaArtikliRabatKN = 1 Then i += 1
        If _PonudaArtikliRabatPosto = 1 Then i += 1
        If _PonudaArtikliPopust = 1 Then i += 1
        If _PonudaArtikliPopustPosto = 1 Then i += 1
        If _PonudaArtikliPoreznaStopa = 1 Then i += 1
        If _PonudaArtikliSifra = 1 Then i += 1
        Return i
    End Function

    ''' <summary>
    ''' Serializes all eligible options into a string. The form is &lt;root&gt;&lt;Opcije .../&gt;,
    ''' then an optional &lt;HUB&gt;, then whatever WriteRedosljedXml adds. UcitajOpcije relies on
    ''' Opcije being the first child of root.
    ''' </summary>
    Public Function XmlOpcije() As String
        Dim s1 As String = String.Empty

        ' GetProperties returns public properties only, including inherited ones. Private
        ' properties such as PonudaArtikliSlikaPozicija are never written.
        Dim properties As System.Reflection.PropertyInfo() = Me.GetType.GetProperties()

        Dim prop As System.Reflection.PropertyInfo

        Dim doc As XmlDocument = New XmlDocument
        ' No XML declaration is written, which is why UcitajOpcije takes its Else branch and uses
        ' the first child as root.
        doc.LoadXml("<root></root>")
        Dim root As XmlElement = doc.DocumentElement
        Dim xmlNodeOpcije = doc.CreateElement("Opcije")
        root.AppendChild(xmlNodeOpcije)
        For Each prop In properties
            If prop Is Nothing = False Then
                ' Read-only properties and those with any custom attribute are skipped. This
                ' mirrors the filter in UcitajOpcije so that every saved attribute has a matching
                ' writable target.
                If prop.CanWrite = True AndAlso prop.GetCustomAttributes(False).Length = 0 Then
                    Dim property_Attribute = doc.CreateAttribute(prop.Name)
                    Dim strtype As String = prop.PropertyType.ToString
                    ' These types are written with ToString. Booleans come out as "True" or
                    ' "False", and Byte and Int32 as plain decimal numbers.
                    If strtype = "System.String" OrElse strtype = "System.Int32" OrElse strtype = "System.Integer" OrElse strtype = "System.Byte" OrElse strtype = "System.Boolean" Then
                        property_Attribute.Value = prop.GetValue(Me, Nothing).ToString
                    ElseIf strtype = "System.Decimal" Then
                        ' ToOACurrency multiplies by 10000 and rounds to a Long. For example, 0.5
                        ' is written as "5000" and 12 as "120000".
                        property_Attribute.Value = Decimal.ToOACurrency(CDec(prop.GetValue(Me, Nothing))).ToString
                    ElseIf strtype = "System.Drawing.Color" Then
                        Dim objColor As Color = CType(prop.GetValue(Me, Nothing), Color)
                        ' Written as "A;R;G;B". For example, DarkGray is written as
                        ' "255;169;169;169", the four-part form that the loader checks for.
                        property_Attribute.Value = objColor.A.ToString & ";" & objColor.R.ToString & ";" & objColor.G.ToString & ";" & objColor.B.ToString
                    ElseIf strtype = "System.Drawing.Font" Then
                        ' FontDajFontString returns an empty string if serialization fails, and
                        ' that empty attribute is still written.
                        property_Attribute.Value = FontDajFontString(CType(prop.GetValue(Me, Nothing), System.Drawing.Font))
                    ElseIf strtype = "System.DateTime" Then
                        ' ToBinary keeps the DateTime Kind, and FromBinary in UcitajOpcije
                        ' reverses it.
                        property_Attribute.Value = CDate(prop.GetValue(Me, Nothing)).ToBinary().ToString()
                    ElseIf strtype = "Tipovi.Class1+PredlozakOrientation" OrElse strtype = "Tipovi.Class1+DocumentContentAlign" Then
                        Try
                            property_Attribute.Value = CStr(CInt(prop.GetValue(Me, Nothing)))
                        Catch ex As Exception
                        End Try
                    Else
                        ' Any other public, writable, attribute-free type is written through
                        ' ToString. This includes enum types outside the two named above.
                        property_Attribute.Value = prop.GetValue(Me, Nothing).ToString
                    End If
                    xmlNodeOpcije.Attributes.Append(property_Attribute)
                End If
            End If
        Next
        ' The HUB element is appended after Opcije, keeping Opcije as the first child that
        ' UcitajOpcije reads.
        If IspisHUB Then
            xmlNodeOpcije = doc.CreateElement("HUB")
            _PredlozakHUB.SpremiOpcije(xmlNodeOpcije)
            root.AppendChild(xmlNodeOpcije)
        End If
        ' Column order is written into the same document after the options, and ReadRedosljedXml
        ' reads it back from there.
        WriteRedosljedXml(doc)
        s1 = doc.OuterXml
        doc = Nothing
        Return s1

    End Function

    ''' <summary>
    ''' Serializes a Font with BinaryFormatter into Base64 text, which is then passed through
    ''' FormatXml. Any exception is swallowed and gives an empty string.
    ''' </summary>
    Private Function FontDajFontString(m_font As Font) As String
        Dim w As String = String.Empty
        Try
            Dim binary_formatter As New BinaryFormatter
            Dim stream As New MemoryStream
            ' Serialize the object into the stream.
            binary_formatter.Serialize(stream, m_font)
            ' The Base64 step turns the binary stream into text that fits in an XML attribute
            ' value.
            w = FormatXml(Convert.ToBase64String(stream.ToArray))

            ' Close the MemoryStream.
            stream.Close()
        Catch ex As Exception
        End Try
        Return w
    End Function

    ''' <summary>
    ''' Rebuilds a Font from Base64 text. Invalid Base64, a type rejected by FontBinder, or a stream
    ''' that is not a Font all end in the Catch and return Nothing.
    ''' </summary>
    Private Function FontUcitajFont(ByVal InnerText As String) As Font
        Dim f As Font = Nothing
        Try
            Dim binary_formatter As New BinaryFormatter
            ' Only a font and its enums may be read back.
            binary_formatter.Binder = New FontBinder
            ' Base64 decode to get a byte array.
            Dim bytes() As Byte = Convert.FromBase64String(InnerText)
            ' Deserialize.
            Dim stream As New MemoryStream(bytes)
            ' DirectCast requires the deserialized object to be exactly a Font. Anything else
            ' throws and is caught.
            f = DirectCast(binary_formatter.Deserialize(stream), Font)
        Catch ex As Exception
        End Try
        Return f
    End Function

    ''' <summary>
    ''' Restricts deserialization to three type names. The assembly name is ignored and only the
    ''' full type name is compared, case-insensitively under Option Compare Text.
    ''' </summary>
    Private Class FontBinder
        Inherits System.Runtime.Serialization.SerializationBinder

        Public Overrides Function BindToType(assemblyName As String, typeName As String) As Type
            If typeName = GetType(Font).FullName Then Return GetType(Font)
            If typeName = GetType(FontStyle).FullName Then Return GetType(FontStyle)
            If typeName = GetType(GraphicsUnit).FullName Then Return GetType(GraphicsUnit)
            ' Any other type stops deserialization with this exception. FontUcitajFont catches it
            ' and returns Nothing.
            Throw New System.Runtime.Serialization.SerializationException(typeName)
        End Function
    End Class

    ''' <summary>
    ''' Walks the public properties and assigns the value of each DefaultValue attribute found on a
    ''' property. Properties without that attribute are left untouched.
    ''' </summary>
    Public Function PropertySetDefault() As Boolean
        Dim properties As System.Reflection.PropertyInfo() = Me.GetType.GetProperties()
        For Each prop As System.Reflection.PropertyInfo In properties
            Dim att As Object() = prop.GetCustomAttributes(False)
            If att.Length > 0 Then
                For i As Integer = 0 To att.Length - 1
                    If TypeOf att(i) Is ComponentModel.DefaultValueAttribute Then
                        ' The attribute's value is assigned as is, so its type must match the
                        ' property type or SetValue throws.
                        prop.SetValue(Me, CType(att(i), ComponentModel.DefaultValueAttribute).Value, Nothing)
                    End If
                Next
            End If
        Next
    End Function

    ''' <summary>
    ''' Creates the HUB options and an empty column list. The empty list lets UcitajOpcije detect
    ''' that no columns exist yet and build the defaults.
    ''' </summary>
    Public Sub New()

        ' The shared bPredlozakPonuda is pointed at each newly constructed instance, so the most
        ' recently created one replaces any earlier one.
        bPredlozakPonuda = Me

        _PredlozakHUB = New PredlozakHUB
        Me.RedosljedKolona = New SortableBindingList(Of Kolona)

    End Sub

    ''' <summary>
    ''' Removing before adding keeps each column subscribed exactly once, even though UcitajOpcije
    ''' calls this on every load.
    ''' </summary>
    Private Sub AddHandlerRedosljedKolona()
        If RedosljedKolona Is Nothing = False Then
            For Each k1 As Kolona In RedosljedKolona
                RemoveHandler k1.PropertyChanged, AddressOf KolonaChanged
                AddHandler k1.PropertyChanged, AddressOf KolonaChanged
            Next
        End If
    End Sub

    ''' <summary>
    ''' Any property change on any column marks the options as changed through ImaPromijene. The
    ''' sender and event arguments are not examined.
    ''' </summary>
    Private Sub KolonaChanged(sender As Object, events As System.ComponentModel.PropertyChangedEventArgs)
        ImaPromijene = True
    End Sub

End Class
