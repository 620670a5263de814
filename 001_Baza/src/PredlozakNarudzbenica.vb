' Holds the print-layout settings of a document template, including fonts, colours, line widths,
' margins, logo and stamp sizes, and which header, footer and item-table fields appear, and
' converts them to and from an XML string. Every setter stores its value and calls
' NotifyPropertyChanged, which raises PropertyChanged and sets ImaPromijene, so bound controls
' refresh and the template reads as modified. XmlOpcije uses reflection to write each public
' writable property without custom attributes as an attribute of one Opcije element. UcitajOpcije
' reads those attributes back, optionally renaming keys from other document kinds through
' PrevediOpciju, and fonts travel as base64 binary-serialised data checked by FontBinder.
Option Compare Text

Imports System.Reflection
Imports System.Xml
Imports System.ComponentModel
Imports System.Drawing.Printing
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO
Imports Tipovi

''' <summary>
''' Klasa koja nudi podatke o svim predlozisima narudzbenica.
''' </summary>
Public Class PredlozakNarudzbenica
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' String settings start as String.Empty rather than Nothing. XmlOpcije calls ToString on every
    ''' String property value with no null check, so a path property left as Nothing would make
    ''' saving throw.
    ''' </summary>
    Private _LogoPathString As String = String.Empty 'ovo mi treba da bi upvoio browse dialog na zadnje dir path
    ''' <summary>
    ''' This path is saved and loaded like every other public writable property, under the key
    ''' LogoDolePathString.
    ''' </summary>
    Private _LogoDolePathString As String = String.Empty
    Private _PecatPathString As String = String.Empty 'ovo mi treba da bi upvoio browse dialog na zadnje dir path
    Private _PotpisPathString As String = String.Empty 'ovo mi treba da bi upvoio browse dialog na zadnje dir path
    ''' <summary>
    ''' Flags like this are stored as Byte 0 or 1 and exposed through Boolean properties. The
    ''' setters only ever write 0 or 1. With no initializer the flag starts at 0, so its property
    ''' reads False on a new instance.
    ''' </summary>
    Private _NarudzbeniceTekstIznadDatuma As Byte
    ''' <summary>
    ''' Default label used until a saved template supplies NarudzbeniceTekstIznadDatumaTekst.
    ''' UcitajOpcije overwrites it only when that attribute is present.
    ''' </summary>
    Private _NarudzbeniceTekstIznadDatumaTekst As String = "Mjesto i datum izrade"
    ''' <summary>
    ''' The setter does no range check, so 0 or a negative copy count is stored and saved as given.
    ''' </summary>
    Private _NarudzbeniceIspisBrojKopija As Integer = 1
    Private _NarudzbeniceIzradio As Byte = 0
    Private _NarudzbeniceIzradioTekst As String = "Izradio : "
    ''' <summary>
    ''' Starts at 1, so NarudzbenicaOIBPartnerLijevo is True on a new instance, unlike most header
    ''' flags, which start at 0.
    ''' </summary>
    Private _NarudzbenicaOIBPartnerLijevo As Byte = 1

    ''' <summary>
    ''' Decimal settings are saved through Decimal.ToOACurrency, which scales by 10000 to a Long. A
    ''' margin of 1.25 is therefore written as "12500", and digits past the fourth decimal place are
    ''' rounded away.
    ''' </summary>
    Private _NarudzbenicaMargineLijevo As Decimal = 0
    Private _NarudzbenicaMargineDesno As Decimal = 0
    Private _NarudzbenicaRedosljedNazivSifra As Byte
    ''' <summary>
    ''' Starts at 1, so NarudzbenicaMargine reads True and NotNarudzbenicaMargine reads False until
    ''' changed.
    ''' </summary>
    Private _NarudzbenicaMargine As Byte = 1
    Private _NarudzbenicaPECAT As Byte = 0
    Private _NarudzbenicaPecatSirina As Decimal = 0
    Private _NarudzbenicaPecatVisina As Decimal = 0
    ''' <summary>
    ''' Kept as Integer although the public property is Boolean. The getter treats any nonzero value
    ''' as True, and the setter normalises to 0 or 1.
    ''' </summary>
    Private _NarudzbenicaAutoPecatSize As Integer = 0
    Private _NarudzbenicaPecatPozicija As Integer = 0
    Private _NarudzbenicaTekstPrijeArtikala As String = String.Empty
    Private _NarudzbenicaTekstPoslijeArtikala As String = String.Empty
    Private _NarudzbenicaFooterMBS As Byte = 0
    Private _NarudzbenicaFooterOIB As Byte = 0
    Private _NarudzbenicaFooterTemeljniKapital As Byte = 0
    Private _NarudzbenicaFooterOdgovornaOsoba As Byte = 0
    Private _NarudzbenicaHeaderOIB As Byte = 0
    Private _NarudzbenicaHeaderIBAN As Byte = 0

    Private _NarudzbenicaArtikliDodatnoCrta As Byte
    ''' <summary>
    ''' Colours are saved as "A;R;G;B", so this default is written as "255;245;245;245".
    ''' </summary>
    Private _NarudzbenicaArtikliDodatnoCrtaBoja As Color = Color.WhiteSmoke
    ''' <summary>
    ''' Saved as "5000" because ToOACurrency multiplies 0.5 by 10000.
    ''' </summary>
    Private _NarudzbenicaArtikliDodatnoCrtaSirina As Decimal = 0.5D

    ''' <summary>
    ''' The only Boolean-backed flag whose getter tests "&gt; 0" instead of "= 1" or "= 0". Because
    ''' the setters write only 0 or 1, all three tests agree in practice.
    ''' </summary>
    Private _NarudzbenicaTesktIspredDatumaBool As Byte
    Private _NarudzbenicaTesktIspredDatuma As String = "Datum narudžbenice : "
    ''' <summary>
    ''' No public property exposes this field, so XmlOpcije never writes it and UcitajOpcije cannot
    ''' change it. Every instance keeps the value 1.
    ''' </summary>
    Private _NarudzbenicaUkupnoBold As Byte = 1
    Private _NaslovNarudzbenica As String = String.Empty
    ''' <summary>
    ''' An alignment code stored as a plain Integer. Neither the setter nor UcitajOpcije checks it
    ''' against a set of allowed values.
    ''' </summary>
    Private _NarudzbenicaPrimateljAlajn As Integer
    ''' <summary>
    ''' The left and right offsets are Decimals and are saved in the same ×10000 currency form as
    ''' the margins.
    ''' </summary>
    Private _PrimateljAlajnDodatnoLijevoCM As Decimal
    Private _PrimateljAlajnDodatnoDesnoCM As Decimal
    ''' <summary>
    ''' Integer fields behind the Boolean properties PrimateljAlajnDodatnoLijevo and
    ''' PrimateljAlajnDodatnoDesno. They start at 0, so both read False.
    ''' </summary>
    Private _PrimateljAlajnDodatnoLijevo As Integer
    Private _PrimateljAlajnDodatnoDesno As Integer
    ''' <summary>
    ''' These spacing values have no initializer and start at 0. A saved template stores them as "0"
    ''' until they are changed.
    ''' </summary>
    Private _NarudzbenicaRazmakZaglavljePrimatelj As Decimal
    Private _NarudzbenicaRazmakNaslov As Decimal
    Private _NarudzbenicaRazmakNakonContent As Decimal
    ''' <summary>
    ''' Integer backing for the Boolean NarudzbenicaAutoLogoSize. The getter's "= 0" test makes any
    ''' nonzero value True.
    ''' </summary>
    Private _NarudzbenicaAutoLogoSize As Integer = 0
    ''' <summary>
    ''' A header-text mode code stored as Integer and persisted as its decimal string.
    ''' </summary>
    Private _NarudzbenicaZaglavljeTekst As Integer = 0
    ''' <summary>
    ''' The company detail flags printed in the header default to 1 (shown) for name, address, seat,
    ''' country, registry number and account. Contact, mail, phone, fax and mobile default to 0.
    ''' </summary>
    Private _NarudzbenicaIspisNazivTvrtka As Byte = 1
    Private _NarudzbenicaIspisAdresaTvrtka As Byte = 1
    Private _NarudzbenicaIspisSjedisteTvrtka As Byte = 1
    Private _NarudzbenicaIspisSjedisteDrzava As Byte = 1
    Private _NarudzbenicaIspisMBTvrtke As Byte = 1
    Private _NarudzbenicaIspisZiroTvrtka As Byte = 1
    Private _NarudzbenicaIspisKontaktTvrtka As Byte = 0
    Private _NarudzbenicaIspisMail As Byte = 0
    Private _NarudzbenicaIspisTelefon As Byte = 0
    Private _NarudzbenicaIspisFax As Byte = 0
    Private _NarudzbenicaIspisMobitel As Byte = 0
    ''' <summary>
    ''' Integer mode for the header logo, saved and loaded as a plain number. Only the footer
    ''' counterpart documents its values.
    ''' </summary>
    Private _NarudzbenicaZaglavljeLogo As Integer = 0
    ''' <summary>
    ''' The border flags default to shown (1), except Rubovi, which starts at 0.
    ''' </summary>
    Private _NarudzbenicaGraniceGore As Byte = 1
    Private _NarudzbenicaGraniceTop As Byte = 1
    Private _NarudzbenicaGraniceRubovi As Byte = 0
    Private _NarudzbenicaGraniceDole As Byte = 1
    Private _NarudzbenicaGraniceArtikli As Byte = 1
    Private _NarudzbenicaIspisBanka As Byte = 1
    Private _NarudzbenicaDonjaSirina As Decimal = 1 '1 znaci da nema proma tj. sve je defaultno
    Private _NarudzbenicaGornjaSirina As Decimal = 1
    Private _NarudzbenicaArtikliRazmak As Decimal = 0
    Private _NarudzbenicaVrhSirina As Decimal = 1
    Private _NarudzbenicaArtikliSirina As Decimal = 1
    ''' <summary>
    ''' With the comment above, a width of 1 is treated as no change from the default, so all five
    ''' width settings start neutral.
    ''' </summary>
    Private _NarudzbenicaRuboviSirina As Decimal = 1

    ''' <summary>
    ''' Each border colour defaults to Black and is saved as "255;0;0;0".
    ''' </summary>
    Private _IspisNarudzbenicaBojaVrh As Color = Color.Black
    ''' <summary>
    ''' No public property exposes this field; the public IspisNarudzbenicaBojaGore uses
    ''' _IspisNarudzbenicaBojaGore. This value is therefore never saved or loaded and stays Black.
    ''' </summary>
    Private _NarudzbenicaBojaGore As Color = Color.Black
    Private _IspisNarudzbenicaBojaGore As Color = Color.Black
    Private _IspisNarudzbenicaBojaArtikli As Color = Color.Black
    Private _IspisNarudzbenicaBojaDole As Color = Color.Black
    Private _IspisNarudzbenicaBojaRubovi As Color = Color.Black
    ''' <summary>
    ''' The item-table column flags below feed NarudzbenicaBrojKolona directly, and only the value 1
    ''' counts there.
    ''' </summary>
    Private _NarudzbenicaArtikliDodatno As Byte = 0
    ''' <summary>
    ''' Sifra and Rbr start at 1, so a new instance already counts two optional columns.
    ''' NarudzbenicaBrojKolona therefore returns 5.5 by default.
    ''' </summary>
    Private _NarudzbenicaArtikliSifra As Byte = 1
    Private _NarudzbenicaArtikliNabavnaCijena As Byte = 0
    Private _NarudzbenicaArtikliIznos As Byte = 0
    Private _NarudzbenicaArtikliRbr As Byte = 1
    Private _NarudzbenicaArtikliMjera As Byte
    Private _NarudzbenicaArtikliKataloski As Byte

    ''' <summary>
    ''' Default header text for the item-name column. A saved NarudzbenicaArtikliKolonaNaziv
    ''' attribute replaces it.
    ''' </summary>
    Private _NarudzbenicaArtikliKolonaNaziv As String = "Naziv artikla"
    Private _NarudzbenicaArtikliKolonaNabavnaCijena As String = "Po cijeni"

    Private _NarudzbenicaPotpisDirektora As Byte = 1

    ''' <summary>
    ''' Each instance creates its own Font objects. The setters replace the reference without
    ''' disposing the old Font, and the getters hand the same instance to every caller.
    ''' </summary>
    Private _NarudzbenicaFontV As Font = New Font("Tahoma", 10, FontStyle.Bold)
    ''' <summary>
    ''' No initializer, so this font is Nothing until a setter or UcitajOpcije assigns it.
    ''' UcitajOpcije falls back to _NarudzbenicaFontV when nothing was loaded.
    ''' </summary>
    Private _NarudzbenicaFontVNaziv As Font
    Private _NarudzbenicaFontM As Font = New Font("Tahoma", 9, FontStyle.Regular)
    Private _NarudzbenicaFontF As Font = New Font("Tahoma", 8, FontStyle.Regular)
    Private _NarudzbenicaFontDodatno As Font = New Font("Tahoma", 8, FontStyle.Regular)
    Private _NarudzbenicaFontNaslov As Font = New Font("Tahoma", 9, FontStyle.Regular)
    ''' <summary>
    ''' The colours for the extra text, header and footer default to DarkGray, while the title and
    ''' content default to Black.
    ''' </summary>
    Private _NarudzbenicaFontDodatnoBoja As Color = Color.DarkGray
    Private _NarudzbenicaBojaNaslov As Color = Color.Black
    Private _NarudzbenicaBojaContent As Color = Color.Black
    Private _NarudzbenicaBojaHeader As Color = Color.DarkGray
    Private _NarudzbenicaBojaFooter As Color = Color.DarkGray
    ''' <summary>
    ''' Integer mode code. The comment on the NarudzbenicaFooterLogo property gives its meanings.
    ''' </summary>
    Private _NarudzbenicaFooterLogo As Integer = 0

    Private _NarudzbenicaArtikliSlika As Byte = 0
    ''' <summary>
    ''' A Decimal height of 2, saved as "20000".
    ''' </summary>
    Private _NarudzbenicaArtikliSlikaVisina As Decimal = 2
    ''' <summary>
    ''' Position and auto-size start at 0 for lack of an initializer, and both are exposed as plain
    ''' Integers.
    ''' </summary>
    Private _NarudzbenicaArtikliSlikaPozicija As Integer
    Private _NarudzbenicaArtikliSlikaAutoSize As Integer

    ''' <summary>
    ''' The top logo flag starts at 0 and its default size is 6 by 3. The bottom logo is off by
    ''' default at 6 by 2, with bottom auto-size on (1).
    ''' </summary>
    Private _NarudzbenicaLOGO As Byte = 0
    Private _NarudzbenicaLogoSirina As Decimal = 6
    Private _NarudzbenicaLogoVisina As Decimal = 3
    Private _NarudzbenicaLOGO_DOLE As Byte = 0
    Private _NarudzbenicaLogoDoleSirina As Decimal = 6
    Private _NarudzbenicaLogoDoleVisina As Decimal = 2
    Private _NarudzbenicaDoleAutoLogoSize As Integer = 1

    ''' <summary>
    ''' The footer flags default to 1 (shown). The exceptions are Ziro and Banka, which have no
    ''' initializer and start at 0.
    ''' </summary>
    Private _NarudzbenicaFooterImeTvrtke As Integer = 1
    Private _NarudzbenicaFooterAdresa As Integer = 1
    Private _NarudzbenicaFooterSjediste As Integer = 1
    Private _NarudzbenicaFooterDrzava As Integer = 1
    Private _NarudzbenicaFooterTelefon As Integer = 1
    Private _NarudzbenicaFooterMobitel As Integer = 1
    Private _NarudzbenicaFooterEmail As Integer = 1
    Private _NarudzbenicaFooterWeb As Integer = 1
    Private _NarudzbenicaFooterFax As Integer = 1
    Private _NarudzbenicaFooterZiro As Integer
    Private _NarudzbenicaFooterBanka As Integer

    ''' <summary>
    ''' Lines under the header and above the footer are on by default, Black, with an Integer width
    ''' of 1.
    ''' </summary>
    Private _NarudzbenicaHeaderLinijaIspod As Byte = 1
    Private _NarudzbenicaHeaderLinijaIspodBoja As Color = Color.Black
    Private _NarudzbenicaHeaderLinijaIspodWidth As Integer = 1
    Private _NarudzbenicaFooterLinijaIznad As Byte = 1
    Private _NarudzbenicaFooterLinijaIznadBoja As Color = Color.Black
    Private _NarudzbenicaFooterLinijaIznadWidth As Integer = 1
    ''' <summary>
    ''' No public property exposes this field, so it stays 0 and is never written to or read from
    ''' XML.
    ''' </summary>
    Private _NarudzbenicaRobuPreuzeo As Byte
    Private _SjedisteDatumNarudzbenica As Byte
    Private _NarudzbenicaNaslovValutaPlacanja As Byte

    ''' <summary>
    ''' The extra footer text is empty by default and is aligned by code 1, like the footer itself.
    ''' A spacing of 12 is saved as "120000".
    ''' </summary>
    Private _NarudzbenicaFooterDodatniTekst As String = String.Empty
    Private _NarudzbenicaFooterAlign As Integer = 1
    Private _NarudzbenicaFooterDodatniTekstAlign As Integer = 1
    Private _NarudzbenicaFooterDodatniRazmak As Decimal = 12

    ''' <summary>
    ''' The Category attribute gives this property a custom attribute. Because both XmlOpcije and
    ''' UcitajOpcije skip any property that has one, the modified flag is never saved or loaded.
    ''' </summary>
    <Category("Opcija")>
    Public Property ImaPromijene As Boolean
        Get
            Return _ImaPromijene
        End Get
        Set(ByVal value As Boolean)
            _ImaPromijene = value
            ' NotifyPropertyChanged skips setting ImaPromijene when the name is "ImaPromijene".
            ' Without that check, this setter and NotifyPropertyChanged would call each other
            ' endlessly.
            NotifyPropertyChanged("ImaPromijene")
        End Set
    End Property
    Private _ImaPromijene As Boolean

    ''' <summary>
    ''' The property itself carries no attribute, so it is saved and loaded as a plain Int32
    ''' attribute named DocumentOrientation.
    ''' </summary>
    Public Property DocumentOrientation As Integer
        Get
            Return _DocumentOrientation
        End Get
        Set(ByVal value As Integer)
            _DocumentOrientation = value
            NotifyPropertyChanged("DocumentOrientation")
        End Set
    End Property
    <DefaultValue(0)>
    Private _DocumentOrientation As Integer

    Public Property KolicinaTekstAlajn As Integer
        Get
            Return _KolicinaTekstAlajn
        End Get
        Set(ByVal value As Integer)
            _KolicinaTekstAlajn = value
            NotifyPropertyChanged("KolicinaTekstAlajn")
        End Set
    End Property
    ''' <summary>
    ''' Defaults to alignment code 2. It is saved as "2" and loaded with CType to Integer.
    ''' </summary>
    Private _KolicinaTekstAlajn As Integer = 2
    ''' <summary>
    ''' Typical Byte-backed Boolean property. The getter returns True only for exactly 1, and the
    ''' setter stores 1 or 0 and then notifies, which also marks the template modified.
    ''' </summary>
    Public Property NarudzbeniceIzradio As Boolean
        Get
            If _NarudzbeniceIzradio = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _NarudzbeniceIzradio = 1
            Else
                _NarudzbeniceIzradio = 0
            End If
            NotifyPropertyChanged("NarudzbeniceIzradio")
        End Set
    End Property

    Public Property NarudzbeniceIzradioTekst As String
        Get
            Return _NarudzbeniceIzradioTekst
        End Get
        Set(ByVal value As String)
            ' The text is stored as given. Setting it to Nothing would later make XmlOpcije fail
            ' when it calls ToString.
            _NarudzbeniceIzradioTekst = value
            NotifyPropertyChanged("NarudzbeniceIzradioTekst")
        End Set
    End Property
    Public Property NarudzbeniceIspisBrojKopija As Integer
        Get
            Return _NarudzbeniceIspisBrojKopija
        End Get
        Set(ByVal value As Integer)
            ' The value is stored without clamping. Callers that print copies must handle values
            ' below 1 themselves.
            _NarudzbeniceIspisBrojKopija = value
            NotifyPropertyChanged("NarudzbeniceIspisBrojKopija")
        End Set
    End Property

    Public Property NarudzbenicaOIBPartnerLijevo As Boolean
        Get
            ' The "= 1" test means any stored value other than 1 reads False. Since the setter
            ' writes only 0 or 1, this differs from an "= 0" test only for values written some
            ' other way.
            If _NarudzbenicaOIBPartnerLijevo = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _NarudzbenicaOIBPartnerLijevo = 1
            Else
                _NarudzbenicaOIBPartnerLijevo = 0
            End If
            NotifyPropertyChanged("NarudzbenicaOIBPartnerLijevo")
        End Set
    End Property

    Public Property NarudzbeniceTekstIznadDatuma As Boolean
        Get
            ' Defaults to False because the field has no initializer. The label text in
            ' NarudzbeniceTekstIznadDatumaTekst is kept separately, whatever this flag's state.
            If _NarudzbeniceTekstIznadDatuma = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _NarudzbeniceTekstIznadDatuma = 1
            Else
                _NarudzbeniceTekstIznadDatuma = 0
            End If
            NotifyPropertyChanged("NarudzbeniceTekstIznadDatuma")
        End Set
    End Property
    Public Property NarudzbeniceTekstIznadDatumaTekst As String
        Get
            Return _NarudzbeniceTekstIznadDatumaTekst
        End Get
        Set(ByVal value As String)
            _NarudzbeniceTekstIznadDatumaTekst = value
            NotifyPropertyChanged("NarudzbeniceTekstIznadDatumaTekst")
        End Set
    End Property


    ''' <summary>
    ''' Exposed as a raw Byte rather than Boolean, so it is saved as its number and loaded through
    ''' the System.Byte branch. A value outside 0 to 255 in the XML fails conversion and is skipped.
    ''' </summary>
    Public Property NarudzbenicaRedosljedNazivSifra As Byte
        Get
            Return _NarudzbenicaRedosljedNazivSifra
        End Get
        Set(ByVal value As Byte)
            _NarudzbenicaRedosljedNazivSifra = value
            NotifyPropertyChanged("NarudzbenicaRedosljedNazivSifra")
        End Set
    End Property

    Public Property NarudzbenicaMargine As Boolean
        Get
            ' Uses an "= 0" test, so any nonzero stored value reads True, the opposite default
            ' bias from the "= 1" getters.
            If _NarudzbenicaMargine = 0 Then Return False
            Return True
        End Get
        Set(ByVal value As Boolean)
            If value Then
                _NarudzbenicaMargine = 1
            Else
                _NarudzbenicaMargine = 0
            End If
            ' Assigning NotNarudzbenicaMargine only triggers that property's setter, which raises
            ' its change notification. Bindings to the inverse then refresh; the notification
            ' fires before the one for NarudzbenicaMargine.
            NotNarudzbenicaMargine = True
            NotifyPropertyChanged("NarudzbenicaMargine")
        End Set
    End Property
    ''' <summary>
    ''' A computed inverse of NarudzbenicaMargine. Because it is public and writable, XmlOpcije also
    ''' saves it, but loading it back runs a setter that ignores the value, so the margin flag alone
    ''' decides state.
    ''' </summary>
    Public Property NotNarudzbenicaMargine As Boolean
        Get
            Return Not NarudzbenicaMargine
        End Get
        Set(ByVal value As Boolean)
            ' The value is ignored. The call still goes through NotifyPropertyChanged, so even a
            ' no-op assignment sets ImaPromijene to True.
            NotifyPropertyChanged("NotNarudzbenicaMargine")
        End Set
    End Property

    Public Property NarudzbenicaPECAT As Boolean
        Get
            ' Stamp flag with the "= 0" test. A new instance reads False because the field starts
            ' at 0.
            If _NarudzbenicaPECAT = 0 Then Return False
            Return True
        End Get
        Set(ByVal value As Boolean)
            If value Then
                _NarudzbenicaPECAT = 1
            Else
                _NarudzbenicaPECAT = 0
            End If
            NotifyPropertyChanged("NarudzbenicaPECAT")
        End Set
    End Property

    Public Property NarudzbenicaPecatPozicija As Integer
        Get
            Return _NarudzbenicaPecatPozicija
        End Get
        Set(ByVal value As Integer)
            ' A position code stored as Integer with no range check.
            _NarudzbenicaPecatPozicija = value
            NotifyPropertyChanged("NarudzbenicaPecatPozicija")
        End Set
    End Property

    Public Property NarudzbenicaPecatSirina As Decimal
        Get
            Return _NarudzbenicaPecatSirina
        End Get
        Set(ByVal value As Decimal)
            ' Stamp width and height start at 0 and are saved in ×10000 currency form, so 3.5
            ' becomes "35000".
            _NarudzbenicaPecatSirina = value
            NotifyPropertyChanged("NarudzbenicaPecatSirina")
        End Set
    End Property

    Public Property NarudzbenicaPecatVisina As Decimal
        Get
            Return _NarudzbenicaPecatVisina
        End Get
        Set(ByVal value As Decimal)
            _NarudzbenicaPecatVisina = value
            NotifyPropertyChanged("NarudzbenicaPecatVisina")
        End Set
    End Property

    Public Property NarudzbenicaAutoPecatSize As Boolean
        Get
            ' Integer-backed. Any nonzero value reads True, and the setter normalises to 0 or 1.
            If _NarudzbenicaAutoPecatSize = 0 Then Return False
            Return True
        End Get
        Set(ByVal value As Boolean)
            If value Then
                _NarudzbenicaAutoPecatSize = 1
            Else
                _NarudzbenicaAutoPecatSize = 0
            End If
            NotifyPropertyChanged("NarudzbenicaAutoPecatSize")
        End Set
    End Property


    Public Property NarudzbenicaArtikliDodatnoCrtaBoja As Color
        Get
            ' Colour of the extra line between item rows. Loading requires exactly four
            ' ";"-separated parts, otherwise the current colour is kept.
            Return _NarudzbenicaArtikliDodatnoCrtaBoja
        End Get
        Set(ByVal value As Color)
            _NarudzbenicaArtikliDodatnoCrtaBoja = value
            NotifyPropertyChanged("NarudzbenicaArtikliDodatnoCrtaBoja")
        End Set
    End Property

    Public Property NarudzbenicaTesktIspredDatumaBool As Boolean
        Get
            ' Reads True for any value above 0, so it behaves like the "= 0" getters here.
            If _NarudzbenicaTesktIspredDatumaBool > 0 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value Then
                _NarudzbenicaTesktIspredDatumaBool = 1
            Else
                _NarudzbenicaTesktIspredDatumaBool = 0
            End If
            NotifyPropertyChanged("NarudzbenicaTesktIspredDatumaBool")
        End Set
    End Property
    Public Property NarudzbenicaTesktIspredDatuma As String
        Get
            Return _NarudzbenicaTesktIspredDatuma
        End Get
        Set(ByVal value As String)
            _NarudzbenicaTesktIspredDatuma = value
            NotifyPropertyChanged("NarudzbenicaTesktIspredDatuma")
        End Set
    End Property

    Public Property NarudzbenicaArtikliDodatnoCrta As Boolean
        Get
            ' Defaults to False because the field has no initializer. The related width and colour
            ' keep their own defaults whatever this flag's state.
            If _NarudzbenicaArtikliDodatnoCrta = 0 Then Return False
            Return True
        End Get
        Set(ByVal value As Boolean)
            If value Then
                _NarudzbenicaArtikliDodatnoCrta = 1
            Else
                _NarudzbenicaArtikliDodatnoCrta = 0
            End If
            NotifyPropertyChanged("NarudzbenicaArtikliDodatnoCrta")
        End Set
    End Property

    ''' <summary>
    ''' The property is spelled Alajn while the field is spelled Align. The XML key is the property
    ''' name, so saved templates contain NarudzbenicaFooterAlajn, and renaming the property would
    ''' make existing templates silently skip this value.
    ''' </summary>
    Public Property NarudzbenicaFooterAlajn As Integer
        Get
            Return _NarudzbenicaFooterAlign
        End Get
        Set(ByVal value As Integer)
            _NarudzbenicaFooterAlign = value
            NotifyPropertyChanged("NarudzbenicaFooterAlajn")
        End Set
    End Property

    Public Property NarudzbenicaFooterDodatniTekst As String
        Get
            Return _NarudzbenicaFooterDodatniTekst
        End Get
        Set(ByVal value As String)
            _NarudzbenicaFooterDodatniTekst = value
            NotifyPropertyChanged("NarudzbenicaFooterDodatniTekst")
        End Set
    End Property

    ''' <summary>
    ''' A Decimal spacing saved as ×10000. The default 12 is written as "120000", and a stored
    ''' "75000" loads back as 7.5.
    ''' </summary>
    Public Property NarudzbenicaFooterDodatniRazmak As Decimal
        Get
            Return _NarudzbenicaFooterDodatniRazmak
        End Get
        Set(ByVal value As Decimal)
            _NarudzbenicaFooterDodatniRazmak = value
            NotifyPropertyChanged("NarudzbenicaFooterDodatniRazmak")
        End Set
    End Property

    ''' <summary>
    ''' Like NarudzbenicaFooterAlajn, the persisted key follows the Alajn spelling of the property,
    ''' not the Align field name.
    ''' </summary>
    Public Property NarudzbenicaFooterDodatniTekstAlajn As Integer
        Get
            Return _NarudzbenicaFooterDodatniTekstAlign
        End Get
        Set(ByVal value As Integer)
            _NarudzbenicaFooterDodatniTekstAlign = value
            NotifyPropertyChanged("NarudzbenicaFooterDodatniTekstAlajn")
        End Set
    End Property

    ''' <summary>
    ''' Fonts are saved by XmlOpcije as base64 binary data and restored by FontUcitajFont. If
    ''' restoring fails, this font keeps its current value.
    ''' </summary>
    Public Property NarudzbenicaFontDodatno As Font
        Get
            Return _NarudzbenicaFontDodatno
        End Get
        Set(ByVal value As Font)
            _NarudzbenicaFontDodatno = value
            NotifyPropertyChanged("NarudzbenicaFontDodatno")
        End Set
    End Property

    ''' <summary>
    ''' The footer company-detail flags from here on are Byte-backed and start at 0, so these extras
    ''' are off on a new instance.
    ''' </summary>
    Public Property NarudzbenicaFooterTemeljniKapital As Boolean
        Get
            If _NarudzbenicaFooterTemeljniKapital = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _NarudzbenicaFooterTemeljniKapital = 1
            Else
                _NarudzbenicaFooterTemeljniKapital = 0
            End If
            NotifyPropertyChanged("NarudzbenicaFooterTemeljniKapital")
        End Set
    End Property

    Public Property NarudzbenicaFooterOdgovornaOsoba As Boolean
        Get
            If _NarudzbenicaFooterOdgovornaOsoba = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _NarudzbenicaFooterOdgovornaOsoba = 1
            Else
                _NarudzbenicaFooterOdgovornaOsoba = 0
            End If
            NotifyPropertyChanged("NarudzbenicaFooterOdgovornaOsoba")
        End Set
    End Property

    ''' <summary>
    ''' The header OIB and IBAN flags start at 0. Only the value 1 reads True.
    ''' </summary>
    Public Property NarudzbenicaHeaderOIB As Boolean
        Get
            If _NarudzbenicaHeaderOIB = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _NarudzbenicaHeaderOIB = 1
            Else
                _NarudzbenicaHeaderOIB = 0
            End If
            NotifyPropertyChanged("NarudzbenicaHeaderOIB")
        End Set
    End Property
    Public Property NarudzbenicaHeaderIBAN As Boolean
        Get
            If _NarudzbenicaHeaderIBAN = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _NarudzbenicaHeaderIBAN = 1
            Else
                _NarudzbenicaHeaderIBAN = 0
            End If
            NotifyPropertyChanged("NarudzbenicaHeaderIBAN")
        End Set
    End Property

    Public Property NarudzbenicaFooterOIB As Boolean
        Get
            If _NarudzbenicaFooterOIB = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _NarudzbenicaFooterOIB = 1
            Else
                _NarudzbenicaFooterOIB = 0
            End If
            NotifyPropertyChanged("NarudzbenicaFooterOIB")
        End Set
    End Property

    Public Property NarudzbenicaFooterMBS As Boolean
        Get
            If _NarudzbenicaFooterMBS = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _NarudzbenicaFooterMBS = 1
            Else
                _NarudzbenicaFooterMBS = 0
            End If
            NotifyPropertyChanged("NarudzbenicaFooterMBS")
        End Set
    End Property

    ''' <summary>
    ''' Turns on the extra item line. It does not enter the NarudzbenicaBrojKolona count.
    ''' </summary>
    Public Property NarudzbenicaArtikliDodatno As Boolean
        Get
            If _NarudzbenicaArtikliDodatno = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _NarudzbenicaArtikliDodatno = 1
            Else
                _NarudzbenicaArtikliDodatno = 0
            End If
            NotifyPropertyChanged("NarudzbenicaArtikliDodatno")
        End Set
    End Property

    ''' <summary>
    ''' The texts before and after the items default to String.Empty and are saved verbatim as XML
    ''' attribute values.
    ''' </summary>
    Public Property NarudzbenicaTekstPoslijeArtikala As String
        Get
            Return _NarudzbenicaTekstPoslijeArtikala
        End Get
        Set(ByVal value As String)
            _NarudzbenicaTekstPoslijeArtikala = value
            NotifyPropertyChanged("NarudzbenicaTekstPoslijeArtikala")
        End Set
    End Property

    Public Property NarudzbenicaTekstPrijeArtikala As String
        Get
            Return _NarudzbenicaTekstPrijeArtikala
        End Get
        Set(ByVal value As String)
            _NarudzbenicaTekstPrijeArtikala = value
            NotifyPropertyChanged("NarudzbenicaTekstPrijeArtikala")
        End Set
    End Property

    ''' <summary>
    ''' The title colour defaults to Black and is saved as "255;0;0;0".
    ''' </summary>
    Public Property NarudzbenicaBojaNaslov As Color
        Get
            Return _NarudzbenicaBojaNaslov
        End Get
        Set(ByVal value As Color)
            _NarudzbenicaBojaNaslov = value
            NotifyPropertyChanged("NarudzbenicaBojaNaslov")
        End Set
    End Property

    Public Property NarudzbenicaFontDodatnoBoja As Color
        Get
            Return _NarudzbenicaFontDodatnoBoja
        End Get
        Set(ByVal value As Color)
            _NarudzbenicaFontDodatnoBoja = value
            NotifyPropertyChanged("NarudzbenicaFontDodatnoBoja")
        End Set
    End Property

    ''' <summary>
    ''' The title font defaults to Tahoma 9 regular, created when the instance is constructed.
    ''' </summary>
    Public Property NarudzbenicaFontNaslov As Font
        Get
            Return _NarudzbenicaFontNaslov
        End Get
        Set(ByVal value As Font)
            _NarudzbenicaFontNaslov = value
            NotifyPropertyChanged("NarudzbenicaFontNaslov")
        End Set
    End Property

    ''' <summary>
    ''' The width is an Integer, unlike the Decimal border widths, so it is saved as a plain number
    ''' and not in ×10000 form.
    ''' </summary>
    Public Property NarudzbenicaHeaderLinijaIspodWidth As Integer
        Get
            Return _NarudzbenicaHeaderLinijaIspodWidth
        End Get
        Set(ByVal value As Integer)
            _NarudzbenicaHeaderLinijaIspodWidth = value
            NotifyPropertyChanged("NarudzbenicaHeaderLinijaIspodWidth")
        End Set
    End Property

    Public Property NarudzbenicaHeaderLinijaIspodBoja As Color
        Get
            Return _NarudzbenicaHeaderLinijaIspodBoja
        End Get
        Set(ByVal value As Color)
            _NarudzbenicaHeaderLinijaIspodBoja = value
            NotifyPropertyChanged("NarudzbenicaHeaderLinijaIspodBoja")
        End Set
    End Property

    ''' <summary>
    ''' Starts at 1 (on), so the line under the header is drawn unless switched off.
    ''' </summary>
    Public Property NarudzbenicaHeaderLinijaIspod As Boolean
        Get
            If _NarudzbenicaHeaderLinijaIspod = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _NarudzbenicaHeaderLinijaIspod = 1
            Else
                _NarudzbenicaHeaderLinijaIspod = 0
            End If
            NotifyPropertyChanged("NarudzbenicaHeaderLinijaIspod")
        End Set
    End Property

    ''' <summary>
    ''' Defaults to False because the field has no initializer.
    ''' </summary>
    Public Property SjedisteDatumNarudzbenica As Boolean
        Get
            If _SjedisteDatumNarudzbenica = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _SjedisteDatumNarudzbenica = 1
            Else
                _SjedisteDatumNarudzbenica = 0
            End If
            NotifyPropertyChanged("SjedisteDatumNarudzbenica")
        End Set
    End Property

    ''' <summary>
    ''' An Integer alignment code. The additional left and right offsets below are separate
    ''' settings.
    ''' </summary>
    Public Property NarudzbenicaPrimateljAlajn As Integer
        Get
            Return _NarudzbenicaPrimateljAlajn
        End Get
        Set(ByVal value As Integer)
            _NarudzbenicaPrimateljAlajn = value
            NotifyPropertyChanged("NarudzbenicaPrimateljAlajn")
        End Set
    End Property

    ''' <summary>
    ''' The offsets are Decimals saved in ×10000 form, so 1.5 becomes "15000".
    ''' </summary>
    Public Property PrimateljAlajnDodatnoDesnoCM As Decimal
        Get
            Return _PrimateljAlajnDodatnoDesnoCM
        End Get
        Set(ByVal value As Decimal)
            _PrimateljAlajnDodatnoDesnoCM = value
            NotifyPropertyChanged("PrimateljAlajnDodatnoDesnoCM")
        End Set
    End Property

    Public Property PrimateljAlajnDodatnoLijevoCM As Decimal
        Get
            Return _PrimateljAlajnDodatnoLijevoCM
        End Get
        Set(ByVal value As Decimal)
            _PrimateljAlajnDodatnoLijevoCM = value
            NotifyPropertyChanged("PrimateljAlajnDodatnoLijevoCM")
        End Set
    End Property

    ''' <summary>
    ''' Integer-backed. Only the value 1 reads True, and the setter writes 1 or 0.
    ''' </summary>
    Public Property PrimateljAlajnDodatnoDesno As Boolean
        Get
            If _PrimateljAlajnDodatnoDesno = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _PrimateljAlajnDodatnoDesno = 1
            Else
                _PrimateljAlajnDodatnoDesno = 0
            End If
            NotifyPropertyChanged("PrimateljAlajnDodatnoDesno")
        End Set
    End Property

    Public Property PrimateljAlajnDodatnoLijevo As Boolean
        Get
            If _PrimateljAlajnDodatnoLijevo = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _PrimateljAlajnDodatnoLijevo = 1
            Else
                _PrimateljAlajnDodatnoLijevo = 0
            End If
            NotifyPropertyChanged("PrimateljAlajnDodatnoLijevo")
        End Set
    End Property
    ''' <summary>
    ''' Starts at -1 as a "not yet loaded" marker. After loading, UcitajOpcije replaces it with the
    ''' company-wide setting when no saved value arrived.
    ''' </summary>
    Private _PrimateljPDVID As Integer = -1
    ''' <summary>
    ''' The getter maps -1 to False just like 0, so the marker cannot be seen from outside.
    ''' XmlOpcije then writes "False" for it, so after a save and reload the company fallback no
    ''' longer applies.
    ''' </summary>
    Public Property PrimateljPDVID As Boolean
        Get
            If _PrimateljPDVID = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _PrimateljPDVID = 1
            Else
                _PrimateljPDVID = 0
            End If
            NotifyPropertyChanged("PrimateljPDVID")
        End Set
    End Property
    ''' <summary>
    ''' Column header texts are free strings. Their defaults apply only until a saved template
    ''' provides its own.
    ''' </summary>
    Public Property NarudzbenicaArtikliKolonaNaziv As String
        Get
            Return _NarudzbenicaArtikliKolonaNaziv
        End Get
        Set(ByVal value As String)
            _NarudzbenicaArtikliKolonaNaziv = value
            NotifyPropertyChanged("NarudzbenicaArtikliKolonaNaziv")
        End Set
    End Property

    Public Property NarudzbenicaArtikliKolonaNabavnaCijena As String
        Get
            Return _NarudzbenicaArtikliKolonaNabavnaCijena
        End Get
        Set(ByVal value As String)
            _NarudzbenicaArtikliKolonaNabavnaCijena = value
            NotifyPropertyChanged("NarudzbenicaArtikliKolonaNabavnaCijena")
        End Set
    End Property

    ''' <summary>
    ''' The title starts empty. This property only stores the text and does not decide when it is
    ''' printed.
    ''' </summary>
    Public Property NaslovNarudzbenica As String
        Get
            Return _NaslovNarudzbenica
        End Get
        Set(ByVal value As String)
            _NaslovNarudzbenica = value
            NotifyPropertyChanged("NaslovNarudzbenica")
        End Set
    End Property

    Public Property NarudzbenicaRazmakZaglavljePrimatelj As Decimal
        Get
            Return _NarudzbenicaRazmakZaglavljePrimatelj
        End Get
        Set(ByVal value As Decimal)
            _NarudzbenicaRazmakZaglavljePrimatelj = value
            NotifyPropertyChanged("NarudzbenicaRazmakZaglavljePrimatelj")
        End Set
    End Property

    ''' <summary>
    ''' The default 0.5 is saved as "5000".
    ''' </summary>
    Public Property NarudzbenicaArtikliDodatnoCrtaSirina As Decimal
        Get
            Return _NarudzbenicaArtikliDodatnoCrtaSirina
        End Get
        Set(ByVal value As Decimal)
            _NarudzbenicaArtikliDodatnoCrtaSirina = value
            NotifyPropertyChanged("NarudzbenicaArtikliDodatnoCrtaSirina")
        End Set
    End Property

    ''' <summary>
    ''' Uses the "= 0" test and starts at 0, so it reads False by default.
    ''' </summary>
    Public Property NarudzbenicaNaslovValutaPlacanja As Boolean
        Get
            If _NarudzbenicaNaslovValutaPlacanja = 0 Then Return False
            Return True
        End Get
        Set(ByVal value As Boolean)
            If value Then
                _NarudzbenicaNaslovValutaPlacanja = 1
            Else
                _NarudzbenicaNaslovValutaPlacanja = 0
            End If
            NotifyPropertyChanged("NarudzbenicaNaslovValutaPlacanja")
        End Set
    End Property


    ''' <summary>
    ''' Starts at 0 because the Integer field has no initializer, unlike most footer flags, which
    ''' start at 1.
    ''' </summary>
    Public Property NarudzbenicaFooterZiro As Boolean
        Get
            If _NarudzbenicaFooterZiro = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _NarudzbenicaFooterZiro = 1
            Else
                _NarudzbenicaFooterZiro = 0
            End If
            NotifyPropertyChanged("NarudzbenicaFooterZiro")
        End Set
    End Property

    ''' <summary>
    ''' Starts at 0 for the same reason as NarudzbenicaFooterZiro.
    ''' </summary>
    Public Property NarudzbenicaFooterBanka As Boolean
        Get
            If _NarudzbenicaFooterBanka = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _NarudzbenicaFooterBanka = 1
            Else
                _NarudzbenicaFooterBanka = 0
            End If
            NotifyPropertyChanged("NarudzbenicaFooterBanka")
        End Set
    End Property


    ''' <summary>
    ''' Spacing values start at 0. The setters accept negative values as well.
    ''' </summary>
    Public Property NarudzbenicaRazmakNaslov As Decimal
        Get
            Return _NarudzbenicaRazmakNaslov
        End Get
        Set(ByVal value As Decimal)
            _NarudzbenicaRazmakNaslov = value
            NotifyPropertyChanged("NarudzbenicaRazmakNaslov")
        End Set
    End Property

    Public Property NarudzbenicaRazmakNakonContent As Decimal
        Get
            Return _NarudzbenicaRazmakNakonContent
        End Get
        Set(ByVal value As Decimal)
            _NarudzbenicaRazmakNakonContent = value
            NotifyPropertyChanged("NarudzbenicaRazmakNakonContent")
        End Set
    End Property


    ''' <summary>
    ''' The footer fax flag starts at 1 (shown), as do the web, e-mail, mobile, phone, seat,
    ''' country, address and company-name flags below.
    ''' </summary>
    Public Property NarudzbenicaFooterFax As Boolean
        Get
            If _NarudzbenicaFooterFax = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _NarudzbenicaFooterFax = 1
            Else
                _NarudzbenicaFooterFax = 0
            End If
            NotifyPropertyChanged("NarudzbenicaFooterFax")
        End Set
    End Property

    ''' <summary>
    ''' The content colour defaults to Black. Colours restored from XML are rebuilt with
    ''' Color.FromArgb and so carry no colour name.
    ''' </summary>
    Public Property NarudzbenicaBojaContent As Color
        Get
            Return _NarudzbenicaBojaContent
        End Get
        Set(ByVal value As Color)
            _NarudzbenicaBojaContent = value
            NotifyPropertyChanged("NarudzbenicaBojaContent")
        End Set
    End Property


    Public Property NarudzbenicaFooterWeb As Boolean
        Get
            If _NarudzbenicaFooterWeb = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _NarudzbenicaFooterWeb = 1
            Else
                _NarudzbenicaFooterWeb = 0
            End If
            NotifyPropertyChanged("NarudzbenicaFooterWeb")
        End Set
    End Property
    Public Property NarudzbenicaFooterEmail As Boolean
        Get
            If _NarudzbenicaFooterEmail = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _NarudzbenicaFooterEmail = 1
            Else
                _NarudzbenicaFooterEmail = 0
            End If
            NotifyPropertyChanged("NarudzbenicaFooterEmail")
        End Set
    End Property

    Public Property NarudzbenicaFooterMobitel As Boolean
        Get
            If _NarudzbenicaFooterMobitel = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _NarudzbenicaFooterMobitel = 1
            Else
                _NarudzbenicaFooterMobitel = 0
            End If
            NotifyPropertyChanged("NarudzbenicaFooterMobitel")
        End Set
    End Property

    Public Property NarudzbenicaFooterTelefon As Boolean
        Get
            If _NarudzbenicaFooterTelefon = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _NarudzbenicaFooterTelefon = 1
            Else
                _NarudzbenicaFooterTelefon = 0
            End If
            NotifyPropertyChanged("NarudzbenicaFooterTelefon")
        End Set
    End Property

    Public Property NarudzbenicaFooterSjediste As Boolean
        Get
            If _NarudzbenicaFooterSjediste = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _NarudzbenicaFooterSjediste = 1
            Else
                _NarudzbenicaFooterSjediste = 0
            End If
            NotifyPropertyChanged("NarudzbenicaFooterSjediste")
        End Set
    End Property

    Public Property NarudzbenicaFooterDrzava As Boolean
        Get
            If _NarudzbenicaFooterDrzava = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _NarudzbenicaFooterDrzava = 1
            Else
                _NarudzbenicaFooterDrzava = 0
            End If
            NotifyPropertyChanged("NarudzbenicaFooterDrzava")
        End Set
    End Property

    ''' <summary>
    ''' An Integer width for the line above the footer, saved as a plain number.
    ''' </summary>
    Public Property NarudzbenicaFooterLinijaIznadWidth As Integer
        Get
            Return _NarudzbenicaFooterLinijaIznadWidth
        End Get
        Set(ByVal value As Integer)
            _NarudzbenicaFooterLinijaIznadWidth = value
            NotifyPropertyChanged("NarudzbenicaFooterLinijaIznadWidth")
        End Set
    End Property

    Public Property NarudzbenicaFooterLinijaIznadBoja As Color
        Get
            Return _NarudzbenicaFooterLinijaIznadBoja
        End Get
        Set(ByVal value As Color)
            _NarudzbenicaFooterLinijaIznadBoja = value
            NotifyPropertyChanged("NarudzbenicaFooterLinijaIznadBoja")
        End Set
    End Property

    ''' <summary>
    ''' Starts at 1, so the line above the footer is drawn by default.
    ''' </summary>
    Public Property NarudzbenicaFooterLinijaIznad As Boolean
        Get
            If _NarudzbenicaFooterLinijaIznad = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _NarudzbenicaFooterLinijaIznad = 1
            Else
                _NarudzbenicaFooterLinijaIznad = 0
            End If
            NotifyPropertyChanged("NarudzbenicaFooterLinijaIznad")
        End Set
    End Property

    Public Property NarudzbenicaFooterAdresa As Boolean
        Get
            If _NarudzbenicaFooterAdresa = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _NarudzbenicaFooterAdresa = 1
            Else
                _NarudzbenicaFooterAdresa = 0
            End If
            NotifyPropertyChanged("NarudzbenicaFooterAdresa")
        End Set
    End Property
    Public Property NarudzbenicaFooterImeTvrtke As Boolean
        Get
            If _NarudzbenicaFooterImeTvrtke = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _NarudzbenicaFooterImeTvrtke = 1
            Else
                _NarudzbenicaFooterImeTvrtke = 0
            End If
            NotifyPropertyChanged("NarudzbenicaFooterImeTvrtke")
        End Set
    End Property

    ''' <summary>
    ''' The footer colour defaults to DarkGray, saved as "255;169;169;169".
    ''' </summary>
    Public Property NarudzbenicaBojaFooter As Color
        Get
            Return _NarudzbenicaBojaFooter
        End Get
        Set(ByVal value As Color)
            _NarudzbenicaBojaFooter = value
            NotifyPropertyChanged("NarudzbenicaBojaFooter")
        End Set
    End Property

    Public Property NarudzbenicaBojaHeader As Color
        Get
            Return _NarudzbenicaBojaHeader
        End Get
        Set(ByVal value As Color)
            _NarudzbenicaBojaHeader = value
            NotifyPropertyChanged("NarudzbenicaBojaHeader")
        End Set
    End Property

    ''' <summary>
    ''' The footer font defaults to Tahoma 8 regular.
    ''' </summary>
    Public Property NarudzbenicaFontF As Font
        Get
            Return _NarudzbenicaFontF
        End Get
        Set(ByVal value As Font)
            _NarudzbenicaFontF = value
            NotifyPropertyChanged("NarudzbenicaFontF")
        End Set
    End Property

    Public Property NarudzbenicaFontM As Font
        Get
            Return _NarudzbenicaFontM
        End Get
        Set(ByVal value As Font)
            _NarudzbenicaFontM = value
            NotifyPropertyChanged("NarudzbenicaFontM")
        End Set
    End Property

    ''' <summary>
    ''' The main font defaults to Tahoma 10 bold. After UcitajOpcije it may also serve as
    ''' NarudzbenicaFontVNaziv, sharing the same Font object.
    ''' </summary>
    Public Property NarudzbenicaFontV As Font
        Get
            Return _NarudzbenicaFontV
        End Get
        Set(ByVal value As Font)
            _NarudzbenicaFontV = value
            NotifyPropertyChanged("NarudzbenicaFontV")
        End Set
    End Property

    ''' <summary>
    ''' Can return Nothing on an instance that has not gone through UcitajOpcije or had this
    ''' property set. Callers that draw with it need a font assigned first.
    ''' </summary>
    Public Property NarudzbenicaFontVNaziv As Font
        Get

            Return _NarudzbenicaFontVNaziv
        End Get
        Set(ByVal value As Font)
            _NarudzbenicaFontVNaziv = value
            NotifyPropertyChanged("NarudzbenicaFontVNaziv")
        End Set
    End Property

    ''' <summary>
    ''' Starts at 1, so this flag is on by default.
    ''' </summary>
    Public Property NarudzbenicaPotpisDirektora As Boolean
        Get
            If _NarudzbenicaPotpisDirektora = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _NarudzbenicaPotpisDirektora = 1
            Else
                _NarudzbenicaPotpisDirektora = 0
            End If
            NotifyPropertyChanged("NarudzbenicaPotpisDirektora")
        End Set
    End Property

    ''' <summary>
    ''' The item-column flags from here to NarudzbenicaArtikliKataloski each add 1 to
    ''' NarudzbenicaBrojKolona when set. Toggling one changes the result by exactly 1.
    ''' </summary>
    Public Property NarudzbenicaArtikliNabavnaCijena As Boolean
        Get
            If _NarudzbenicaArtikliNabavnaCijena = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _NarudzbenicaArtikliNabavnaCijena = 1
            Else
                _NarudzbenicaArtikliNabavnaCijena = 0
            End If
            NotifyPropertyChanged("NarudzbenicaArtikliNabavnaCijena")
        End Set
    End Property

    Public Property NarudzbenicaArtikliIznos As Boolean
        Get
            If _NarudzbenicaArtikliIznos = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _NarudzbenicaArtikliIznos = 1
            Else
                _NarudzbenicaArtikliIznos = 0
            End If
            NotifyPropertyChanged("NarudzbenicaArtikliIznos")
        End Set
    End Property

    ''' <summary>
    ''' Starts at 1, and it is one of the two columns counted by default.
    ''' </summary>
    Public Property NarudzbenicaArtikliRbr As Boolean
        Get
            If _NarudzbenicaArtikliRbr = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _NarudzbenicaArtikliRbr = 1
            Else
                _NarudzbenicaArtikliRbr = 0
            End If
            NotifyPropertyChanged("NarudzbenicaArtikliRbr")
        End Set
    End Property

    Public Property NarudzbenicaArtikliSifra As Boolean
        Get
            If _NarudzbenicaArtikliSifra = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _NarudzbenicaArtikliSifra = 1
            Else
                _NarudzbenicaArtikliSifra = 0
            End If
            NotifyPropertyChanged("NarudzbenicaArtikliSifra")
        End Set
    End Property

    ''' <summary>
    ''' Starts at 0 because the field has no initializer.
    ''' </summary>
    Public Property NarudzbenicaArtikliMjera As Boolean
        Get
            If _NarudzbenicaArtikliMjera = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _NarudzbenicaArtikliMjera = 1
            Else
                _NarudzbenicaArtikliMjera = 0
            End If
            NotifyPropertyChanged("NarudzbenicaArtikliMjera")
        End Set
    End Property

    Public Property NarudzbenicaArtikliKataloski As Boolean
        Get
            If _NarudzbenicaArtikliKataloski = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _NarudzbenicaArtikliKataloski = 1
            Else
                _NarudzbenicaArtikliKataloski = 0
            End If
            NotifyPropertyChanged("NarudzbenicaArtikliKataloski")
        End Set
    End Property


    ''' <summary>
    ''' The Ispis border colours all default to Black and each is saved under its own property name.
    ''' </summary>
    Public Property IspisNarudzbenicaBojaVrh As Color
        Get
            Return _IspisNarudzbenicaBojaVrh
        End Get
        Set(ByVal value As Color)
            _IspisNarudzbenicaBojaVrh = value
            NotifyPropertyChanged("IspisNarudzbenicaBojaVrh")
        End Set
    End Property

    Public Property IspisNarudzbenicaBojaGore As Color
        Get
            Return _IspisNarudzbenicaBojaGore
        End Get
        Set(ByVal value As Color)
            _IspisNarudzbenicaBojaGore = value
            NotifyPropertyChanged("IspisNarudzbenicaBojaGore")
        End Set
    End Property

    Public Property IspisNarudzbenicaBojaDole As Color
        Get
            Return _IspisNarudzbenicaBojaDole
        End Get
        Set(ByVal value As Color)
            _IspisNarudzbenicaBojaDole = value
            NotifyPropertyChanged("IspisNarudzbenicaBojaDole")
        End Set
    End Property

    ''' <summary>
    ''' Stored as typed, with no check that the path exists. It is saved as an XML attribute like
    ''' any other String.
    ''' </summary>
    Public Property LogoPathString As String
        Get
            Return _LogoPathString
        End Get
        Set(ByVal value As String)
            _LogoPathString = value
            NotifyPropertyChanged("LogoPathString")
        End Set
    End Property

    Public Property LogoDolePathString As String
        Get
            Return _LogoDolePathString
        End Get
        Set(ByVal value As String)
            _LogoDolePathString = value
            NotifyPropertyChanged("LogoDolePathString")
        End Set
    End Property

    ''' <summary>
    ''' Stamp and signature paths start empty and are saved the same way as the logo paths.
    ''' </summary>
    Public Property PecatPathString As String
        Get
            Return _PecatPathString
        End Get
        Set(ByVal value As String)
            _PecatPathString = value
            NotifyPropertyChanged("PecatPathString")
        End Set
    End Property

    Public Property PotpisPathString As String
        Get
            Return _PotpisPathString
        End Get
        Set(ByVal value As String)
            _PotpisPathString = value
            NotifyPropertyChanged("PotpisPathString")
        End Set
    End Property

    Public Property IspisNarudzbenicaBojaArtikli As Color
        Get
            Return _IspisNarudzbenicaBojaArtikli
        End Get
        Set(ByVal value As Color)
            _IspisNarudzbenicaBojaArtikli = value
            NotifyPropertyChanged("IspisNarudzbenicaBojaArtikli")
        End Set
    End Property

    Public Property IspisNarudzbenicaBojaRubovi As Color
        Get
            Return _IspisNarudzbenicaBojaRubovi
        End Get
        Set(ByVal value As Color)
            _IspisNarudzbenicaBojaRubovi = value
            NotifyPropertyChanged("IspisNarudzbenicaBojaRubovi")
        End Set
    End Property

    ''' <summary>
    ''' The logo width and height default to 6 and 3, saved as "60000" and "30000".
    ''' </summary>
    Public Property NarudzbenicaLogoSirina As Decimal
        Get
            Return _NarudzbenicaLogoSirina
        End Get
        Set(ByVal value As Decimal)
            _NarudzbenicaLogoSirina = value
            NotifyPropertyChanged("NarudzbenicaLogoSirina")
        End Set
    End Property

    ''' <summary>
    ''' The bottom logo size defaults to 6 by 2 and is saved in ×10000 form.
    ''' </summary>
    Public Property NarudzbenicaLogoDoleSirina As Decimal
        Get
            Return _NarudzbenicaLogoDoleSirina
        End Get
        Set(ByVal value As Decimal)
            _NarudzbenicaLogoDoleSirina = value
            NotifyPropertyChanged("NarudzbenicaLogoDoleSirina")
        End Set
    End Property

    Public Property NarudzbenicaLogoDoleVisina As Decimal
        Get
            Return _NarudzbenicaLogoDoleVisina
        End Get
        Set(ByVal value As Decimal)
            _NarudzbenicaLogoDoleVisina = value
            NotifyPropertyChanged("NarudzbenicaLogoDoleVisina")
        End Set
    End Property

    ''' <summary>
    ''' Margin values are Decimals saved in ×10000 form and start at 0.
    ''' </summary>
    Public Property NarudzbenicaMargineDesno As Decimal
        Get
            Return _NarudzbenicaMargineDesno
        End Get
        Set(ByVal value As Decimal)
            _NarudzbenicaMargineDesno = value
            NotifyPropertyChanged("NarudzbenicaMargineDesno")
        End Set
    End Property
    Public Property NarudzbenicaMargineLijevo As Decimal
        Get
            Return _NarudzbenicaMargineLijevo
        End Get
        Set(ByVal value As Decimal)
            _NarudzbenicaMargineLijevo = value
            NotifyPropertyChanged("NarudzbenicaMargineLijevo")
        End Set
    End Property
    Public Property NarudzbenicaLogoVisina As Decimal
        Get
            Return _NarudzbenicaLogoVisina
        End Get
        Set(ByVal value As Decimal)
            _NarudzbenicaLogoVisina = value
            NotifyPropertyChanged("NarudzbenicaLogoVisina")
        End Set
    End Property

    ''' <summary>
    ''' Width multipliers start at 1. Per the comment on the field, that means unchanged.
    ''' </summary>
    Public Property NarudzbenicaGornjaSirina As Decimal
        Get
            Return _NarudzbenicaGornjaSirina
        End Get
        Set(ByVal value As Decimal)
            _NarudzbenicaGornjaSirina = value
            NotifyPropertyChanged("NarudzbenicaGornjaSirina")
        End Set
    End Property

    ''' <summary>
    ''' Item spacing starts at 0. Its setter, like the others, has no lower bound.
    ''' </summary>
    Public Property NarudzbenicaArtikliRazmak As Decimal
        Get
            Return _NarudzbenicaArtikliRazmak
        End Get
        Set(ByVal value As Decimal)
            _NarudzbenicaArtikliRazmak = value
            NotifyPropertyChanged("NarudzbenicaArtikliRazmak")
        End Set
    End Property

    Public Property NarudzbenicaVrhSirina As Decimal
        Get
            Return _NarudzbenicaVrhSirina
        End Get
        Set(ByVal value As Decimal)
            _NarudzbenicaVrhSirina = value
            NotifyPropertyChanged("NarudzbenicaVrhSirina")
        End Set
    End Property

    Public Property NarudzbenicaRuboviSirina As Decimal
        Get
            Return _NarudzbenicaRuboviSirina
        End Get
        Set(ByVal value As Decimal)
            _NarudzbenicaRuboviSirina = value
            NotifyPropertyChanged("NarudzbenicaRuboviSirina")
        End Set
    End Property

    Public Property NarudzbenicaDonjaSirina As Decimal
        Get
            Return _NarudzbenicaDonjaSirina
        End Get
        Set(ByVal value As Decimal)
            _NarudzbenicaDonjaSirina = value
            NotifyPropertyChanged("NarudzbenicaDonjaSirina")
        End Set
    End Property

    Public Property NarudzbenicaArtikliSirina As Decimal
        Get
            Return _NarudzbenicaArtikliSirina
        End Get
        Set(ByVal value As Decimal)
            _NarudzbenicaArtikliSirina = value
            NotifyPropertyChanged("NarudzbenicaArtikliSirina")
        End Set
    End Property

    ''' <summary>
    ''' Starts at 1, so the bank detail is printed in the header by default.
    ''' </summary>
    Public Property NarudzbenicaIspisBanka As Boolean
        Get
            If _NarudzbenicaIspisBanka = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _NarudzbenicaIspisBanka = 1
            Else
                _NarudzbenicaIspisBanka = 0
            End If
            NotifyPropertyChanged("NarudzbenicaIspisBanka")
        End Set
    End Property

    ''' <summary>
    ''' The border flags from here to NarudzbenicaGraniceGore all use the "= 1" test. They default
    ''' to 1, except NarudzbenicaGraniceRubovi.
    ''' </summary>
    Public Property NarudzbenicaGraniceArtikli As Boolean
        Get
            If _NarudzbenicaGraniceArtikli = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _NarudzbenicaGraniceArtikli = 1
            Else
                _NarudzbenicaGraniceArtikli = 0
            End If
            NotifyPropertyChanged("NarudzbenicaGraniceArtikli")
        End Set
    End Property

    Public Property NarudzbenicaGraniceDole As Boolean
        Get
            If _NarudzbenicaGraniceDole = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _NarudzbenicaGraniceDole = 1
            Else
                _NarudzbenicaGraniceDole = 0
            End If
            NotifyPropertyChanged("NarudzbenicaGraniceDole")
        End Set
    End Property

    ''' <summary>
    ''' Starts at 0, so the side borders are off on a new instance.
    ''' </summary>
    Public Property NarudzbenicaGraniceRubovi As Boolean
        Get
            If _NarudzbenicaGraniceRubovi = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _NarudzbenicaGraniceRubovi = 1
            Else
                _NarudzbenicaGraniceRubovi = 0
            End If
            NotifyPropertyChanged("NarudzbenicaGraniceRubovi")
        End Set
    End Property

    Public Property NarudzbenicaGraniceTop As Boolean
        Get
            If _NarudzbenicaGraniceTop = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _NarudzbenicaGraniceTop = 1
            Else
                _NarudzbenicaGraniceTop = 0
            End If
            NotifyPropertyChanged("NarudzbenicaGraniceTop")
        End Set
    End Property

    Public Property NarudzbenicaGraniceGore As Boolean
        Get
            If _NarudzbenicaGraniceGore = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _NarudzbenicaGraniceGore = 1
            Else
                _NarudzbenicaGraniceGore = 0
            End If
            NotifyPropertyChanged("NarudzbenicaGraniceGore")
        End Set
    End Property

    ''' <summary>
    ''' An Integer mode code with no range check, saved as its number.
    ''' </summary>
    Public Property NarudzbenicaZaglavljeLogo As Integer
        Get
            Return _NarudzbenicaZaglavljeLogo
        End Get
        Set(ByVal value As Integer)
            _NarudzbenicaZaglavljeLogo = value
            NotifyPropertyChanged("NarudzbenicaZaglavljeLogo")
        End Set
    End Property

    '1 Za Logo iz Podataka
    '0 Za Logo iz Datoteke
    Public Property NarudzbenicaFooterLogo As Integer
        Get
            Return _NarudzbenicaFooterLogo
        End Get
        Set(ByVal value As Integer)
            _NarudzbenicaFooterLogo = value
            NotifyPropertyChanged("NarudzbenicaFooterLogo")
        End Set
    End Property

    Public Property NarudzbenicaDoleAutoLogoSize As Boolean 'Umanjuje logo na dva reda
        Get
            ' Starts at 1, so bottom logo auto-size reads True by default. Any nonzero value reads
            ' True.
            If _NarudzbenicaDoleAutoLogoSize = 0 Then Return False
            Return True
        End Get
        Set(ByVal value As Boolean)
            If value Then
                _NarudzbenicaDoleAutoLogoSize = 1
            Else
                _NarudzbenicaDoleAutoLogoSize = 0
            End If
            NotifyPropertyChanged("NarudzbenicaDoleAutoLogoSize")
        End Set
    End Property

    ''' <summary>
    ''' Starts at 0. The height, position and auto-size settings below keep their values whatever
    ''' this flag's state.
    ''' </summary>
    Public Property NarudzbenicaArtikliSlika As Boolean
        Get
            If _NarudzbenicaArtikliSlika = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _NarudzbenicaArtikliSlika = 1
            Else
                _NarudzbenicaArtikliSlika = 0
            End If
            NotifyPropertyChanged("NarudzbenicaArtikliSlika")
        End Set
    End Property

    ''' <summary>
    ''' The default height 2 is saved as "20000".
    ''' </summary>
    Public Property NarudzbenicaArtikliSlikaVisina As Decimal
        Get
            Return _NarudzbenicaArtikliSlikaVisina
        End Get
        Set(ByVal value As Decimal)
            _NarudzbenicaArtikliSlikaVisina = value
            NotifyPropertyChanged("NarudzbenicaArtikliSlikaVisina")
        End Set
    End Property
    Public Property NarudzbenicaArtikliSlikaPozicija As Integer
        Get
            Return _NarudzbenicaArtikliSlikaPozicija
        End Get
        Set(ByVal value As Integer)
            _NarudzbenicaArtikliSlikaPozicija = value
            NotifyPropertyChanged("NarudzbenicaArtikliSlikaPozicija")
        End Set
    End Property

    ''' <summary>
    ''' Unlike the other auto-size settings, this one is exposed as Integer, not Boolean, so it is
    ''' saved as a plain number.
    ''' </summary>
    Public Property NarudzbenicaArtikliSlikaAutoSize As Integer
        Get
            Return _NarudzbenicaArtikliSlikaAutoSize
        End Get
        Set(ByVal value As Integer)
            _NarudzbenicaArtikliSlikaAutoSize = value
            NotifyPropertyChanged("NarudzbenicaArtikliSlikaAutoSize")
        End Set
    End Property

    ''' <summary>
    ''' The company-detail flags for the header use the "= 1" test. Zero means the detail is hidden.
    ''' </summary>
    Public Property NarudzbenicaIspisZiroTvrtka As Boolean
        Get
            If _NarudzbenicaIspisZiroTvrtka = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _NarudzbenicaIspisZiroTvrtka = 1
            Else
                _NarudzbenicaIspisZiroTvrtka = 0
            End If
            NotifyPropertyChanged("NarudzbenicaIspisZiroTvrtka")
        End Set
    End Property

    ''' <summary>
    ''' Fax, mobile, phone and e-mail in the header start at 0 (hidden).
    ''' </summary>
    Public Property NarudzbenicaIspisFax As Boolean
        Get
            If _NarudzbenicaIspisFax = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _NarudzbenicaIspisFax = 1
            Else
                _NarudzbenicaIspisFax = 0
            End If
            NotifyPropertyChanged("NarudzbenicaIspisFax")
        End Set
    End Property

    Public Property NarudzbenicaIspisMobitel As Boolean
        Get
            If _NarudzbenicaIspisMobitel = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _NarudzbenicaIspisMobitel = 1
            Else
                _NarudzbenicaIspisMobitel = 0
            End If
            NotifyPropertyChanged("NarudzbenicaIspisMobitel")
        End Set
    End Property

    Public Property NarudzbenicaIspisTelefon As Boolean
        Get
            If _NarudzbenicaIspisTelefon = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _NarudzbenicaIspisTelefon = 1
            Else
                _NarudzbenicaIspisTelefon = 0
            End If
            NotifyPropertyChanged("NarudzbenicaIspisTelefon")
        End Set
    End Property

    Public Property NarudzbenicaIspisMail As Boolean
        Get
            If _NarudzbenicaIspisMail = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _NarudzbenicaIspisMail = 1
            Else
                _NarudzbenicaIspisMail = 0
            End If
            NotifyPropertyChanged("NarudzbenicaIspisMail")
        End Set
    End Property

    ''' <summary>
    ''' Starts at 1, so the registry number is printed by default.
    ''' </summary>
    Public Property NarudzbenicaIspisMBTvrtke As Boolean
        Get
            If _NarudzbenicaIspisMBTvrtke = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _NarudzbenicaIspisMBTvrtke = 1
            Else
                _NarudzbenicaIspisMBTvrtke = 0
            End If
            NotifyPropertyChanged("NarudzbenicaIspisMBTvrtke")
        End Set
    End Property

    Public Property NarudzbenicaIspisSjedisteTvrtka As Boolean
        Get
            If _NarudzbenicaIspisSjedisteTvrtka = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _NarudzbenicaIspisSjedisteTvrtka = 1
            Else
                _NarudzbenicaIspisSjedisteTvrtka = 0
            End If
            NotifyPropertyChanged("NarudzbenicaIspisSjedisteTvrtka")
        End Set
    End Property
    Public Property NarudzbenicaIspisSjedisteDrzava As Boolean
        Get
            If _NarudzbenicaIspisSjedisteDrzava = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _NarudzbenicaIspisSjedisteDrzava = 1
            Else
                _NarudzbenicaIspisSjedisteDrzava = 0
            End If
            NotifyPropertyChanged("NarudzbenicaIspisSjedisteDrzava")
        End Set
    End Property

    Public Property NarudzbenicaIspisAdresaTvrtka As Boolean
        Get
            If _NarudzbenicaIspisAdresaTvrtka = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _NarudzbenicaIspisAdresaTvrtka = 1
            Else
                _NarudzbenicaIspisAdresaTvrtka = 0
            End If
            NotifyPropertyChanged("NarudzbenicaIspisAdresaTvrtka")
        End Set
    End Property

    Public Property NarudzbenicaIspisNazivTvrtka As Boolean
        Get
            If _NarudzbenicaIspisNazivTvrtka = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _NarudzbenicaIspisNazivTvrtka = 1
            Else
                _NarudzbenicaIspisNazivTvrtka = 0
            End If
            NotifyPropertyChanged("NarudzbenicaIspisNazivTvrtka")
        End Set
    End Property

    ''' <summary>
    ''' Starts at 0. Only the value 1 reads True.
    ''' </summary>
    Public Property NarudzbenicaIspisKontaktTvrtka As Boolean
        Get
            If _NarudzbenicaIspisKontaktTvrtka = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _NarudzbenicaIspisKontaktTvrtka = 1
            Else
                _NarudzbenicaIspisKontaktTvrtka = 0
            End If
            NotifyPropertyChanged("NarudzbenicaIspisKontaktTvrtka")
        End Set
    End Property

    ''' <summary>
    ''' Starts at 0, so top logo auto-size is off, while the bottom logo's auto-size is on by
    ''' default.
    ''' </summary>
    Public Property NarudzbenicaAutoLogoSize As Boolean 'Umanjuje logo na dva reda
        Get
            If _NarudzbenicaAutoLogoSize = 0 Then Return False
            Return True
        End Get
        Set(ByVal value As Boolean)
            If value Then
                _NarudzbenicaAutoLogoSize = 1
            Else
                _NarudzbenicaAutoLogoSize = 0
            End If
            NotifyPropertyChanged("NarudzbenicaAutoLogoSize")
        End Set
    End Property

    Public Property NarudzbenicaZaglavljeTekst As Integer
        Get
            Return _NarudzbenicaZaglavljeTekst
        End Get
        Set(ByVal value As Integer)
            _NarudzbenicaZaglavljeTekst = value
            NotifyPropertyChanged("NarudzbenicaZaglavljeTekst")
        End Set
    End Property

    Public Property NarudzbenicaLOGO As Boolean
        Get
            ' Uses the "= 0" test. The top logo is off by default because the field starts at 0.
            If _NarudzbenicaLOGO = 0 Then Return False
            Return True
        End Get
        Set(ByVal value As Boolean)
            If value Then
                _NarudzbenicaLOGO = 1
            Else
                _NarudzbenicaLOGO = 0
            End If
            NotifyPropertyChanged("NarudzbenicaLOGO")
        End Set
    End Property

    ''' <summary>
    ''' The bottom logo flag, also starting at 0 and also using the "= 0" test.
    ''' </summary>
    Public Property NarudzbenicaLOGO_DOLE As Boolean
        Get
            If _NarudzbenicaLOGO_DOLE = 0 Then Return False
            Return True
        End Get
        Set(ByVal value As Boolean)
            If value Then
                _NarudzbenicaLOGO_DOLE = 1
            Else
                _NarudzbenicaLOGO_DOLE = 0
            End If
            NotifyPropertyChanged("NarudzbenicaLOGO_DOLE")
        End Set
    End Property
    ''' <summary>
    ''' Counts the width units of the item table: a fixed 3.5 plus 1 for each optional column whose
    ''' flag is 1. With defaults (Rbr and Sifra on, the rest off), it returns 3.5 + 1 + 1 = 5.5.
    ''' </summary>
    Public Function NarudzbenicaBrojKolona() As Single
        Dim BrojKolona As Single = 3.5 'Kolicina Partner 3.5
        ' Reads the Byte fields directly instead of the Boolean properties. Only a stored 1
        ' counts, which matches the "= 1" getters of these flags.
        If _NarudzbenicaArtikliRbr = 1 Then
            BrojKolona = BrojKolona + 1
        End If
        If _NarudzbenicaArtikliSifra = 1 Then
            BrojKolona = BrojKolona + 1
        End If
        If _NarudzbenicaArtikliMjera = 1 Then
            BrojKolona = BrojKolona + 1
        End If
        If _NarudzbenicaArtikliKataloski = 1 Then
            BrojKolona = BrojKolona + 1
        End If
        If _NarudzbenicaArtikliNabavnaCijena = 1 Then
            BrojKolona = BrojKolona + 1
        End If
        If _NarudzbenicaArtikliIznos = 1 Then
            BrojKolona = BrojKolona + 1
        End If

        ' The result ranges from 3.5 with no optional columns to 9.5 with all six on.
        Return BrojKolona
    End Function

    ''' <summary>
    ''' Maps an option name from another document kind onto this class's property names, so a
    ''' template saved for a different document can still fill matching settings.
    ''' </summary>
    Private Function PrevediOpciju(ByVal name As String) As PropertyInfo
        Dim pOpcija As PropertyInfo = Nothing
        Try
            ' The order of replacements matters: "Racuni" is replaced before "Racun", so "RacuniX"
            ' becomes "NarudzbeniceX" and not "NarudzbenicaiX". For example,
            ' "PonudeIspisBrojKopija" becomes "NarudzbeniceIspisBrojKopija" and
            ' "FakturaArtikliSifra" becomes "NarudzbenicaArtikliSifra". String.Replace is
            ' case-sensitive, even under Option Compare Text.
            pOpcija = Me.GetType.GetProperty(name.Replace("Ponuda", "Narudzbenica").Replace("Racuni", "Narudzbenice").Replace("Racun", "Narudzbenica").Replace("Faktura", "Narudzbenica").Replace("Otpremnica", "Narudzbenica").Replace("Ponude", "Narudzbenice").Replace("Fakture", "Narudzbenice").Replace("Otpremnice", "Narudzbenice"))
        Catch ex As Exception
        End Try
        ' Returns Nothing when no property has the translated name or when lookup throws, and the
        ' caller then skips the attribute.
        Return pOpcija
    End Function


    ''' <summary>
    ''' Fills the properties from XML in the form written by XmlOpcije, one attribute per property
    ''' on the first element under the root. If UcitavamIzPredloska is True, keys that match no
    ''' property are passed through PrevediOpciju. It returns True when the document itself could be
    ''' read.
    ''' </summary>
    Public Function UcitajOpcije(ByVal strXml As String, ByVal UcitavamIzPredloska As Boolean) As Boolean
        Try
            Dim doc As New XmlDocument
            ' Malformed XML throws here and is caught by the outer handler. No property is touched
            ' and the result is False.
            doc.LoadXml(strXml)
            Dim nodeOpcije As XmlNode
            ' Detects a leading XML declaration by comparing its InnerText, case-insensitively
            ' because of Option Compare Text. For '<?xml version="1.0"
            ' standalone="yes"?><root><Opcije .../></root>', the options element is then the first
            ' child of the second node.
            If doc.ChildNodes(0).InnerText = "version=" & Chr(34) & "1.0" & Chr(34) & " standalone=" & Chr(34) & "yes" & Chr(34) Then
                nodeOpcije = doc.ChildNodes(1).ChildNodes(0)
            Else
                ' Without a declaration, which is the form XmlOpcije produces, the first node is
                ' the root and its first child is the Opcije element. An empty root throws when
                ' reading Attributes and ends in False.
                nodeOpcije = doc.ChildNodes(0).ChildNodes(0)
            End If


            ' Each attribute is handled in its own Try, so an unknown key or an unconvertible
            ' value skips only that setting and the rest still load.
            For Each attOpcije As XmlAttribute In nodeOpcije.Attributes
                Try

                    ' GetProperty matches the exact, case-sensitive property name. A key whose
                    ' case differs falls through to translation or is skipped.
                    Dim pOpcija As PropertyInfo = Me.GetType.GetProperty(attOpcije.Name)
                    ' Translation is attempted only for template loads and only when the direct
                    ' name failed. An exact match always takes priority.
                    If UcitavamIzPredloska AndAlso pOpcija Is Nothing Then
                        pOpcija = PrevediOpciju(attOpcije.Name)
                    End If

                    If pOpcija IsNot Nothing Then
                        ' Properties carrying any custom attribute, such as ImaPromijene, are
                        ' skipped, matching the same filter in XmlOpcije.
                        If Not pOpcija.GetCustomAttributes(False).Length <> 0 Then
                            ' Read-only properties are skipped, so computed values are never
                            ' assigned from XML.
                            If pOpcija.CanWrite = True Then
                                ' Dispatches on the property type's full name as text, so the
                                ' conversion used is chosen by the target property and not by the
                                ' attribute's content.
                                Select Case pOpcija.PropertyType.ToString
                                    Case "System.String" : pOpcija.SetValue(Me, attOpcije.Value, Nothing)
                                    ' Accepts the "True" and "False" strings that XmlOpcije
                                    ' writes. Assigning goes through the setter, which stores 1 or
                                    ' 0 and marks the template modified.
                                    Case "System.Boolean" : pOpcija.SetValue(Me, CType(attOpcije.Value, Boolean), Nothing)
                                    Case "System.Byte" : pOpcija.SetValue(Me, CType(attOpcije.Value, Byte), Nothing)
                                    Case "System.Int32" : pOpcija.SetValue(Me, CType(attOpcije.Value, Integer), Nothing)
                                    ' Reverses the ×10000 currency encoding, so "12500" becomes
                                    ' 1.25 and "5000" becomes 0.5. A non-integer string fails the
                                    ' Long conversion and is skipped.
                                    Case "System.Decimal" : pOpcija.SetValue(Me, Decimal.FromOACurrency(CType(attOpcije.Value, Long)), Nothing)
                                    Case "System.Drawing.Color"
                                        Dim s() As String = attOpcije.Value.Split(";".ToCharArray)
                                        ' Only the exact four-part form is applied. A malformed
                                        ' value such as "255;0;0" leaves the current colour in
                                        ' place.
                                        If s.Length = 4 Then
                                            Dim a, r, g, b As Integer
                                            a = CType(s(0), Integer)
                                            r = CType(s(1), Integer)
                                            g = CType(s(2), Integer)
                                            b = CType(s(3), Integer)
                                            ' Color.FromArgb throws for components outside 0 to
                                            ' 255. The per-attribute handler catches this, and the
                                            ' colour is left unchanged.
                                            pOpcija.SetValue(Me, Color.FromArgb(a, r, g, b), Nothing)
                                        End If
                                    Case "System.Drawing.Font"
                                        ' A Nothing result means decoding failed or was rejected
                                        ' by FontBinder, so the existing font stays.
                                        Dim f As Font = FontUcitajFont(attOpcije.Value.ToString)
                                        If f IsNot Nothing Then
                                            pOpcija.SetValue(Me, f, Nothing)
                                        End If
                                    Case "System.DateTime"
                                        Try
                                            ' Reverses the ToBinary encoding used by XmlOpcije.
                                            ' Failures are swallowed here so the outer loop
                                            ' continues.
                                            pOpcija.SetValue(Me, DateTime.FromBinary(CType(attOpcije.Value, Long)), Nothing)
                                        Catch ex As Exception
                                        End Try
                                    Case "Tipovi.Class1+PredlozakOrientation", "Tipovi.Class1+DocumentContentAlign"
                                        Try
                                            ' Enum-typed values travel as their Integer number and
                                            ' are assigned through an implicit conversion.
                                            Dim iI As Integer = attOpcije.Value
                                            pOpcija.SetValue(Me, iI, Nothing)
                                        Catch ex As Exception
                                        End Try
                                    ' Values of this list type are deliberately not restored from
                                    ' the attribute, so such a property keeps its current
                                    ' contents.
                                    Case "Baza.SortableBindingList`1[Baza.Kolona]"
                                    Case Else
                                        ' Other types receive the raw string. If the property type
                                        ' does not accept a String, SetValue throws and the
                                        ' per-attribute handler skips it.
                                        pOpcija.SetValue(Me, attOpcije.Value, Nothing)
                                End Select
                            End If
                        End If
                    End If
                Catch ex As Exception
                End Try
            Next

            ' Returned even if individual attributes were skipped, so True means the document was
            ' read, not that every setting loaded.
            UcitajOpcije = True

        Catch ex As Exception
            ' Reached only for document-level failures such as malformed XML or a missing options
            ' element.
            UcitajOpcije = False
        End Try

        ' Runs whether or not loading succeeded. If no PrimateljPDVID value was loaded, the
        ' company-wide setting is copied in through the setter, which also marks the template
        ' modified.
        If _PrimateljPDVID = -1 Then
            PrimateljPDVID = Baza.Module1.bOpcijeTvrtka.PartnerIspisPDV_ID
        End If

        ' Falls back to the main font by reference, so both properties share one Font object until
        ' one of them is set separately.
        If _NarudzbenicaFontVNaziv Is Nothing Then
            _NarudzbenicaFontVNaziv = _NarudzbenicaFontV
        End If

    End Function

    ''' <summary>
    ''' Walks every public property and assigns the value of any DefaultValueAttribute it carries.
    ''' The attribute's value must match the property type, because SetValue errors are not caught
    ''' here.
    ''' </summary>
    Public Function PropertySetDefault() As Boolean
        For Each pInf As PropertyInfo In Me.GetType.GetProperties
            Dim DefaultAttributes() As Object = pInf.GetCustomAttributes(False)
            If DefaultAttributes.Length > 0 Then
                For i As Integer = 0 To DefaultAttributes.Length - 1
                    If TypeOf DefaultAttributes(i) Is DefaultValueAttribute Then
                        pInf.SetValue(Me, CType(DefaultAttributes(i), DefaultValueAttribute).Value, Nothing)
                    End If
                Next
            End If
        Next
    End Function

    ''' <summary>
    ''' Serialises the settings into '&lt;root&gt;&lt;Opcije Name="value" .../&gt;&lt;/root&gt;'
    ''' with one attribute per public writable property that has no custom attribute. The result is
    ''' the string UcitajOpcije expects.
    ''' </summary>
    Public Function XmlOpcije() As String
        Dim Properties() As PropertyInfo = Me.GetType.GetProperties
        Dim Doc As New XmlDocument
        Doc.LoadXml("<root></root>")
        Dim root As XmlElement = Doc.DocumentElement
        Dim Opcije As XmlElement = Doc.CreateElement("Opcije")
        root.AppendChild(Opcije)
        Dim c As Color
        Dim attOpcija As XmlAttribute
        For Each pInf As PropertyInfo In Properties
            ' Uses the same filter as UcitajOpcije, writable and attribute-free, so every saved
            ' key is one that loading will try to restore.
            If Not pInf Is Nothing AndAlso pInf.CanWrite AndAlso Not pInf.GetCustomAttributes(False).Length <> 0 Then
                ' The attribute name is the property name, so a renamed property makes older saved
                ' templates silently skip that value.
                attOpcija = Doc.CreateAttribute(pInf.Name)
                Select Case pInf.PropertyType.ToString
                    Case "System.String", "System.Int32", "System.Integer", "System.Byte", "System.Boolean"
                        ' Booleans become "True" or "False", and Bytes and Integers become decimal
                        ' text. A String property holding Nothing throws here, because ToString is
                        ' called directly.
                        attOpcija.Value = pInf.GetValue(Me, Nothing).ToString
                    Case "System.Decimal"
                        ' Scales by 10000 into a Long, so 0.5 becomes "5000" and 12 becomes
                        ' "120000". A value outside the currency range throws an OverflowException
                        ' that is not caught here.
                        attOpcija.Value = Decimal.ToOACurrency(CType(pInf.GetValue(Me, Nothing), Decimal)).ToString
                    Case "System.Drawing.Color"
                        c = CType(pInf.GetValue(Me, Nothing), Color)
                        ' Black is written as "255;0;0;0" and WhiteSmoke as "255;245;245;245", the
                        ' format the loader splits on ";".
                        attOpcija.Value = c.A.ToString & ";" & c.R.ToString & ";" & c.G.ToString & ";" & c.B.ToString
                    Case "System.Drawing.Font"
                        ' A font that cannot be serialised, for example one that is Nothing,
                        ' yields String.Empty, and the attribute is still written.
                        attOpcija.Value = Me.FontDajFontString(CType(pInf.GetValue(Me, Nothing), Font))
                    Case "System.DateTime"
                        ' DateTime values use ToBinary, which keeps the kind, and are read back
                        ' with DateTime.FromBinary.
                        attOpcija.Value = CType(pInf.GetValue(Me, Nothing), Date).ToBinary.ToString
                    Case "Tipovi.Class1+PredlozakOrientation", "Tipovi.Class1+DocumentContentAlign"
                        Try
                            ' Enum values are converted to Integer and written as their number. If
                            ' the conversion fails, the attribute is appended with an empty value.
                            Dim iI As Integer = pInf.GetValue(Me, Nothing)
                            attOpcija.Value = iI
                        Catch ex As Exception
                        End Try
                    Case Else
                        attOpcija.Value = pInf.GetValue(Me, Nothing).ToString
                End Select


                ' Attributes are appended in the order GetProperties returns them. The loader does
                ' not depend on this order.
                Opcije.Attributes.Append(attOpcija)
            End If
        Next
        ' OuterXml carries no XML declaration, so UcitajOpcije takes its no-declaration branch for
        ' this output.
        XmlOpcije = Doc.OuterXml
        Doc = Nothing
    End Function

    ''' <summary>
    ''' Turns a Font into text by binary-serialising it into memory, base64-encoding the bytes and
    ''' passing the result through Baza.Module1.FormatXml. Any failure returns String.Empty.
    ''' </summary>
    Private Function FontDajFontString(ByVal m_font As Font) As String
        FontDajFontString = String.Empty
        Try
            Dim formatter As New BinaryFormatter
            Dim stream As New MemoryStream
            formatter.Serialize(stream, m_font)
            FontDajFontString = Baza.Module1.FormatXml(Convert.ToBase64String(stream.ToArray))
            stream.Close()
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds a Font from the base64 text produced by FontDajFontString. Bad base64, a rejected
    ''' type or a non-Font result all return Nothing, so the caller keeps the existing font.
    ''' </summary>
    Private Function FontUcitajFont(ByVal InnerText As String) As Font
        FontUcitajFont = Nothing
        Try
            Dim formatter As New BinaryFormatter
            ' The binder limits which types the formatter may create from the stream, so the data
            ' can yield only the types FontBinder lists.
            formatter.Binder = New FontBinder
            Dim imgData() As Byte = Convert.FromBase64String(InnerText)
            Dim stream As New MemoryStream(imgData)
            Dim obj As Object = formatter.Deserialize(stream)
            ' DirectCast throws if the stream held something other than a Font. The handler then
            ' leaves the result as Nothing.
            FontUcitajFont = DirectCast(obj, Font)

        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Dopusta samo tipove koji cine serijalizirani font.
    ''' </summary>
    Private Class FontBinder
        Inherits System.Runtime.Serialization.SerializationBinder

        ''' <summary>
        ''' Called by the formatter for each type named in the stream. The assembly name is ignored,
        ''' and the allowed names are resolved from the assembly that defines Font.
        ''' </summary>
        Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
            Select Case typeName
                Case "System.Drawing.Font", "System.Drawing.FontStyle", "System.Drawing.GraphicsUnit"
                    ' Passing True makes GetType throw instead of returning Nothing, so an allowed
                    ' name that cannot be resolved also aborts deserialisation.
                    Return GetType(Font).Assembly.GetType(typeName, True)
            End Select
            ' Any other type name aborts deserialisation. FontUcitajFont catches this and returns
            ' Nothing.
            Throw New System.Runtime.Serialization.SerializationException(typeName)
        End Function
    End Class

    ''' <summary>
    ''' Public, so callers can raise change notifications for computed properties as well. Every
    ''' call except one for ImaPromijene also marks the template modified.
    ''' </summary>
    Public Sub NotifyPropertyChanged(ByVal info As String)
        ' The event is raised before ImaPromijene is set, so handlers of this notification still
        ' see the previous modified state.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
        ' Under Option Compare Text this comparison ignores case, so "imapromijene" is also
        ' excluded. Because loading sets values through the setters, ImaPromijene is True after
        ' UcitajOpcije unless the caller resets it.
        If info <> "ImaPromijene" Then ImaPromijene = True
    End Sub

    ''' <summary>
    ''' Raised once per setter call and also for NotNarudzbenicaMargine whenever NarudzbenicaMargine
    ''' is set.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub New()
        ' Every construction assigns itself to bPredlozakNarudzbenica, replacing whatever instance
        ' that variable held before. The last one constructed is the one reachable through it.
        bPredlozakNarudzbenica = Me
    End Sub
End Class
