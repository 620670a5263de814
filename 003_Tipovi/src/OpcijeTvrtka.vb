Imports System.ComponentModel
Imports System.Xml
Imports System.Data.SQLite
''' <summary>
''' Keeps one company's settings as properties. Most on/off settings keep a private Byte or Integer
''' set to 0 or 1 behind a public Boolean. SpremiSettings turns each writable property that has no
''' custom attribute into an XML attribute named after it. UcitajXmlOpcije reads such XML back by
''' name through the same setters, so PropertyChanged and the label events fire during a load.
''' </summary>
Public Class OpcijeTvrtka
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised only through NotifyPropertyChanged, which only some setters call. Auto-properties and
    ''' many Byte-backed flags change silently, so a binding to them is not told to refresh.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Plain auto-properties like these have a setter and no attribute, so SpremiSettings saves
    ''' each one. A string property must hold a value, not Nothing, at save time, because saving
    ''' calls ToString on it.
    ''' </summary>
    Public Property IzvodiBankaSelektiraniZiro As Integer = -1
    Public Property PotpisDirektor As String = String.Empty
    Public Property SWIFT As String = String.Empty
    Public Property IBAN As String = String.Empty
    Public Property IBAN1 As String = String.Empty
    Public Property DevizniRacun As String = String.Empty
    Public Property Banka As String = String.Empty
    Public Property Ziro As String = String.Empty
    Public Property Banka1 As String = String.Empty
    Public Property Ziro1 As String = String.Empty
    Public Property Posta As String = String.Empty
    Public Property Kontakt As String = String.Empty
    Public Property Telefon As String = String.Empty
    Public Property Mobitel As String = String.Empty
    Public Property Fax As String = String.Empty
    Public Property Mail As String = String.Empty
    Public Property WEB As String = String.Empty
    Public Property OIB As String = String.Empty
    Public Property GLN As String = String.Empty
    Public Property MBS As String = String.Empty
    Public Property TemeljniKapital As String = String.Empty
    Public Property OdgovornaOsoba As String = String.Empty
    Public Property MB As String = String.Empty
    Public Property Dodatno As String = String.Empty
    Public Property Dodatno1 As String = String.Empty
    Public Property Sjediste As String = String.Empty
    Public Property Drzava As String = String.Empty
    Public Property Adresa As String = String.Empty
    Public Property AdresaKBR As String = String.Empty
    Public Property PDV_ID As String = String.Empty
    Public Property TrgovackiSud As String = String.Empty

    ''' <summary>
    ''' Saved with Decimal.ToOACurrency, which scales by 10000 into an Int64. For example, 12.5 is
    ''' written as 125000 and FromOACurrency turns it back into 12.5. Digits beyond the fourth
    ''' decimal place are rounded away on save.
    ''' </summary>
    Public Property DnevniPolog As Decimal

    'FORMAT OBAVIJEST KUPCU O KNJIZENJU
    Public Property OdobrenjeTekstOdgovornaOsoba As String = "Odobrio"
    ''' <summary>
    ''' These default texts are saved and loaded as ordinary string attributes, so a loaded file
    ''' replaces them.
    ''' </summary>
    Public Property OdobrenjeTekstKupac As String = "Potvrda suglasnog knjiženja"
    Public Property OdobrenjeTekstPoslije As String = String.Empty
    Public Property OdobrenjeTekstPrije As String = String.Empty
    Public Property OdobrenjeBrojRacun As String = "Odobravamo Vas po računu br. ."
    Public Property OdobrenjeNaslov As String = "Obavijest o knjiženju br."


    ''' <summary>
    ''' The Byte itself is never written to XML. The Boolean GDPR property is written, as True or
    ''' False, and loading goes back through the setter, so the setter keeps the Byte at 0 or 1.
    ''' </summary>
    Private _GDPR As Byte = 0
    Public Property GDPR() As Boolean
        Get
            ' This getter tests for 1, while several others in this class test for 0. The two
            ' forms differ only for Byte values other than 0 and 1, and the setter stores only
            ' those two.
            If _GDPR = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value = True Then _GDPR = 1 Else _GDPR = 0
            NotifyPropertyChanged("GDPR")
        End Set
    End Property

    ''' <summary>
    ''' The initializer of 1 makes a new instance report True before any settings are loaded.
    ''' </summary>
    Private _FakturaPonudaKomentar As Byte = 1
    Public Property FakturaPonudaKomentar() As Boolean
        Get
            If _FakturaPonudaKomentar = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value = True Then _FakturaPonudaKomentar = 1 Else _FakturaPonudaKomentar = 0
            NotifyPropertyChanged("FakturaPonudaKomentar")
        End Set
    End Property
    ''' <summary>
    ''' No initializer, so the Byte starts at 0 and the property reads False until it is set or
    ''' loaded.
    ''' </summary>
    Private _FakturaPonudaPozivNaBroj As Byte
    Public Property FakturaPonudaPozivNaBroj() As Boolean
        Get
            If _FakturaPonudaPozivNaBroj = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value = True Then _FakturaPonudaPozivNaBroj = 1 Else _FakturaPonudaPozivNaBroj = 0
            NotifyPropertyChanged("FakturaPonudaPozivNaBroj")
        End Set
    End Property
    Private _FakturaPonudaOdgodaNula As Byte = 1
    Public Property FakturaPonudaOdgodaNula() As Boolean
        Get
            If _FakturaPonudaOdgodaNula = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value = True Then _FakturaPonudaOdgodaNula = 1 Else _FakturaPonudaOdgodaNula = 0
            NotifyPropertyChanged("FakturaPonudaOdgodaNula")
        End Set
    End Property
    Private _FakturaDostavnicaOdgodaNula As Byte = 1
    Public Property FakturaDostavnicaOdgodaNula() As Boolean
        Get
            If _FakturaDostavnicaOdgodaNula = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value = True Then _FakturaDostavnicaOdgodaNula = 1 Else _FakturaDostavnicaOdgodaNula = 0
            NotifyPropertyChanged("FakturaDostavnicaOdgodaNula")
        End Set
    End Property

    Private _FakturaDostavnicaKomentar As Byte = 1
    Public Property FakturaDostavnicaKomentar() As Boolean
        Get
            If _FakturaDostavnicaKomentar = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value = True Then _FakturaDostavnicaKomentar = 1 Else _FakturaDostavnicaKomentar = 0
            NotifyPropertyChanged("FakturaDostavnicaKomentar")
        End Set
    End Property

    Private _FakturaDostavnicaKomentarZbirno As Byte = 1
    Public Property FakturaDostavnicaKomentarZbirno() As Boolean
        Get
            If _FakturaDostavnicaKomentarZbirno = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value = True Then _FakturaDostavnicaKomentarZbirno = 1 Else _FakturaDostavnicaKomentarZbirno = 0
            NotifyPropertyChanged("FakturaDostavnicaKomentarZbirno")
        End Set
    End Property


    ''' <summary>
    ''' Accepts any Byte from 0 to 255 with no range check and raises no change notification. The
    ''' value is saved as its decimal text and read back with CByte.
    ''' </summary>
    Private _FakturaKolicinaDecimala As Byte = 2
    Public Property FakturaKolicinaDecimala() As Byte
        Get
            Return _FakturaKolicinaDecimala
        End Get
        Set(value As Byte)
            _FakturaKolicinaDecimala = value
        End Set
    End Property
    Private _FakturaCijenaDecimala As Byte = 2
    Public Property FakturaCijenaDecimala() As Byte
        Get
            Return _FakturaCijenaDecimala
        End Get
        Set(value As Byte)
            _FakturaCijenaDecimala = value
        End Set
    End Property

    ''' <summary>
    ''' Any nonzero Byte reads as True here, because the getter tests for 0.
    ''' </summary>
    Private _FakturaNabCijenaExcel As Byte
    Public Property FakturaNabCijenaExcel() As Boolean
        Get
            If _FakturaNabCijenaExcel = 0 Then Return False Else Return True
        End Get
        Set(value As Boolean)
            If value = True Then _FakturaNabCijenaExcel = 1 Else _FakturaNabCijenaExcel = 0
        End Set
    End Property
    Private _FakturaNabCijenaExcelMetoda As Byte = 1
    Public Property FakturaNabCijenaExcelMetoda() As Boolean
        Get
            If _FakturaNabCijenaExcelMetoda = 0 Then Return False Else Return True
        End Get
        Set(value As Boolean)
            If value = True Then _FakturaNabCijenaExcelMetoda = 1 Else _FakturaNabCijenaExcelMetoda = 0
        End Set
    End Property
    ''' <summary>
    ''' Defaults to 1, so the property reads True until it is turned off.
    ''' </summary>
    Private _FakturaIspisFiskal As Byte = 1
    Public Property FakturaIspisFiskal() As Boolean
        Get
            If _FakturaIspisFiskal = 0 Then Return False Else Return True
        End Get
        Set(value As Boolean)
            If value = True Then _FakturaIspisFiskal = 1 Else _FakturaIspisFiskal = 0
        End Set
    End Property
    ''' <summary>
    ''' Plain string setting with a backing field. It raises no notification and is saved verbatim
    ''' as an attribute.
    ''' </summary>
    Private _FakturaNazivPoslovneVeleprodaja As String = String.Empty
    Public Property FakturaNazivPoslovneVeleprodaja() As String
        Get
            Return _FakturaNazivPoslovneVeleprodaja
        End Get
        Set(value As String)
            _FakturaNazivPoslovneVeleprodaja = value
        End Set
    End Property
    Private _FakturaNazivPoslovneMaloprodaja As String = String.Empty
    Public Property FakturaNazivPoslovneMaloprodaja() As String
        Get
            Return _FakturaNazivPoslovneMaloprodaja
        End Get
        Set(value As String)
            _FakturaNazivPoslovneMaloprodaja = value
        End Set
    End Property
    Private _FakturaNazivPoslovnePredujmovi As String = String.Empty
    Public Property FakturaNazivPoslovnePredujmovi() As String
        Get
            Return _FakturaNazivPoslovnePredujmovi
        End Get
        Set(value As String)
            _FakturaNazivPoslovnePredujmovi = value
        End Set
    End Property

    Private _FakturaBrojUredjajaVeleprodaja As String = String.Empty
    Public Property FakturaBrojUredjajaVeleprodaja() As String
        Get
            Return _FakturaBrojUredjajaVeleprodaja
        End Get
        Set(value As String)
            _FakturaBrojUredjajaVeleprodaja = value
        End Set
    End Property
    Private _FakturaBrojUredjajaMaloprodaja As String = String.Empty
    Public Property FakturaBrojUredjajaMaloprodaja() As String
        Get
            Return _FakturaBrojUredjajaMaloprodaja
        End Get
        Set(value As String)
            _FakturaBrojUredjajaMaloprodaja = value
        End Set
    End Property
    Private _FakturaBrojUredjajaPredujmovi As String = String.Empty
    Public Property FakturaBrojUredjajaPredujmovi() As String
        Get
            Return _FakturaBrojUredjajaPredujmovi
        End Get
        Set(value As String)
            _FakturaBrojUredjajaPredujmovi = value
        End Set
    End Property

    ''' <summary>
    ''' Saved and loaded as a raw Byte code. This class gives its values no meaning and does not
    ''' check their range.
    ''' </summary>
    Private _NumeriranjeRacuna As Byte = 0
    Public Property NumeriranjeRacuna As Byte
        Get
            Return _NumeriranjeRacuna
        End Get
        Set(value As Byte)
            _NumeriranjeRacuna = value
        End Set
    End Property

    ''' <summary>
    ''' The default pattern is stored and saved as literal text. Nothing in this class substitutes
    ''' its angle-bracket tokens.
    ''' </summary>
    Private _NumeriranjeCustomString As String = "<BBB>/<GGGG>"
    Public Property NumeriranjeCustomString As String
        Get
            Return _NumeriranjeCustomString
        End Get
        Set(value As String)
            _NumeriranjeCustomString = value
        End Set
    End Property

    ''' <summary>
    ''' An Int32 setting saved with ToString and read back with CInt. A value that does not parse
    ''' throws on load, and the loader skips that attribute.
    ''' </summary>
    Private _NumeriranjeStart As Int32 = 1
    Public Property NumeriranjeStart As Int32
        Get
            Return _NumeriranjeStart
        End Get
        Set(value As Int32)
            _NumeriranjeStart = value
        End Set
    End Property

    Private _NumeriranjeInterval As Byte = 0
    Public Property NumeriranjeInterval As Byte
        Get
            Return _NumeriranjeInterval
        End Get
        Set(value As Byte)
            _NumeriranjeInterval = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to 1, so new settings read True. Any nonzero Byte counts as True.
    ''' </summary>
    Private _FakturaIspisSatMinuta As Byte = 1
    Public Property FakturaIspisSatMinuta() As Boolean
        Get
            If _FakturaIspisSatMinuta = 0 Then Return False Else Return True
        End Get
        Set(value As Boolean)
            If value = True Then _FakturaIspisSatMinuta = 1 Else _FakturaIspisSatMinuta = 0
        End Set
    End Property


    ''' <summary>
    ''' Date is DateTime in VB, so this value is saved through ToBinary and restored with
    ''' FromBinary. An unreadable value on load leaves the current value in place.
    ''' </summary>
    Private _FiskalizacijaPocetakNumeracijaDatum As Date = New Date(2013, 4, 1)
    Public Property FiskalizacijaPocetakNumeracijaDatum As Date
        Get
            Return _FiskalizacijaPocetakNumeracijaDatum
        End Get
        Set(value As Date)
            _FiskalizacijaPocetakNumeracijaDatum = value
            NotifyPropertyChanged("FiskalizacijaPocetakNumeracijaDatum")
        End Set
    End Property
    ''' <summary>
    ''' The backing field is declared further down. VB does not care about declaration order, and
    ''' the setter notifies under this property's name.
    ''' </summary>
    Public Property FiskalizacijaPocetakNumeracijaOdJedan As Boolean
        Get
            Return _FiskalizacijaPocetakNumeracijaOdJedan
        End Get
        Set(value As Boolean)
            _FiskalizacijaPocetakNumeracijaOdJedan = value
            NotifyPropertyChanged("FiskalizacijaPocetakNumeracijaOdJedan")
        End Set
    End Property

    Private _FiskalizacijaPocetakNumeracijaOdJedan As Boolean

    ''' <summary>
    ''' These Boolean settings use a Boolean backing field directly rather than a Byte, and each
    ''' setter raises PropertyChanged.
    ''' </summary>
    Public Property FiskalizacijaNumeracijaMaloprodaja() As Boolean
        Get
            Return _FiskalizacijaNumeracijaMaloprodaja
        End Get
        Set(value As Boolean)
            _FiskalizacijaNumeracijaMaloprodaja = value
            NotifyPropertyChanged("FiskalizacijaNumeracijaMaloprodaja")
        End Set
    End Property
    Private _FiskalizacijaNumeracijaMaloprodaja As Boolean

    Public Property FiskalizacijaNumeracijaVeleprodaja() As Boolean
        Get
            Return _FiskalizacijaNumeracijaVeleprodaja
        End Get
        Set(value As Boolean)
            _FiskalizacijaNumeracijaVeleprodaja = value
            NotifyPropertyChanged("FiskalizacijaNumeracijaVeleprodaja")
        End Set
    End Property
    Private _FiskalizacijaNumeracijaVeleprodaja As Boolean

    Public Property FiskalizacijaNumeracijaAvans() As Boolean
        Get
            Return _FiskalizacijaNumeracijaAvans
        End Get
        Set(value As Boolean)
            _FiskalizacijaNumeracijaAvans = value
            NotifyPropertyChanged("FiskalizacijaNumeracijaAvans")
        End Set
    End Property
    Private _FiskalizacijaNumeracijaAvans As Boolean

    ''' <summary>
    ''' The default of 2.2 is saved as 22000 by ToOACurrency in SpremiSettings.
    ''' </summary>
    Private _FiskalQRWidth As Decimal = 2.2D
    Public Property FiskalQRWidth As Decimal
        Get
            Return _FiskalQRWidth
        End Get
        Set(value As Decimal)
            ' Values below 2 are raised to 2, and 2 or more are kept as given. For example, 1.5
            ' becomes 2 and 2.75 stays 2.75. A loaded value of 15000 (1.5) is clamped to 2 as
            ' well.
            If value < 2 Then
                _FiskalQRWidth = 2
            Else
                _FiskalQRWidth = value
            End If
            NotifyPropertyChanged("FiskalQRWidth")
        End Set
    End Property

    ''' <summary>
    ''' Kept verbatim, tokens included. This class does no substitution on it.
    ''' </summary>
    Private _DodajUArtikalNazivTekst As String = "Rata <RATA>/<RATA_UKUPNO>"
    Public Property DodajUArtikalNazivTekst As String
        Get
            Return _DodajUArtikalNazivTekst
        End Get
        Set(value As String)
            _DodajUArtikalNazivTekst = value
        End Set
    End Property

    ''' <summary>
    ''' Each of these input-column flags notifies on change. Only DokumentUnosRabat, DokumentUnosRbr
    ''' and DokumentUnosPopust start at 1.
    ''' </summary>
    Private _DokumentUnosRabat As Byte = 1
    Public Property DokumentUnosRabat() As Boolean
        Get
            If _DokumentUnosRabat = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value = True Then _DokumentUnosRabat = 1 Else _DokumentUnosRabat = 0
            NotifyPropertyChanged("DokumentUnosRabat")
        End Set
    End Property
    Private _DokumentUnosMjernaJedinica As Byte = 0
    Public Property DokumentUnosMjernaJedinica() As Boolean
        Get
            If _DokumentUnosMjernaJedinica = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value = True Then _DokumentUnosMjernaJedinica = 1 Else _DokumentUnosMjernaJedinica = 0
            NotifyPropertyChanged("DokumentUnosMjernaJedinica")
        End Set
    End Property

    Private _DokumentUnosNabavnaCijena As Byte = 0
    Public Property DokumentUnosNabavnaCijena() As Boolean
        Get
            If _DokumentUnosNabavnaCijena = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value = True Then _DokumentUnosNabavnaCijena = 1 Else _DokumentUnosNabavnaCijena = 0
            NotifyPropertyChanged("DokumentUnosNabavnaCijena")
        End Set
    End Property

    Private _DokumentUnosRbr As Byte = 1
    Public Property DokumentUnosRbr() As Boolean
        Get
            If _DokumentUnosRbr = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value = True Then _DokumentUnosRbr = 1 Else _DokumentUnosRbr = 0
            NotifyPropertyChanged("DokumentUnosRbr")
        End Set
    End Property

    Private _DokumentUnosPopust As Byte = 1
    Public Property DokumentUnosPopust() As Boolean
        Get
            If _DokumentUnosPopust = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value = True Then _DokumentUnosPopust = 1 Else _DokumentUnosPopust = 0
            NotifyPropertyChanged("DokumentUnosPopust")
        End Set
    End Property


    ''' <summary>
    ''' The Category attribute keeps this property out of the attribute loop in SpremiSettings and
    ''' UcitajXmlOpcije. Its object is instead written and read as its own XML through WriteXml and
    ''' ReadXml, using the backing field.
    ''' </summary>
    <Category("Opcija")>
    Public Property OtpremnicaAtikliDodatno As Tipovi.DokumentUnosDodatno
    <Category("Opcija")>
    Public Property FakturaAtikliDodatno As Tipovi.DokumentUnosDodatno
    <Category("Opcija")>
    Public Property PonudaAtikliDodatno As Tipovi.DokumentUnosDodatno

    ''' <summary>
    ''' Stored the same way as the DokumentUnosDodatno objects, under the tag name EuroRujanOpcije.
    ''' The constructor creates the object, so the null checks in save and load find it.
    ''' </summary>
    <Category("Opcija")>
    Public Property EuroRujanOpcije As Tipovi.OpcijeEuro

    ''' <summary>
    ''' A Boolean over a Byte with no notification. Any nonzero value reads as True.
    ''' </summary>
    Private _StriktnoRacunanje As Byte = 1
    Public Property StriktnoRacunanje() As Boolean
        Get
            If _StriktnoRacunanje = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value = True Then _StriktnoRacunanje = 1 Else _StriktnoRacunanje = 0
        End Set
    End Property

    ''' <summary>
    ''' Read through ZaokruzivanjeDecimala, where 0 selects ToEven and any other value selects
    ''' AwayFromZero. The default of 1 therefore gives AwayFromZero.
    ''' </summary>
    Private _NacinZaokruzivanje As Byte = 1
    Public Property NacinZaokruzivanje As Byte
        Get
            Return _NacinZaokruzivanje
        End Get
        Set(value As Byte)
            _NacinZaokruzivanje = value
        End Set
    End Property

    ''' <summary>
    ''' This property is read-only and carries an attribute, so it is computed from
    ''' _NacinZaokruzivanje on each read and is never saved. Rounding 2.5 to 0 decimals gives 2
    ''' under ToEven and 3 under AwayFromZero.
    ''' </summary>
    <Category("Opcija")>
    Public ReadOnly Property ZaokruzivanjeDecimala As MidpointRounding
        Get
            If _NacinZaokruzivanje = 0 Then
                Return MidpointRounding.ToEven
            Else
                Return MidpointRounding.AwayFromZero
            End If
        End Get
    End Property


    ''' <summary>
    ''' These "only active" flags default to 1 and treat any nonzero Byte as True.
    ''' </summary>
    Private _ArtikliSamoAktivniSifrarnik As Byte = 1
    Public Property ArtikliSamoAktivniSifrarnik() As Boolean
        Get
            If _ArtikliSamoAktivniSifrarnik = 0 Then Return False Else Return True
        End Get
        Set(value As Boolean)
            If value = True Then _ArtikliSamoAktivniSifrarnik = 1 Else _ArtikliSamoAktivniSifrarnik = 0
        End Set
    End Property

    Private _ArtikliSamoAktivniUnos As Byte = 1
    Public Property ArtikliSamoAktivniUnos() As Boolean
        Get
            If _ArtikliSamoAktivniUnos = 0 Then Return False Else Return True
        End Get
        Set(value As Boolean)
            If value = True Then _ArtikliSamoAktivniUnos = 1 Else _ArtikliSamoAktivniUnos = 0
        End Set
    End Property

    ''' <summary>
    ''' The prefix strings keep their trailing space. They are saved verbatim, so a loaded empty
    ''' string replaces the default.
    ''' </summary>
    Private _AutoSifraArtikliPrefiks As String = "ROB "
    Public Property AutoSifraArtikliPrefiks As String
        Get
            Return _AutoSifraArtikliPrefiks
        End Get
        Set(value As String)
            _AutoSifraArtikliPrefiks = value
        End Set
    End Property
    Private _AutoSifraUslugePrefiks As String = "USL "
    Public Property AutoSifraUslugePrefiks As String
        Get
            Return _AutoSifraUslugePrefiks
        End Get
        Set(value As String)
            _AutoSifraUslugePrefiks = value
        End Set
    End Property

    Private _AutoSifraArtikliSufiks As String = String.Empty
    Public Property AutoSifraArtikliSufiks As String
        Get
            Return _AutoSifraArtikliSufiks
        End Get
        Set(value As String)
            _AutoSifraArtikliSufiks = value
        End Set
    End Property
    Private _AutoSifraUslugeSufiks As String = String.Empty
    Public Property AutoSifraUslugeSufiks As String
        Get
            Return _AutoSifraUslugeSufiks
        End Get
        Set(value As String)
            _AutoSifraUslugeSufiks = value
        End Set
    End Property

    Private _AutoSifreNacin As Byte = 0 ' Šifra plus Broj, Broj plus Šifra
    Public Property AutoSifreNacin As Byte
        Get
            Return _AutoSifreNacin
        End Get
        Set(value As Byte)
            _AutoSifreNacin = value
        End Set
    End Property

    ''' <summary>
    ''' No initializer, so the Byte starts at 0 and the property reads False.
    ''' </summary>
    Private _UracunajOvisneUNabavnuCijenu As Byte
    Public Property UracunajOvisneUNabavnuCijenu() As Boolean
        Get
            If _UracunajOvisneUNabavnuCijenu = 0 Then Return False Else Return True
        End Get
        Set(value As Boolean)
            If value = True Then _UracunajOvisneUNabavnuCijenu = 1 Else _UracunajOvisneUNabavnuCijenu = 0
        End Set
    End Property


    ''' <summary>
    ''' The number of decimals for service prices, defaulting to 2 like the other price settings. It
    ''' accepts any Byte with no check.
    ''' </summary>
    Private _UslugeCijenaDecimala As Byte = 2
    Public Property UslugeCijenaDecimala() As Byte
        Get
            Return _UslugeCijenaDecimala
        End Get
        Set(value As Byte)
            _UslugeCijenaDecimala = value
        End Set
    End Property

    Private _UslugeSamoAktivniSifrarnik As Byte = 1
    Public Property UslugeSamoAktivniSifrarnik() As Boolean
        Get
            If _UslugeSamoAktivniSifrarnik = 0 Then Return False Else Return True
        End Get
        Set(value As Boolean)
            If value = True Then _UslugeSamoAktivniSifrarnik = 1 Else _UslugeSamoAktivniSifrarnik = 0
        End Set
    End Property

    Private _UslugeSamoAktivniUnos As Byte = 1
    Public Property UslugeSamoAktivniUnos() As Boolean
        Get
            If _UslugeSamoAktivniUnos = 0 Then Return False Else Return True
        End Get
        Set(value As Boolean)
            If value = True Then _UslugeSamoAktivniUnos = 1 Else _UslugeSamoAktivniUnos = 0
        End Set
    End Property
    ''' <summary>
    ''' Plain Integer values are saved as-is. This class does not restrict them to 0 or 1.
    ''' </summary>
    Private _UslugeNazivUnique As Integer = 1 ' 0 -> Nije provjera , 1 -> Provjera
    Public Property UslugeNazivUnique As Integer
        Get
            Return _UslugeNazivUnique
        End Get
        Set(value As Integer)
            _UslugeNazivUnique = value
        End Set
    End Property
    Private _ArtikliNazivUnique As Integer = 1 ' 0 -> Nije provjera , 1 -> Provjera
    Public Property ArtikliNazivUnique As Integer
        Get
            Return _ArtikliNazivUnique
        End Get
        Set(value As Integer)
            _ArtikliNazivUnique = value
        End Set
    End Property

    ''' <summary>
    ''' An Integer that raises PropertyChanged, unlike the similar Integer settings around it.
    ''' </summary>
    Private _RacunRokPlacanja As Integer
    Public Property RacunRokPlacanja As Integer
        Get
            Return _RacunRokPlacanja
        End Get
        Set(value As Integer)
            _RacunRokPlacanja = value
            NotifyPropertyChanged("RacunRokPlacanja")
        End Set
    End Property

    ''' <summary>
    ''' The raw Integer is the value that gets saved. PartneriNazivUniqueBool is only a view over
    ''' the same field.
    ''' </summary>
    Private _PartneriNazivUnique As Integer
    Public Property PartneriNazivUnique As Integer
        Get
            Return _PartneriNazivUnique
        End Get
        Set(value As Integer)
            _PartneriNazivUnique = value
        End Set
    End Property
    ''' <summary>
    ''' The Category attribute keeps this wrapper out of the file, so the setting persists only
    ''' through PartneriNazivUnique. Any nonzero value reads as True, and setting True stores 1. For
    ''' example, a loaded 3 reads True, then becomes 1 once the wrapper is set.
    ''' </summary>
    <Category("Opcija")>
    Public Property PartneriNazivUniqueBool As Boolean
        Get
            If _PartneriNazivUnique = 0 Then Return False Else Return True
        End Get
        Set(value As Boolean)
            If value = True Then _PartneriNazivUnique = 1 Else _PartneriNazivUnique = 0
        End Set
    End Property

    ''' <summary>
    ''' Defaults to 1. This Integer is saved, while UnosViseProzoraBool is not.
    ''' </summary>
    Private _UnosViseProzora As Integer = 1
    Public Property UnosViseProzora As Integer
        Get
            Return _UnosViseProzora
        End Get
        Set(value As Integer)
            _UnosViseProzora = value
        End Set
    End Property
    ''' <summary>
    ''' Reads True only when the value is exactly 1. A stored 2 therefore reads False here, whereas
    ''' PartneriNazivUniqueBool would read it as True.
    ''' </summary>
    <Category("Opcija")>
    Public Property UnosViseProzoraBool As Boolean
        Get
            If _UnosViseProzora = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value = True Then _UnosViseProzora = 1 Else _UnosViseProzora = 0
        End Set
    End Property
    ''' <summary>
    ''' These input-check flags notify on change. Each defaults to 1 and treats any nonzero value as
    ''' True.
    ''' </summary>
    Private _ProvjeraUnosCijena As Byte = 1
    Public Property ProvjeraUnosCijena() As Boolean
        Get
            If _ProvjeraUnosCijena = 0 Then Return False Else Return True
        End Get
        Set(value As Boolean)
            If value = True Then _ProvjeraUnosCijena = 1 Else _ProvjeraUnosCijena = 0
            NotifyPropertyChanged("ProvjeraUnosCijena")
        End Set
    End Property
    Private _ProvjeraUnosKolicina As Byte = 1
    Public Property ProvjeraUnosKolicina() As Boolean
        Get
            If _ProvjeraUnosKolicina = 0 Then Return False Else Return True
        End Get
        Set(value As Boolean)
            If value = True Then _ProvjeraUnosKolicina = 1 Else _ProvjeraUnosKolicina = 0
            NotifyPropertyChanged("ProvjeraUnosKolicina")
        End Set
    End Property

    ''' <summary>
    ''' Integer-backed flags follow the same 1 or 0 scheme as the Byte ones. Their getters test for
    ''' exactly 1.
    ''' </summary>
    Private _SastavniceIspisDodatno As Integer
    Public Property SastavniceIspisDodatno As Boolean
        Get
            If _SastavniceIspisDodatno = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value = True Then _SastavniceIspisDodatno = 1 Else _SastavniceIspisDodatno = 0
        End Set
    End Property


    Private _SastavniceIspisDodatnoKolicina As Integer
    Public Property SastavniceIspisDodatnoKolicina As Boolean
        Get
            If _SastavniceIspisDodatnoKolicina = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value = True Then _SastavniceIspisDodatnoKolicina = 1 Else _SastavniceIspisDodatnoKolicina = 0
        End Set
    End Property
    ''' <summary>
    ''' The title text raises PropertyChanged but not ServisDodatnoPromijenjen, so listeners to that
    ''' event do not learn of title changes.
    ''' </summary>
    Private _ServisSkladisteNaslovDokument As String = "POPIS SERVISIRANIH ARTIKALA"
    Public Property ServisSkladisteNaslovDokument As String
        Get
            Return _ServisSkladisteNaslovDokument
        End Get
        Set(value As String)
            _ServisSkladisteNaslovDokument = value
            NotifyPropertyChanged("ServisSkladisteNaslovDokument")
        End Set
    End Property

    ''' <summary>
    ''' These printout flags raise no notification. Each is saved as True or False through its
    ''' Boolean property.
    ''' </summary>
    Private _ServisSkladisteIspisPartner As Integer
    Public Property ServisSkladisteIspisPartner As Boolean
        Get
            If _ServisSkladisteIspisPartner = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value = True Then _ServisSkladisteIspisPartner = 1 Else _ServisSkladisteIspisPartner = 0
        End Set
    End Property
    Private _ServisSkladisteIspisPeriod As Integer
    Public Property ServisSkladisteIspisPeriod As Boolean
        Get
            If _ServisSkladisteIspisPeriod = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value = True Then _ServisSkladisteIspisPeriod = 1 Else _ServisSkladisteIspisPeriod = 0
        End Set
    End Property
    Private _ServisSkladisteIspisFilterGrupa As Integer
    Public Property ServisSkladisteIspisFilterGrupa As Boolean
        Get
            If _ServisSkladisteIspisFilterGrupa = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value = True Then _ServisSkladisteIspisFilterGrupa = 1 Else _ServisSkladisteIspisFilterGrupa = 0
        End Set
    End Property
    Private _ServisSkladisteIspisDatum As Integer
    Public Property ServisSkladisteIspisDatum As Boolean
        Get
            If _ServisSkladisteIspisDatum = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value = True Then _ServisSkladisteIspisDatum = 1 Else _ServisSkladisteIspisDatum = 0
        End Set
    End Property
    Private _ServisSkladisteIspisKolicinaUkupno As Integer
    Public Property ServisSkladisteIspisKolicinaUkupno As Boolean
        Get
            If _ServisSkladisteIspisKolicinaUkupno = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value = True Then _ServisSkladisteIspisKolicinaUkupno = 1 Else _ServisSkladisteIspisKolicinaUkupno = 0
        End Set
    End Property


    ''' <summary>
    ''' Read-only, so it is never saved. It is computed on each read from the provider name. Two
    ''' provider descriptions map to a fixed identifier, and every other value, including an unknown
    ''' name, yields String.Empty.
    ''' </summary>
    Public ReadOnly Property eSoftwareID As String
        Get
            ' The stored value is normalized again here, so the initial default, which never went
            ' through the setter, compares the same way a set value would.
            Select Case NormalizeProviderValue(_eProvider)
                Case eRacunProvider.ePoslovanje.GetDescription()
                    Return "<EPOSLOVANJE_SOFTWARE_ID>"
                Case eRacunProvider.MojERacun.GetDescription()
                    Return "<MOJERACUN_SOFTWARE_ID>"
                Case Else
                    Return String.Empty
            End Select
        End Get
    End Property

    ''' <summary>
    ''' The initial value is taken straight from the helper's default without passing through
    ''' NormalizeProviderValue.
    ''' </summary>
    Private _eProvider As String = eRacunProviderHelper.DefaultValue
    Public Property eProvider As String
        Get
            Return _eProvider
        End Get
        Set(value As String)
            ' Every assignment, including one made during a load, is normalized. Nothing or
            ' whitespace becomes the default, and surrounding spaces are trimmed, so " X " is
            ' stored as "X".
            _eProvider = NormalizeProviderValue(value)
            NotifyPropertyChanged("eProvider")
        End Set
    End Property

    ''' <summary>
    ''' Returns the enum description for a recognised provider name, the trimmed text for an
    ''' unrecognised one, and the helper's default for Nothing or blank input.
    ''' </summary>
    Private Shared Function NormalizeProviderValue(value As String) As String
        ' If(value, String.Empty) replaces Nothing with an empty string first, so Trim always has
        ' a string to work on.
        Dim normalized = (If(value, String.Empty)).Trim()
        If normalized.Length = 0 Then Return eRacunProviderHelper.DefaultValue

        ' Each recognised name maps to the description text of its own enum member.
        Select Case normalized
            Case eRacunProvider.MojERacun.GetDescription() : Return eRacunProvider.MojERacun.GetDescription()
            Case eRacunProvider.ePoslovanje.GetDescription() : Return eRacunProvider.ePoslovanje.GetDescription()
            Case eRacunProvider.FINA.GetDescription() : Return eRacunProvider.FINA.GetDescription()
            Case eRacunProvider.NijeOdabrano.GetDescription() : Return eRacunProvider.NijeOdabrano.GetDescription()
            ' Unrecognised non-empty names pass through instead of being rejected. eProvider can
            ' therefore hold a name that no case matches, and eSoftwareID then returns empty.
            Case Else : Return normalized
        End Select
    End Function

    Private _eRacuniUser As String = String.Empty
    Public Property eRacuniUser As String
        Get
            Return _eRacuniUser
        End Get
        Set(value As String)
            _eRacuniUser = value
            NotifyPropertyChanged("eRacuniUser")
        End Set
    End Property

    ''' <summary>
    ''' Held as plain text in memory. SpremiSettings encrypts it into the attribute, and
    ''' UcitajXmlOpcije decrypts it back through this setter.
    ''' </summary>
    Private _eRacuniPass As String = String.Empty
    Public Property eRacuniPass As String
        Get
            Return _eRacuniPass
        End Get
        Set(value As String)
            _eRacuniPass = value
            NotifyPropertyChanged("eRacuniPass")
        End Set
    End Property

    ''' <summary>
    ''' Handled like eRacuniPass: encrypted on save and decrypted on load when non-empty.
    ''' </summary>
    Private _eRacuniApiKey As String = String.Empty
    Public Property eRacuniApiKey As String
        Get
            Return _eRacuniApiKey
        End Get
        Set(value As String)
            _eRacuniApiKey = value
            NotifyPropertyChanged("eRacuniApiKey")
        End Set
    End Property

    Private _eRacuniCertifikatePass As String = String.Empty
    Public Property eRacuniCertifikatePass As String
        Get
            Return _eRacuniCertifikatePass
        End Get
        Set(value As String)
            _eRacuniCertifikatePass = value
            NotifyPropertyChanged("eRacuniCertifikatePass")
        End Set
    End Property
    ''' <summary>
    ''' The certificate path is saved as plain text. Only the password of the pair is encrypted.
    ''' </summary>
    Private _eUserCertifikatePath As String = String.Empty
    Public Property eUserCertifikatePath As String
        Get
            Return _eUserCertifikatePath
        End Get
        Set(value As String)
            _eUserCertifikatePath = value
            NotifyPropertyChanged("eUserCertifikatePath")
        End Set
    End Property
    ''' <summary>
    ''' Defaults to "Sifra". UcitajXmlOpcije puts this default back whenever a load leaves the value
    ''' Nothing or empty.
    ''' </summary>
    Private _eRacuniEANUslugeKolona As String = "Sifra"
    Public Property eRacuniEANUslugeKolona As String
        Get
            Return _eRacuniEANUslugeKolona
        End Get
        Set(value As String)
            _eRacuniEANUslugeKolona = value
            NotifyPropertyChanged("eRacuniEANUslugeKolona")
        End Set
    End Property
    Private _eRacuniEANArtikliKolona As String = "Sifra"
    Public Property eRacuniEANArtikliKolona As String
        Get
            Return _eRacuniEANArtikliKolona
        End Get
        Set(value As String)
            _eRacuniEANArtikliKolona = value
            NotifyPropertyChanged("eRacuniEANArtikliKolona")
        End Set
    End Property
    Private _eRacuniInvoiceOpisPlacanja As String = "Plaćanje po računu"
    Public Property eRacuniInvoiceOpisPlacanja As String
        Get
            Return _eRacuniInvoiceOpisPlacanja
        End Get
        Set(value As String)
            _eRacuniInvoiceOpisPlacanja = value
            NotifyPropertyChanged("eRacuniInvoiceOpisPlacanja")
        End Set
    End Property


    Private _eRacuniCompanyLegalForm As String = String.Empty
    Public Property eRacuniCompanyLegalForm As String
        Get
            Return _eRacuniCompanyLegalForm
        End Get
        Set(value As String)
            _eRacuniCompanyLegalForm = value
            NotifyPropertyChanged("eRacuniCompanyLegalForm")
        End Set
    End Property

    ''' <summary>
    ''' The tax scheme and country code have literal defaults that a loaded file overrides like any
    ''' other string.
    ''' </summary>
    Private _eRacuniTaxSchemeId As String = "VAT"
    Public Property eRacuniTaxSchemeId As String
        Get
            Return _eRacuniTaxSchemeId
        End Get
        Set(value As String)
            _eRacuniTaxSchemeId = value
            NotifyPropertyChanged("eRacuniTaxSchemeId")
        End Set
    End Property

    Private _eRacuniCountryCode As String = "HR"
    Public Property eRacuniCountryCode As String
        Get
            Return _eRacuniCountryCode
        End Get
        Set(value As String)
            _eRacuniCountryCode = value
            NotifyPropertyChanged("eRacuniCountryCode")
        End Set
    End Property

    ''' <summary>
    ''' No initializer, so the Byte starts at 0.
    ''' </summary>
    Private _eRacuniAutomatskoSlanje As Byte
    Public Property eRacuniAutomatskoSlanje As Boolean
        Get
            ' After a fixed year the getter returns True whatever is stored. SpremiSettings reads
            ' through this getter, so from then on it writes True, and the next load sets the Byte
            ' to 1.
            If Now.Year > 2025 Then
                Return True
            Else
                If _eRacuniAutomatskoSlanje = 1 Then Return True Else Return False
            End If
        End Get
        Set(value As Boolean)
            ' The setter still stores 0 or 1 even while the getter ignores it.
            If value = True Then _eRacuniAutomatskoSlanje = 1 Else _eRacuniAutomatskoSlanje = 0
            NotifyPropertyChanged("eRacuniAutomatskoSlanje")
        End Set
    End Property
    ''' <summary>
    ''' Defaults to 1, so the property reads True. The getter tests for exactly 1.
    ''' </summary>
    Private _eRacuniPDF As Byte = 1
    Public Property eRacuniPDF As Boolean
        Get
            If _eRacuniPDF = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value = True Then _eRacuniPDF = 1 Else _eRacuniPDF = 0
            NotifyPropertyChanged("eRacuniPDF")
        End Set
    End Property

    ''' <summary>
    ''' These members have no access modifier, and class members default to Public. They have
    ''' setters and no attributes, so each one is saved like the other auto-properties.
    ''' </summary>
    Property MerTpp As Boolean
    Property MerTppDefined As Boolean
    Property MerTpp_UserName As String = String.Empty
    ''' <summary>
    ''' Encrypted on save and decrypted on load, like the eRacuni secrets. An empty value is saved
    ''' as an empty attribute and skipped on load.
    ''' </summary>
    Property MerTpp_Password As String = String.Empty
    Property MerTpp_psuId As String = String.Empty
    Property MerTpp_psuIdType As String = String.Empty
    Property MerTpp_psuCorporateId As String = String.Empty
    Property MerTpp_psuCorporateIdType As String = String.Empty
    Property MerTpp_companyBu As String = String.Empty
    ''' <summary>
    ''' Saved verbatim. The loader puts back exactly the text that was saved.
    ''' </summary>
    Property MerTpp_OpisPlacanja As String = "Plaćanje rčuna br. "
    Property MerTpp_OpisPlacanjaBrojRacuna As Boolean = True
    Property MerTpp_IzvodiBanaka As Boolean
    Property MerTpp_DnevnoAzuriranje As Boolean
    Property MerTpp_DnevnoAzuriranjeInterval As Integer = 2
    ''' <summary>
    ''' DateTime auto-properties start at DateTime.MinValue and are saved through ToBinary like the
    ''' other dates.
    ''' </summary>
    Property MerTpp_GetTransactionsLastMerDate As DateTime
    Property MerTpp_DnevnoAzuriranjeDatum As DateTime
    Private _MerTpp_ProductionUrl As String = "https://appapi.e-plati.hr/"
    ''' <summary>
    ''' The Category attribute keeps this out of save and load. It holds its initializer unless code
    ''' sets it directly.
    ''' </summary>
    <Category("Opcija")>
    Public Property MerTpp_ProductionUrl As String
        Get
            Return _MerTpp_ProductionUrl
        End Get
        Set(value As String)
            _MerTpp_ProductionUrl = value
        End Set
    End Property

    ''' <summary>
    ''' The event has no parameters, so a handler cannot tell which label changed and has to re-read
    ''' every label.
    ''' </summary>
    Public Event ServisDodatnoPromijenjen()
    Private _ServisNaziv As String = "Naziv artikla"
    Public Property ServisNaziv As String
        Get
            Return _ServisNaziv
        End Get
        Set(value As String)
            _ServisNaziv = value

            NotifyPropertyChanged("ServisNaziv")
            ' PropertyChanged is raised first, so PropertyChanged handlers have run before
            ' handlers of this event read the labels.
            RaiseEvent ServisDodatnoPromijenjen()
        End Set
    End Property
    Private _ServisOpisKvara As String = "Opis kvara"
    Public Property ServisOpisKvara As String
        Get
            Return _ServisOpisKvara
        End Get
        Set(value As String)
            _ServisOpisKvara = value
            NotifyPropertyChanged("ServisOpisKvara")
            RaiseEvent ServisDodatnoPromijenjen()
        End Set
    End Property
    Private _ServisKomentar As String = "Komentar"
    Public Property ServisKomentar As String
        Get
            Return _ServisKomentar
        End Get
        Set(value As String)
            _ServisKomentar = value
            NotifyPropertyChanged("ServisKomentar")
            RaiseEvent ServisDodatnoPromijenjen()

        End Set
    End Property
    Private _ServisDodatno1 As String = "Dodatno 1"
    Public Property ServisDodatno1 As String
        Get
            Return _ServisDodatno1
        End Get
        Set(value As String)
            _ServisDodatno1 = value

            NotifyPropertyChanged("ServisDodatno1")
            RaiseEvent ServisDodatnoPromijenjen()
        End Set
    End Property
    Private _ServisDodatno2 As String = "Dodatno 2"
    Public Property ServisDodatno2 As String
        Get
            Return _ServisDodatno2
        End Get
        Set(value As String)
            _ServisDodatno2 = value

            NotifyPropertyChanged("ServisDodatno2")
            RaiseEvent ServisDodatnoPromijenjen()
        End Set
    End Property
    Private _ServisDodatno3 As String = "Dodatno 3"
    Public Property ServisDodatno3 As String
        Get
            Return _ServisDodatno3
        End Get
        Set(value As String)
            _ServisDodatno3 = value

            NotifyPropertyChanged("ServisDodatno3")
            RaiseEvent ServisDodatnoPromijenjen()
        End Set
    End Property
    Private _ServisDodatno4 As String = "Dodatno 4"
    Public Property ServisDodatno4 As String
        Get
            Return _ServisDodatno4
        End Get
        Set(value As String)
            _ServisDodatno4 = value
            NotifyPropertyChanged("ServisDodatno4")
            RaiseEvent ServisDodatnoPromijenjen()
        End Set
    End Property
    Private _ServisDodatno5 As String = "Dodatno 5"
    Public Property ServisDodatno5 As String
        Get
            Return _ServisDodatno5
        End Get
        Set(value As String)
            _ServisDodatno5 = value

            NotifyPropertyChanged("ServisDodatno5")
            RaiseEvent ServisDodatnoPromijenjen()
        End Set
    End Property
    Private _ServisDodatno6 As String = "Dodatno 6"
    Public Property ServisDodatno6 As String
        Get
            Return _ServisDodatno6
        End Get
        Set(value As String)
            _ServisDodatno6 = value

            NotifyPropertyChanged("ServisDodatno6")
            RaiseEvent ServisDodatnoPromijenjen()
        End Set
    End Property

    ''' <summary>
    ''' Read-only with an attribute, so it is never saved. It appends " : " to the label, turning
    ''' "Opis kvara" into "Opis kvara : ". A Nothing label yields " : " because &amp; treats Nothing
    ''' as empty.
    ''' </summary>
    <Category("Opcija")>
    Public ReadOnly Property ServisNazivDT As String
        Get
            Return _ServisNaziv & " : "
        End Get
    End Property
    <Category("Opcija")>
    Public ReadOnly Property ServisOpisKvaraDT As String
        Get
            Return _ServisOpisKvara & " : "
        End Get
    End Property
    <Category("Opcija")>
    Public ReadOnly Property ServisKomentarDT As String
        Get
            Return _ServisKomentar & " : "
        End Get
    End Property
    <Category("Opcija")>
    Public ReadOnly Property ServisDodatnoDT1 As String
        Get
            Return _ServisDodatno1 & " : "
        End Get
    End Property
    <Category("Opcija")>
    Public ReadOnly Property ServisDodatnoDT2 As String
        Get
            Return _ServisDodatno2 & " : "
        End Get
    End Property
    <Category("Opcija")>
    Public ReadOnly Property ServisDodatnoDT3 As String
        Get
            Return _ServisDodatno3 & " : "
        End Get
    End Property
    <Category("Opcija")>
    Public ReadOnly Property ServisDodatnoDT4 As String
        Get
            Return _ServisDodatno4 & " : "
        End Get
    End Property
    <Category("Opcija")>
    Public ReadOnly Property ServisDodatnoDT5 As String
        Get
            Return _ServisDodatno5 & " : "
        End Get
    End Property
    <Category("Opcija")>
    Public ReadOnly Property ServisDodatnoDT6 As String
        Get
            Return _ServisDodatno6 & " : "
        End Get
    End Property

#Region "PROIZVODNJI"

    ''' <summary>
    ''' Works the same way as the service labels. Every production label setter raises
    ''' PropertyChanged and then this parameterless event.
    ''' </summary>
    Public Event ProizvodnjaNazivKolonePromijenjen()
    Private _ProizvodnjaNaziv As String = "Naziv proizvoda"
    Public Property ProizvodnjaNaziv As String
        Get
            Return _ProizvodnjaNaziv
        End Get
        Set(value As String)
            _ProizvodnjaNaziv = value

            NotifyPropertyChanged("ProizvodnjaNaziv")
            RaiseEvent ProizvodnjaNazivKolonePromijenjen()
        End Set
    End Property
    ''' <summary>
    ''' Derived from _ProizvodnjaNaziv, so it changes whenever ProizvodnjaNaziv is set.
    ''' </summary>
    <Category("Opcija")>
    Public ReadOnly Property ProizvodnjaNazivDT As String
        Get
            Return _ProizvodnjaNaziv & " : "
        End Get
    End Property
    Private _ProizvodnjaSifra As String = "Šifra"
    Public Property ProizvodnjaSifra As String
        Get
            Return _ProizvodnjaSifra
        End Get
        Set(value As String)
            _ProizvodnjaSifra = value

            NotifyPropertyChanged("ProizvodnjaSifra")
            RaiseEvent ProizvodnjaNazivKolonePromijenjen()
        End Set
    End Property
    <Category("Opcija")>
    Public ReadOnly Property ProizvodnjaSifraDT As String
        Get
            Return _ProizvodnjaSifra & " : "
        End Get
    End Property

    Private _ProizvodnjaPorez As String = "Porez"
    Public Property ProizvodnjaPorez As String
        Get
            Return _ProizvodnjaPorez
        End Get
        Set(value As String)
            _ProizvodnjaPorez = value

            NotifyPropertyChanged("ProizvodnjaPorez")
            RaiseEvent ProizvodnjaNazivKolonePromijenjen()
        End Set
    End Property
    <Category("Opcija")>
    Public ReadOnly Property ProizvodnjaPorezDT As String
        Get
            Return _ProizvodnjaPorez & " : "
        End Get
    End Property

    Private _ProizvodnjaMjera As String = "Mjera"
    Public Property ProizvodnjaMjera As String
        Get
            Return _ProizvodnjaMjera
        End Get
        Set(value As String)
            _ProizvodnjaMjera = value

            NotifyPropertyChanged("ProizvodnjaMjera")
            RaiseEvent ProizvodnjaNazivKolonePromijenjen()
        End Set
    End Property
    <Category("Opcija")>
    Public ReadOnly Property ProizvodnjaMjeraDT As String
        Get
            Return _ProizvodnjaMjera & " : "
        End Get
    End Property

    Private _ProizvodnjaKomentar As String = "Komentar"
    Public Property ProizvodnjaKomentar As String
        Get
            Return _ProizvodnjaKomentar
        End Get
        Set(value As String)
            _ProizvodnjaKomentar = value

            NotifyPropertyChanged("ProizvodnjaKomentar")
            RaiseEvent ProizvodnjaNazivKolonePromijenjen()
        End Set
    End Property
    <Category("Opcija")>
    Public ReadOnly Property ProizvodnjaKomentarDT As String
        Get
            Return _ProizvodnjaKomentar & " : "
        End Get
    End Property
    Private _ProizvodnjaNapomena As String = "Napomena"
    Public Property ProizvodnjaNapomena As String
        Get
            Return _ProizvodnjaNapomena
        End Get
        Set(value As String)
            _ProizvodnjaNapomena = value

            NotifyPropertyChanged("ProizvodnjaNapomena")
            RaiseEvent ProizvodnjaNazivKolonePromijenjen()
        End Set
    End Property
    <Category("Opcija")>
    Public ReadOnly Property ProizvodnjaNapomenaDT As String
        Get
            Return _ProizvodnjaNapomena & " : "
        End Get
    End Property

    Private _ProizvodnjaKolicina As String = "Količina"
    Public Property ProizvodnjaKolicina As String
        Get
            Return _ProizvodnjaKolicina
        End Get
        Set(value As String)
            _ProizvodnjaKolicina = value

            NotifyPropertyChanged("ProizvodnjaKolicina")
            RaiseEvent ProizvodnjaNazivKolonePromijenjen()
        End Set
    End Property
    <Category("Opcija")>
    Public ReadOnly Property ProizvodnjaKolicinaDT As String
        Get
            Return _ProizvodnjaKolicina & " : "
        End Get
    End Property

    ''' <summary>
    ''' These extra labels have no derived ":" form next to them. Theirs are the
    ''' ProizvodnjaDodatnoDT properties further down.
    ''' </summary>
    Private _ProizvodnjaDodatno1 As String = "Dodatno 1"
    Public Property ProizvodnjaDodatno1 As String
        Get
            Return _ProizvodnjaDodatno1
        End Get
        Set(value As String)
            _ProizvodnjaDodatno1 = value

            NotifyPropertyChanged("ProizvodnjaDodatno1")
            RaiseEvent ProizvodnjaNazivKolonePromijenjen()
        End Set
    End Property
    Private _ProizvodnjaDodatno2 As String = "Dodatno 2"
    Public Property ProizvodnjaDodatno2 As String
        Get
            Return _ProizvodnjaDodatno2
        End Get
        Set(value As String)
            _ProizvodnjaDodatno2 = value

            NotifyPropertyChanged("ProizvodnjaDodatno2")
            RaiseEvent ProizvodnjaNazivKolonePromijenjen()
        End Set
    End Property
    Private _ProizvodnjaDodatno3 As String = "Dodatno 3"
    Public Property ProizvodnjaDodatno3 As String
        Get
            Return _ProizvodnjaDodatno3
        End Get
        Set(value As String)
            _ProizvodnjaDodatno3 = value

            NotifyPropertyChanged("ProizvodnjaDodatno3")
            RaiseEvent ProizvodnjaNazivKolonePromijenjen()
        End Set
    End Property
    Private _ProizvodnjaDodatno4 As String = "Dodatno 4"
    Public Property ProizvodnjaDodatno4 As String
        Get
            Return _ProizvodnjaDodatno4
        End Get
        Set(value As String)
            _ProizvodnjaDodatno4 = value
            NotifyPropertyChanged("ProizvodnjaDodatno4")
            RaiseEvent ProizvodnjaNazivKolonePromijenjen()
        End Set
    End Property
    Private _ProizvodnjaDodatno5 As String = "Dodatno 5"
    Public Property ProizvodnjaDodatno5 As String
        Get
            Return _ProizvodnjaDodatno5
        End Get
        Set(value As String)
            _ProizvodnjaDodatno5 = value

            NotifyPropertyChanged("ProizvodnjaDodatno5")
            RaiseEvent ProizvodnjaNazivKolonePromijenjen()
        End Set
    End Property
    Private _ProizvodnjaDodatno6 As String = "Dodatno 6"
    Public Property ProizvodnjaDodatno6 As String
        Get
            Return _ProizvodnjaDodatno6
        End Get
        Set(value As String)
            _ProizvodnjaDodatno6 = value

            NotifyPropertyChanged("ProizvodnjaDodatno6")
            RaiseEvent ProizvodnjaNazivKolonePromijenjen()
        End Set
    End Property

    ''' <summary>
    ''' Each of these read-only labels appends " : " to the matching ProizvodnjaDodatno field and is
    ''' left out of saving.
    ''' </summary>
    <Category("Opcija")>
    Public ReadOnly Property ProizvodnjaDodatnoDT1 As String
        Get
            Return _ProizvodnjaDodatno1 & " : "
        End Get
    End Property
    <Category("Opcija")>
    Public ReadOnly Property ProizvodnjaDodatnoDT2 As String
        Get
            Return _ProizvodnjaDodatno2 & " : "
        End Get
    End Property
    <Category("Opcija")>
    Public ReadOnly Property ProizvodnjaDodatnoDT3 As String
        Get
            Return _ProizvodnjaDodatno3 & " : "
        End Get
    End Property
    <Category("Opcija")>
    Public ReadOnly Property ProizvodnjaDodatnoDT4 As String
        Get
            Return _ProizvodnjaDodatno4 & " : "
        End Get
    End Property
    <Category("Opcija")>
    Public ReadOnly Property ProizvodnjaDodatnoDT5 As String
        Get
            Return _ProizvodnjaDodatno5 & " : "
        End Get
    End Property
    <Category("Opcija")>
    Public ReadOnly Property ProizvodnjaDodatnoDT6 As String
        Get
            Return _ProizvodnjaDodatno6 & " : "
        End Get
    End Property

#End Region

#Region "OPOMENA"

    ''' <summary>
    ''' The reminder texts are plain auto-properties saved verbatim. Empty defaults load back as
    ''' empty strings.
    ''' </summary>
    Public Property OpomenaNaslov As String = "OPOMENA"
    Public Property OpomenaTekstPotpis As String = String.Empty
    Public Property OpomenaTekstPrije As String = String.Empty
    Public Property OpomenaTekstPoslije As String = String.Empty

    ''' <summary>
    ''' Defaults to 0, so the property reads False. The getter treats any nonzero value as True.
    ''' </summary>
    Private _OpomenaPotpis As Byte = 0
    Public Property OpomenaPotpis As Boolean
        Get
            If _OpomenaPotpis = 0 Then Return False Else Return True
        End Get
        Set(value As Boolean)
            If value = True Then _OpomenaPotpis = 1 Else _OpomenaPotpis = 0
        End Set
    End Property

    Public Property OpomenaMailNaslov As String = "OPOMENA"
    Public Property OpomenaMailPoruka As String = String.Empty

#End Region

#Region "OTPREMNA I NARUDZBENICA"

    ''' <summary>
    ''' Decimal-place settings for delivery notes and orders. They take any Byte and raise no
    ''' notification.
    ''' </summary>
    Private _OtpremnicaKolicinaDecimala As Byte = 2
    Public Property OtpremnicaKolicinaDecimala() As Byte
        Get
            Return _OtpremnicaKolicinaDecimala
        End Get
        Set(value As Byte)
            _OtpremnicaKolicinaDecimala = value
        End Set
    End Property
    Private _OtpremnicaCijenaDecimala As Byte = 2
    Public Property OtpremnicaCijenaDecimala() As Byte
        Get
            Return _OtpremnicaCijenaDecimala
        End Get
        Set(value As Byte)
            _OtpremnicaCijenaDecimala = value
        End Set
    End Property
    ''' <summary>
    ''' Defaults to 1, and the getter tests for exactly 1.
    ''' </summary>
    Private _OtpremnicaArtikliRUC As Byte = 1
    Public Property OtpremnicaArtikliRUC() As Boolean
        Get
            If _OtpremnicaArtikliRUC = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value = True Then _OtpremnicaArtikliRUC = 1 Else _OtpremnicaArtikliRUC = 0
        End Set
    End Property


    Private _NarudzbenicaKolicinaDecimala As Byte = 2
    Public Property NarudzbenicaKolicinaDecimala() As Byte
        Get
            Return _NarudzbenicaKolicinaDecimala
        End Get
        Set(value As Byte)
            _NarudzbenicaKolicinaDecimala = value
        End Set
    End Property

#End Region

#Region "PONUDA"

    Private _PonudaKolicinaDecimala As Byte = 2
    Public Property PonudaKolicinaDecimala() As Byte
        Get
            Return _PonudaKolicinaDecimala
        End Get
        Set(value As Byte)
            _PonudaKolicinaDecimala = value
        End Set
    End Property
    Private _PonudaCijenaDecimala As Byte = 2
    Public Property PonudaCijenaDecimala() As Byte
        Get
            Return _PonudaCijenaDecimala
        End Get
        Set(value As Byte)
            _PonudaCijenaDecimala = value
        End Set
    End Property
    ''' <summary>
    ''' No initializer, so it starts at 0. The setter raises PropertyChanged.
    ''' </summary>
    Private _PonudaVrijediDo As Integer
    Public Property PonudaVrijediDo As Integer
        Get
            Return _PonudaVrijediDo
        End Get
        Set(value As Integer)
            _PonudaVrijediDo = value
            NotifyPropertyChanged("PonudaVrijediDo")
        End Set
    End Property

#End Region

#Region "PARTNER"

    ''' <summary>
    ''' No initializer, so this Integer flag starts at 0 and reads False.
    ''' </summary>
    Private _PartnerIspisPDV_ID As Integer
    Public Property PartnerIspisPDV_ID As Boolean
        Get
            If _PartnerIspisPDV_ID = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value = True Then _PartnerIspisPDV_ID = 1 Else _PartnerIspisPDV_ID = 0
        End Set
    End Property

    Private _PartnerIspisDodatno As Integer
    Public Property PartnerIspisDodatno As Boolean
        Get
            If _PartnerIspisDodatno = 1 Then Return True Else Return False
        End Get
        Set(value As Boolean)
            If value = True Then _PartnerIspisDodatno = 1 Else _PartnerIspisDodatno = 0
        End Set
    End Property
    ''' <summary>
    ''' An Integer rather than a Boolean, with a default of 1. The raw value is saved, and this
    ''' class gives no meaning to other values.
    ''' </summary>
    Private _PartnerIspisMBOIB As Integer = 1
    Public Property PartnerIspisMBOIB As Integer
        Get
            Return _PartnerIspisMBOIB
        End Get
        Set(value As Integer)
            _PartnerIspisMBOIB = value
        End Set
    End Property
#End Region

#Region "BLAGAJNICKI DODATNO"

    ''' <summary>
    ''' The saved form is this Integer. The Bool wrapper below has an attribute and is not saved.
    ''' </summary>
    Private _BlagajnickiZajednickoNumeriranje As Integer
    Public Property BlagajnickiZajednickoNumeriranje As Integer
        Get
            Return _BlagajnickiZajednickoNumeriranje
        End Get
        Set(value As Integer)
            _BlagajnickiZajednickoNumeriranje = value
        End Set
    End Property
    ''' <summary>
    ''' Any nonzero value reads as True, and setting True stores 1.
    ''' </summary>
    <Category("Opcija")>
    Public Property BlagajnickiZajednickoNumeriranjeBool As Boolean
        Get
            If _BlagajnickiZajednickoNumeriranje = 0 Then Return False Else Return True
        End Get
        Set(value As Boolean)
            If value = True Then _BlagajnickiZajednickoNumeriranje = 1 Else _BlagajnickiZajednickoNumeriranje = 0
        End Set
    End Property
#End Region

#Region "ARIKLI DODATNO"

    ''' <summary>
    ''' Defaults to 3 decimals for quantities, where the other quantity settings here default to 2.
    ''' </summary>
    Private _ArtikliKolicinaDecimala As Byte = 3
    Public Property ArtikliKolicinaDecimala As Byte
        Get
            Return _ArtikliKolicinaDecimala
        End Get
        Set(value As Byte)
            _ArtikliKolicinaDecimala = value
        End Set
    End Property
    Private _ArtikliCijenaDecimala As Byte = 2
    Public Property ArtikliCijenaDecimala As Byte
        Get
            Return _ArtikliCijenaDecimala
        End Get
        Set(value As Byte)
            _ArtikliCijenaDecimala = value
        End Set
    End Property

    ''' <summary>
    ''' Plain label texts saved verbatim. Unlike the service and production labels, they raise no
    ''' events.
    ''' </summary>
    Public Property ArtikalDodatno1 As String = "Dodatno 1"
    Public Property ArtikalDodatno2 As String = "Dodatno 2"
    Public Property ArtikalDodatno3 As String = "Dodatno 3"
    Public Property ArtikalDodatno4 As String = "Dodatno 4"
    Public Property ArtikalDodatno5 As String = "Dodatno 5"
    Public Property ArtikalDodatno6 As String = "Dodatno 6"
    Public Property ArtikalDodatno7 As String = "Dodatno 7"
    Public Property ArtikalDodatno8 As String = "Dodatno 8"
    Public Property ArtikalDodatno9 As String = "Dodatno 9"
    Public Property ArtikalDodatno10 As String = "Dodatno 10"
    ''' <summary>
    ''' No initializer, so both start at 0. They are saved as Byte text.
    ''' </summary>
    Public Property ArtikalDodatno9Decimala As Byte
    Public Property ArtikalDodatno10Decimala As Byte

#End Region

    ''' <summary>
    ''' Builds &lt;root&gt;&lt;Opcije .../&gt;&lt;/root&gt; by reflection and writes it to the
    ''' database or to a file. With no file name, the XML is saved for the current company and
    ''' StringOpcije takes the new text. With a file name, only the file is written.
    ''' </summary>
    Public Function SpremiSettings(Optional _FileName As String = Nothing) As Boolean
        ' While Ucitavam is True, Exit Function returns the default False and nothing is written.
        ' Ucitavam has an attribute, so it is never saved itself.
        If Ucitavam = True Then Exit Function

        ' GetProperties returns the public instance properties, and the attribute order follows
        ' reflection order. The loader matches by name, so that order does not matter.
        Dim mojePropertyji = Me.GetType.GetProperties()
        Dim xmlDok As XmlDocument = New XmlDocument
        ' Opcije is appended to the root before the nested objects write their XML.
        ' UcitajXmlOpcije looks for the options in the root's first child.
        xmlDok.LoadXml("<root></root>")
        Dim xmlRoot As XmlElement = xmlDok.DocumentElement
        Dim xmlOpcije As XmlElement = xmlDok.CreateElement("Opcije") 'create a child node
        xmlRoot.AppendChild(xmlOpcije)  'add child to root node

        Dim xmlAtt As XmlAttribute
        For Each pa In mojePropertyji

            ' Any custom attribute excludes a property, as does lacking a setter. This leaves out
            ' the Category wrappers, the ":" labels, the nested objects, NazivTvrtke, Ucitavam,
            ' StringOpcije and MerTpp_ProductionUrl.
            If pa IsNot Nothing AndAlso pa.CanWrite AndAlso pa.GetCustomAttributes(False).Length = 0 Then
                ' The attribute name is the property name. A renamed property therefore finds no
                ' saved value on the next load, and its old attribute is ignored.
                xmlAtt = xmlDok.CreateAttribute(pa.Name)
                Select Case pa.PropertyType.ToString
                    Case "System.String"
                        Select Case pa.Name
                            Case "eRacuniPass"
                                ' When the secret is empty, the attribute is still created with an
                                ' empty value and appended. On load an empty value is skipped, so
                                ' the setting keeps its in-memory value. The property must not be
                                ' Nothing, because .Length is read.
                                If Me.eRacuniPass.Length > 0 Then
                                    Dim encoder As New Encoder("<ENCODER_KEY>")
                                    xmlAtt.Value = encoder.EnigmaEncrypt(Me.eRacuniPass)
                                End If
                            Case "eRacuniCertifikatePass"
                                If Me.eRacuniCertifikatePass.Length > 0 Then
                                    Dim encoder As New Encoder("<ENCODER_KEY>")
                                    xmlAtt.Value = encoder.EnigmaEncrypt(Me.eRacuniCertifikatePass)
                                End If
                            Case "eRacuniApiKey"
                                If Me.eRacuniApiKey.Length > 0 Then
                                    Dim encoder As New Encoder("<ENCODER_KEY>")
                                    xmlAtt.Value = encoder.EnigmaEncrypt(Me.eRacuniApiKey)
                                End If
                            Case "MerTpp_Password"
                                If Me.MerTpp_Password.Length > 0 Then
                                    Dim encoder As New Encoder("<ENCODER_KEY>")
                                    xmlAtt.Value = encoder.EnigmaEncrypt(Me.MerTpp_Password)
                                End If
                            Case Else

                                ' Calling ToString on a Nothing value throws and stops the whole
                                ' save, so every saved string property needs a value.
                                xmlAtt.Value = pa.GetValue(Me, Nothing).ToString
                        End Select
                    ' VB Integer is System.Int32, so Integer properties are written by this case.
                    Case "System.Int32"
                        xmlAtt.Value = pa.GetValue(Me, Nothing).ToString

                    Case "System.Integer"
                        xmlAtt.Value = pa.GetValue(Me, Nothing).ToString

                    Case "System.Byte"
                        xmlAtt.Value = pa.GetValue(Me, Nothing).ToString

                    ' Boolean.ToString gives "True" or "False", and CBool on load reads both back.
                    Case "System.Boolean"
                        xmlAtt.Value = pa.GetValue(Me, Nothing).ToString

                    Case "System.Decimal"
                        ' For example, 2.2 becomes 22000 and 0.12345 becomes 1235. The loader
                        ' reverses this with FromOACurrency(CLng(...)).
                        xmlAtt.Value = Decimal.ToOACurrency(CDec(pa.GetValue(Me, Nothing))).ToString

                    Case "System.Drawing.Color"
                        Dim color As Color = pa.GetValue(Me, Nothing)
                        ' Written as "A;R;G;B", for example "255;10;20;30". The loader requires
                        ' exactly four parts.
                        xmlAtt.Value = color.A.ToString + ";" + color.R.ToString + ";" + color.G.ToString + ";" + color.B.ToString

                    Case "System.Drawing.Font"
                        xmlAtt.Value = FontDajFontString(pa.GetValue(Me, Nothing))

                    Case "System.DateTime"
                        ' ToBinary keeps the DateTime Kind along with the ticks, and FromBinary
                        ' restores both.
                        xmlAtt.Value = CDate(pa.GetValue(Me, Nothing)).ToBinary.ToString

                    Case Else
                        xmlAtt.Value = pa.GetValue(Me, Nothing).ToString

                End Select
                ' Appended even when its value is empty, for example an empty secret.
                xmlOpcije.Attributes.Append(xmlAtt)
            End If
        Next

        ' Each nested object writes its own XML under a fixed tag name. UcitajXmlOpcije reads
        ' those same names, so the two lists must stay in step.
        If _PonudaAtikliDodatno IsNot Nothing Then _PonudaAtikliDodatno.WriteXml(xmlDok, "PonudaAtikliDodatno")
        If _FakturaAtikliDodatno IsNot Nothing Then _FakturaAtikliDodatno.WriteXml(xmlDok, "FakturaAtikliDodatno")
        If _OtpremnicaAtikliDodatno IsNot Nothing Then _OtpremnicaAtikliDodatno.WriteXml(xmlDok, "OtpremnicaAtikliDodatno")

        If _EuroRujanOpcije IsNot Nothing Then _EuroRujanOpcije.WriteXml(xmlDok, "EuroRujanOpcije")

        ' In VB, comparing a string with Nothing using = is also True for "", so an empty file
        ' name goes to the database too.
        If _FileName = Nothing Then
            Dim success = SpremiSettingsBaza(xmlDok.OuterXml)
            ' StringOpcije is updated even when the database write reports False.
            _StringOpcije = xmlDok.OuterXml
            Return success
        Else
            Dim success = True
            Try
                ' Any failure to save the file is caught and reported only as False. StringOpcije
                ' is not changed on this path.
                xmlDok.Save(_FileName)
            Catch oEx As Exception
                success = False
            End Try
            Return success
        End If
    End Function

    ''' <summary>
    ''' Inserts or updates the single options row for the current company inside one transaction. It
    ''' returns True only when exactly one row was written.
    ''' </summary>
    Private Function SpremiSettingsBaza(xmlString As String) As Boolean

        Using _Conn = New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionStringJezici)
            Dim transaction As SQLiteTransaction = Nothing
            Try
                _Conn.Open()
                transaction = _Conn.BeginTransaction

                ' The row count decides between INSERT and UPDATE on the same command object.
                Dim _Command = New System.Data.SQLite.SQLiteCommand("SELECT COUNT(*) FROM Opcije WHERE IDTvrtka = @IDTvrtka", _Conn)
                ' This parameter stays on the command when CommandText changes, so the INSERT or
                ' UPDATE reuses it, and only @OpcijeString is added below.
                _Command.Parameters.AddWithValue("@IDTvrtka", bOpcijeLokalno.IDTvrtke)
                Dim value As Object = _Command.ExecuteScalar
                ' Returning here happens inside the Try. The Using block disposes the connection,
                ' and the transaction is never committed.
                If value Is Nothing Then Return False

                ' COUNT(*) comes back as a number whose text is "0" when the company has no row
                ' yet.
                If value.ToString = "0" Then
                    _Command.CommandText = "INSERT INTO Opcije(IDTvrtka, OpcijeString) VALUES (@IDTvrtka, @OpcijeString)"
                Else
                    _Command.CommandText = "UPDATE Opcije SET OpcijeString=@OpcijeString WHERE IDTvrtka=@IDTvrtka"
                End If
                _Command.Parameters.AddWithValue("@OpcijeString", xmlString)

                ' Success requires exactly one affected row. The commit on the next line runs
                ' whatever the count.
                Dim success = _Command.ExecuteNonQuery = 1
                transaction.Commit()
                Return success
            Catch ex As Exception
                ' Any exception, including a failure to open, rolls back a transaction that had
                ' begun and reports False.
                If transaction IsNot Nothing Then transaction.Rollback()
                Return False
            Finally
                _Conn.Close()
            End Try
        End Using

    End Function

    ''' <summary>
    ''' Applies every attribute of the Opcije element whose name matches a savable property, then
    ''' reads the nested objects. It returns False only when no attribute could be processed.
    ''' </summary>
    Public Function UcitajXmlOpcije(xmlDok As XmlDocument) As Boolean

        Dim xmlOpcije As XmlNode
        ' An XML declaration's InnerText is its text between <? and ?>. Only this exact text is
        ' recognised, in which case the root is the second node. Otherwise the first node is taken
        ' as the root.
        If xmlDok.ChildNodes(0).InnerText = "version=""1.0"" standalone=""yes""" Then 'Prvo će ga učitati kao opcije sa datotekama
            xmlOpcije = xmlDok.ChildNodes(1).ChildNodes(0)
        Else 'Drugo će ga učitati kao datoteka
            xmlOpcije = xmlDok.ChildNodes(0).ChildNodes(0)
        End If

        ' Starts False and becomes True after the first attribute that is handled without an
        ' exception.
        Dim dataLoaded As Boolean
        For Each xmlAtt As XmlAttribute In xmlOpcije.Attributes
            Try
                Dim pa = Me.GetType.GetProperty(xmlAtt.Name)
                ' Uses the same filter as SpremiSettings, so properties with attributes or without
                ' setters are left untouched even if the XML names them.
                If pa IsNot Nothing AndAlso pa.GetCustomAttributes(False).Length = 0 AndAlso pa.CanWrite Then

                    Select Case pa.PropertyType.ToString
                        Case "System.String"
                            Select Case pa.Name
                                ' Encrypted values are decrypted before assignment. An empty
                                ' attribute is skipped, so the property keeps its current value.
                                Case "eRacuniPass", "MerTpp_Password", "eRacuniCertifikatePass", "eRacuniApiKey"
                                    If xmlAtt.Value.Length > 0 Then
                                        Dim encoder As New Encoder("<ENCODER_KEY>")
                                        pa.SetValue(Me, encoder.EnigmaDecrypt(xmlAtt.Value), Nothing)
                                    End If
                                Case Else
                                    pa.SetValue(Me, xmlAtt.Value, Nothing)
                            End Select

                        Case "System.Boolean"
                            ' CBool accepts "True" and "False", and numeric text too, so "1" gives
                            ' True and "0" gives False.
                            pa.SetValue(Me, CBool(xmlAtt.Value), Nothing)

                        Case "System.Byte"
                            ' Text outside 0–255, such as "300", makes CByte throw. The outer
                            ' Catch then skips only that attribute.
                            pa.SetValue(Me, CByte(xmlAtt.Value), Nothing)

                        Case "System.Int32"
                            pa.SetValue(Me, CInt(xmlAtt.Value), Nothing)

                        Case "System.Decimal"
                            ' The saved OA currency integer, for example "22000", is turned back
                            ' into 2.2.
                            pa.SetValue(Me, Decimal.FromOACurrency(CLng(xmlAtt.Value)), Nothing)

                        Case "System.Drawing.Color"
                            Dim cc = xmlAtt.Value.Split(";".ToCharArray)
                            ' A value without exactly four parts is ignored, and the property
                            ' keeps its value.
                            If cc.Length <> 4 Then Exit Select
                            ' These assignments convert the string parts to Integer implicitly.
                            ' Non-numeric text throws and skips the attribute.
                            Dim a As Integer = cc(0)
                            Dim r As Integer = cc(1)
                            Dim g As Integer = cc(2)
                            Dim b As Integer = cc(3)
                            pa.SetValue(Me, Color.FromArgb(a, r, g, b), Nothing)

                        Case "System.Drawing.Font"
                            Dim fnt As Font = FontUcitajFont(xmlAtt.Value)
                            If fnt Is Nothing Then Exit Select
                            pa.SetValue(Me, fnt, Nothing)

                        Case "System.DateTime"
                            ' The inner Catch swallows bad date text silently. The current value
                            ' stays, and dataLoaded still becomes True.
                            Try
                                pa.SetValue(Me, DateTime.FromBinary(CLng(xmlAtt.Value)), Nothing)
                            Catch ex As Exception
                            End Try
                        Case Else
                            pa.SetValue(Me, xmlAtt.Value, Nothing)
                    End Select
                End If
                ' This line is reached even when no property matches the name, so any attribute
                ' that causes no exception counts. False remains only when there are no attributes
                ' or each one threw.
                dataLoaded = True
            Catch oEx As Exception
                Continue For
            End Try
        Next
        ' When nothing loaded, the nested objects and StringOpcije are left as they were.
        If dataLoaded = False Then Return False
        If _PonudaAtikliDodatno IsNot Nothing Then _PonudaAtikliDodatno.ReadXml(xmlDok, "PonudaAtikliDodatno")
        If _FakturaAtikliDodatno IsNot Nothing Then _FakturaAtikliDodatno.ReadXml(xmlDok, "FakturaAtikliDodatno")
        If _OtpremnicaAtikliDodatno IsNot Nothing Then _OtpremnicaAtikliDodatno.ReadXml(xmlDok, "OtpremnicaAtikliDodatno")
        If _EuroRujanOpcije IsNot Nothing Then _EuroRujanOpcije.ReadXml(xmlDok, "EuroRujanOpcije")

        ' StringOpcije keeps the whole document as loaded, nested object XML included.
        _StringOpcije = xmlDok.OuterXml

        ' A saved empty column name would leave these blank, so both fall back to "Sifra" after
        ' every successful load.
        If Me.eRacuniEANArtikliKolona Is Nothing OrElse Me.eRacuniEANArtikliKolona = String.Empty Then Me.eRacuniEANArtikliKolona = "Sifra"
        If Me.eRacuniEANUslugeKolona Is Nothing OrElse Me.eRacuniEANUslugeKolona = String.Empty Then Me.eRacuniEANUslugeKolona = "Sifra"

        Return True
    End Function

    ''' <summary>
    ''' Joins the street and the house number with one space. For example, "X" and "12" give "X 12",
    ''' while an empty AdresaKBR returns Adresa alone. AdresaKBR must not be Nothing, because
    ''' .Length is read.
    ''' </summary>
    Public Function DajPunuAdresu() As String
        Dim adr = _Adresa
        If _AdresaKBR.Length > 0 Then
            adr &= " " & AdresaKBR
        End If
        Return adr

    End Function

    ''' <summary>
    ''' Reads the saved XML for the current company from the Opcije table and passes it to
    ''' UcitajXmlOpcije. A missing row, an empty value or any error returns False.
    ''' </summary>
    Public Function UcitajOpcije() As Boolean
        Dim xmlDok As XmlDocument = New XmlDocument

        Using _Conn = New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionStringJezici)
            Try
                _Conn.Open()
                Dim _Command = New System.Data.SQLite.SQLiteCommand("SELECT OpcijeString FROM Opcije WHERE IDTvrtka = @IDTvrtka LIMIT 1", _Conn)
                _Command.Parameters.AddWithValue("@IDTvrtka", bOpcijeLokalno.IDTvrtke)
                Dim data As Object = _Command.ExecuteScalar
                ' ExecuteScalar returns Nothing when no row matches the company.
                If data Is Nothing Then Return False
                ' A NULL column comes back as DBNull, whose ToString is empty, so that case also
                ' returns False.
                If data.ToString.Length > 0 Then
                    xmlDok.LoadXml(data.ToString)
                Else
                    Return False
                End If
            Catch ex As Exception
                ' This covers connection errors and malformed XML thrown by LoadXml.
                Return False
            End Try
        End Using

        If UcitajXmlOpcije(xmlDok) = False Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Loads settings from an XML file and shows a message box on any error. In that case the
    ''' function ends without a Return, so it yields False.
    ''' </summary>
    Public Function UcitajOpcijeFile(file_name As String) As Boolean
        Try
            Dim xmlDok As XmlDocument = New XmlDocument
            xmlDok.Load(file_name)
            ' A file with no recognised option attribute is rejected through the same Catch, so it
            ' shows the same message.
            If provjeriDatotekaImaOpcije(xmlDok) = False Then Throw New Exception("Datoteka ne sadrži potrebne podatke.")
            Return UcitajXmlOpcije(xmlDok)
        Catch oEx As Exception
            MsgBox("Došlo je do greške kod učitavanja opcija iz datoteke !!!" & vbNewLine & "Opis greške :" & oEx.Message, vbCritical, "Greška")
        End Try
    End Function

    ''' <summary>
    ''' Finds the Opcije element the same way UcitajXmlOpcije does. It returns True at the first
    ''' attribute that names a writable property without attributes.
    ''' </summary>
    Public Function provjeriDatotekaImaOpcije(xmlDok As XmlDocument) As Boolean
        Dim xmlOpcije As XmlNode
        If xmlDok.ChildNodes(0).InnerText = "version=""1.0"" standalone=""yes""" Then 'Prvo će ga učitati kao opcije sa datotekama
            xmlOpcije = xmlDok.ChildNodes(1).ChildNodes(0)
        Else 'Drugo će ga učitati kao datoteka
            xmlOpcije = xmlDok.ChildNodes(0).ChildNodes(0)
        End If

        For Each xmlAtt As XmlAttribute In xmlOpcije.Attributes
            Try
                Dim pa = Me.GetType.GetProperty(xmlAtt.Name)
                If pa IsNot Nothing AndAlso pa.GetCustomAttributes(False).Length = 0 AndAlso pa.CanWrite Then
                    Return True
                End If
            Catch oEx As Exception
                Continue For
            End Try
        Next
        ' No attributes, or none matching a savable property, means the file is not treated as
        ' options.
        Return False
    End Function

    ''' <summary>
    ''' Both properties have setters, but the Category attribute keeps them out of the file.
    ''' </summary>
    <Category("READONLY")> Property NazivTvrtke As String = String.Empty
    ''' <summary>
    ''' SpremiSettings checks this flag and writes nothing while it is True.
    ''' </summary>
    <Category("READONLY")> Property Ucitavam As Boolean = False

    ''' <summary>
    ''' Read-only auto-property set through _StringOpcije. It holds the XML from the last database
    ''' save or the last successful load.
    ''' </summary>
    <Category("Opcija")> ReadOnly Property StringOpcije As String

    ''' <summary>
    ''' The constructor hands the new instance to CompanyOptions, so the most recently constructed
    ''' instance is the one held there. It also creates the nested objects that save and load expect
    ''' to exist.
    ''' </summary>
    Public Sub New()
        CompanyOptions = Me

        _PonudaAtikliDodatno = New Tipovi.DokumentUnosDodatno
        _FakturaAtikliDodatno = New Tipovi.DokumentUnosDodatno
        _OtpremnicaAtikliDodatno = New Tipovi.DokumentUnosDodatno
        _EuroRujanOpcije = New Tipovi.OpcijeEuro
    End Sub


    ''' <summary>
    ''' Raises PropertyChanged with the name given. Callers pass string literals, so renaming a
    ''' property means updating its literal, or bindings will not match it.
    ''' </summary>
    Public Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub
End Class
