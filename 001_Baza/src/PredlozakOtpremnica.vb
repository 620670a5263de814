Option Compare Text

Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Xml

''' <summary>
''' Template options for delivery notes. Most flags are kept as 0/1 fields behind Boolean
''' properties, and are persisted by reflection as attributes named after the public properties.
''' Options from other document templates can be mapped onto these names when loading.
''' </summary>
Public Class PredlozakOtpremnica

    Inherits RedosljedIspisKolona

#Region "Nove globalne varijable"
    Dim _LogoPathString As String = String.Empty
    Dim _LogoDolePathString As String = String.Empty
    Dim _PecatPathString As String = String.Empty
    Dim _PotpisPathString As String = String.Empty

    Dim _OtpremniceTekstIznadDatuma As Byte
    Dim _OtpremniceTekstIznadDatumaTekst As String = "Mjesto i datum izrade"
    Dim _OtpremniceIspisBrojKopija As Int32 = 1
    Dim _OtpremniceIzradio As Byte = 0
    Dim _OtpremniceIzradioTekst As String = "Izradio : "
    Dim _OtpremnicaOIBPartnerLijevo As Byte = 1

    Dim _OtpremnicaHeaderIBAN As Byte = 0
    Dim _OtpremnicaFooterIBAN As Byte = 0


    Dim _OtpremnicaIspisSlovima As Byte = 1
    Dim _OtpremnicaDvostrukiIspis As Byte = 0
    Dim _OtpremnicaDvostrukiIspisCrta As Byte = 0
    Dim _OtpremnicaDvostrukiIspisHeader As Byte = 0
    Dim _OtpremnicaDvostrukiIspisFooter As Byte = 0
    Dim _OtpremnicaIspisDostavljac As Byte = 0
    Dim _OtpremnicaIspisDostavljacLinija As Byte = 0
    Dim _OtpremnicaIspisDostavljacBold As Byte = 0
    Dim _OtpremnicaIspisVozilo As Byte = 0
    Dim _OtpremnicaIspisVoziloLinija As Byte = 0
    Dim _OtpremnicaIspisVoziloBold As Byte = 0

    Dim _OtpremnicaRedosljedNazivSifra As Byte

    Dim _OtpremnicaMargine As Byte = 1
    Dim _OtpremnicaTekstPrijeArtikala As String = String.Empty
    Dim _OtpremnicaFooterMBS As Byte = 0
    Dim _OtpremnicaFooterOIB As Byte = 0
    Dim _OtpremnicaFooterTemeljniKapital As Byte = 0
    Dim _OtpremnicaFooterOdgovornaOsoba As Byte = 0
    Dim _OtpremnicaHeaderOIB As Byte = 0
    Dim _OtpremnicaArtikliDodatno As Byte = 0
    Dim _OtpremnicaArtikliDodatnoCrta As Byte
    ''' <summary>
    ''' After a save and load this colour comes back as an unnamed ARGB colour with the same values.
    ''' </summary>
    Dim _OtpremnicaArtikliDodatnoCrtaBoja As Color = Color.WhiteSmoke
    Dim _OtpremnicaArtikliDodatnoCrtaSirina As Decimal = 0.5

    Dim _OtpremnicaTesktIspredDatumaBool As Byte
    Dim _OtpremnicaTesktIspredDatuma As String = "Datum otpremnice : "
    Dim _OtpremnicaUkupnoBold As Byte = 1
    Dim _NaslovOtpremnicaMalo As String = String.Empty

    Dim _OtpremnicaPrimateljAlajn As Int32
    Dim _PrimateljAlajnDodatnoLijevoCM As Decimal
    Dim _PrimateljAlajnDodatnoDesnoCM As Decimal

    Dim _PrimateljAlajnDodatnoLijevo As Int32
    Dim _PrimateljAlajnDodatnoDesno As Int32
    Dim _OtpremnicaRazmakZaglavljePrimatelj As Decimal
    Dim _OtpremnicaRazmakNaslov As Decimal
    Dim _OtpremnicaRazmakNakonContent As Decimal
    Dim _OtpremnicaTXTDodatni As String = String.Empty
    Dim _OtpremnicaAutoLogoSize As Int32 = 0
    Dim _OtpremnicaZaglavljeTekst As Int32 = 0
    Dim _OtpremnicaIspisNazivTvrtka As Byte = 1
    Dim _OtpremnicaIspisAdresaTvrtka As Byte = 1
    Dim _OtpremnicaIspisSjedisteTvrtka As Byte = 1
    Dim _OtpremnicaIspisSjedisteDrzava As Byte = 1
    Dim _OtpremnicaIspisMBTvrtke As Byte = 1
    Dim _OtpremnicaIspisZiroTvrtka As Byte = 1
    Dim _OtpremnicaPartnerIspisKontakt As Byte = 0
    Dim _OtpremnicaPartnerIspisMail As Byte = 0
    Dim _OtpremnicaPartnerIspisTelefon As Byte = 0
    Dim _OtpremnicaIspisKontaktTvrtka As Byte = 0

    Dim _OtpremnicaIspisMail As Byte = 0
    Dim _OtpremnicaIspisTelefon As Byte = 0
    Dim _OtpremnicaIspisFax As Byte = 0
    Dim _OtpremnicaIspisMobitel As Byte = 0
    Dim _OtpremnicaZaglavljeLogo As Int32 = 0
    Dim _OtpremnicaGraniceGore As Byte = 1
    Dim _OtpremnicaGraniceTop As Byte = 1
    Dim _OtpremnicaGraniceRubovi As Byte = 0
    Dim _OtpremnicaGraniceDole As Byte = 1
    Dim _OtpremnicaGraniceArtikli As Byte = 1
    Dim _OtpremnicaIspisBanka As Byte = 1
    Dim _OtpremnicaDonjaSirina As Decimal = 1
    Dim _OtpremnicaGornjaSirina As Decimal = 1
    Dim _OtpremnicaArtikliRazmak As Decimal = 0
    Dim _OtpremnicaVrhSirina As Decimal = 1
    Dim _OtpremnicaArtikliSirina As Decimal = 1
    Dim _OtpremnicaRuboviSirina As Decimal = 1

    Dim _IspisOtpremnicaBojaVrh As Color = Color.Black
    Dim _OtpremnicaBojaGore As Color = Color.Black
    Dim _IspisOtpremnicaBojaArtikli As Color = Color.Black
    Dim _IspisOtpremnicaBojaDole As Color = Color.Black
    Dim _IspisOtpremnicaBojaRubovi As Color = Color.Black
    Dim _OtpremnicaArtikliSifra As Byte = 1
    Dim _OtpremnicaArtikliMjera As Byte = 1
    Dim _OtpremnicaArtikliKataloski As Byte = 0
    Dim _OtpremnicaArtikliRabatKN As Byte = 0
    Dim _OtpremnicaArtikliRabatPosto As Byte = 0
    Dim _OtpremnicaArtikliCijenaRabat As Byte = 0
    Dim _OtpremnicaArtikliPopust As Byte = 0
    Dim _OtpremnicaArtikliPopustPosto As Byte = 0
    Dim _OtpremnicaArtikliPoreznaStopa As Byte = 0
    Dim _OtpremnicaArtikliPorezIznos As Byte = 0
    Dim _OtpremnicaArtikliIznosPlusPorez As Byte = 0
    Dim _OtpremnicaPotpisDirektora As Byte = 1
    Dim _OtpremnicaArtikliSlika As Byte = 0
    Dim _OtpremnicaArtikliSlikaVisina As Decimal = 2
    Dim _OtpremicaArtikliSlikaAutoSize As Int32
    Dim _OtpremicaArtikliSlikaPozicija As Int32

    Dim _OtpremnicaFontV As Font = New Font("Tahoma", 10, FontStyle.Bold)
    ''' <summary>
    ''' Has no default. UcitajOpcije makes it share FontV when the XML does not supply it.
    ''' </summary>
    Dim _OtpremnicaFontVNaziv As Font
    Dim _OtpremnicaFontM As Font = New Font("Tahoma", 9, FontStyle.Regular)
    Dim _OtpremnicaFontF As Font = New Font("Tahoma", 8, FontStyle.Regular)
    Dim _OtpremnicaFontDodatno As Font = New Font("Tahoma", 8, FontStyle.Regular)
    Dim _OtpremnicaFontNaslov As Font = New Font("Tahoma", 9, FontStyle.Regular)
    Dim _OtpremnicaFontDodatnoBoja As Color = Color.DarkGray
    Dim _OtpremnicaBojaNaslov As Color = Color.Black
    Dim _OtpremnicaBojaContent As Color = Color.Black
    Dim _OtpremnicaBojaHeader As Color = Color.DarkGray
    Dim _OtpremnicaBojaFooter As Color = Color.DarkGray
    Dim _OtpremnicaLOGO As Byte = 0
    Dim _OtpremnicaLogoSirina As Decimal = 6
    Dim _OtpremnicaMargineLijevo As Decimal = 0
    Dim _OtpremnicaMargineDesno As Decimal = 0
    Dim _OtpremnicaLogoVisina As Decimal = 3
    Dim _OtpremnicaFooterLogo As Int32 = 0
    Dim _OtpremnicaArtikliSlikaPozicija As Int32
    Dim _OtpremnicaArtikliSlikaAutoSize As Int32
    Dim _OtpremnicaLOGO_DOLE As Byte = 0
    Dim _OtpremnicaLogoDoleSirina As Decimal = 6
    Dim _OtpremnicaLogoDoleVisina As Decimal = 2
    Dim _OtpremnicaDoleAutoLogoSize As Int32 = 1
    Dim _OtpremnicaFooterImeTvrtke As Int32 = 1
    Dim _OtpremnicaFooterAdresa As Int32 = 1
    Dim _OtpremnicaFooterSjediste As Int32 = 1
    Dim _OtpremnicaFooterTelefon As Int32 = 1
    Dim _OtpremnicaFooterMobitel As Int32 = 1
    Dim _OtpremnicaFooterEmail As Int32 = 1
    Dim _OtpremnicaFooterDrzava As Int32 = 1
    Dim _OtpremnicaFooterWeb As Int32 = 1
    Dim _OtpremnicaFooterFax As Int32 = 1
    Dim _OtpremnicaFooterZiro As Int32
    Dim _OtpremnicaFooterBanka As Int32
    Dim _OtpremnicaHeaderLinijaIspod As Byte = 1
    Dim _OtpremnicaHeaderLinijaIspodBoja As Color = Color.Black
    Dim _OtpremnicaHeaderLinijaIspodWidth As Int32 = 1
    Dim _OtpremnicaFooterLinijaIznad As Byte = 1
    Dim _OtpremnicaFooterLinijaIznadBoja As Color = Color.Black
    Dim _OtpremnicaFooterLinijaIznadWidth As Int32 = 1

    Dim _OtpremnicaRobuPreuzeo As Byte
    Dim _OtpremnicaDatumSatMinuta As Byte
    Dim _RedniBrojeviArtikliOtpremnica As Byte
    Dim _SjedisteDatumOtpremnica As Byte

    Dim _OtpremnicaFooterDodatniTekst As String = String.Empty
    Dim _OtpremnicaFooterDodatniRazmak As Decimal = 12
    Dim _OtpremnicaFooterAlign As Int32 = 1
    Dim _OtpremnicaFooterDodatniTekstAlign As Int32 = 1
    Dim _OtpremnicaPECAT As Byte = 0
    Dim _OtpremnicaPecatSirina As Decimal = 0
    Dim _OtpremnicaPecatVisina As Decimal = 0
    Dim _OtpremnicaAutoPecatSize As Int32 = 0
    Dim _OtpremnicaPecatPozicija As Int32 = 0

    Dim _DocumentOrientation As Int32
    Dim _KolicinaTekstAlajn As Int32 = 2
    ''' <summary>
    ''' -1 means "not yet loaded". UcitajOpcije relies on this marker, and the getter reads it as
    ''' False because it only treats 1 as True.
    ''' </summary>
    Dim _PrimateljPDVID As Int32 = -1
    Dim _NaslovDostavnica As String = String.Empty
    Dim _DostavnicaIspisSamoKolicina As Byte

    <DefaultValue(0)>
    Public Property DocumentOrientation As Int32
        Get
            Return _DocumentOrientation
        End Get
        Set(value As Int32)
            _DocumentOrientation = value
            NotifyPropertyChanged("DocumentOrientation")
        End Set
    End Property

    Public Property KolicinaTekstAlajn As Int32
        Get
            Return _KolicinaTekstAlajn
        End Get
        Set(value As Int32)
            _KolicinaTekstAlajn = value
            NotifyPropertyChanged("KolicinaTekstAlajn")
        End Set
    End Property

    Public Property LogoPathString As String
        Get
            Return _LogoPathString
        End Get
        Set(value As String)
            _LogoPathString = value
            NotifyPropertyChanged("LogoPathString")
        End Set
    End Property

    Public Property LogoDolePathString As String
        Get
            Return _LogoDolePathString
        End Get
        Set(value As String)
            _LogoDolePathString = value
            NotifyPropertyChanged("LogoDolePathString")
        End Set
    End Property


    Public Property PecatPathString As String
        Get
            Return _PecatPathString
        End Get
        Set(value As String)
            _PecatPathString = value
            NotifyPropertyChanged("PecatPathString")
        End Set
    End Property


    Public Property PotpisPathString As String
        Get
            Return _PotpisPathString
        End Get
        Set(value As String)
            _PotpisPathString = value
            NotifyPropertyChanged("PotpisPathString")
        End Set
    End Property

#End Region

    Public Shadows Property OtpremnicaRedosljedNazivSifra() As Byte
        Get
            Return _OtpremnicaRedosljedNazivSifra
        End Get
        Set(ByVal Value As Byte)
            _OtpremnicaRedosljedNazivSifra = Value
            NotifyPropertyChanged("OtpremnicaRedosljedNazivSifra")
        End Set
    End Property

    Public Shadows Property OtpremnicaMargine() As Boolean
        Get
            ' Any nonzero stored byte reads as True here. Many other flags in this class read True
            ' only for exactly 1.
            If _OtpremnicaMargine = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _OtpremnicaMargine = 1
            Else
                _OtpremnicaMargine = 0
            End If
            NotifyPropertyChanged("OtpremnicaMargine")
            ' The assigned value is ignored. The assignment only makes NotOtpremnicaMargine raise
            ' its own change notification when the margins flag flips.
            NotOtpremnicaMargine = True
        End Set
    End Property

    ''' <summary>
    ''' Derived from OtpremnicaMargine. The setter never stores anything, so loading this attribute
    ''' from XML has no effect.
    ''' </summary>
    Public Shadows Property NotOtpremnicaMargine As Boolean
        Get
            Return Not OtpremnicaMargine
        End Get
        Set(value As Boolean)
            NotifyPropertyChanged("NotOtpremnicaMargine")
        End Set
    End Property

    Public Shadows Property OtpremnicaFontNaslov As Font
        Get
            Return _OtpremnicaFontNaslov
        End Get
        Set(value As Font)
            _OtpremnicaFontNaslov = value
            NotifyPropertyChanged("OtpremnicaFontNaslov")
        End Set
    End Property

    Public Shadows Property OtpremnicaBojaNaslov As Color
        Get
            Return _OtpremnicaBojaNaslov
        End Get
        Set(value As Color)
            _OtpremnicaBojaNaslov = value
            NotifyPropertyChanged("OtpremnicaBojaNaslov")
        End Set
    End Property


    Public Shadows Property OtpremnicaHeaderLinijaIspodWidth As Int32
        Get
            Return _OtpremnicaHeaderLinijaIspodWidth
        End Get
        Set(ByVal Value As Int32)
            _OtpremnicaHeaderLinijaIspodWidth = Value
            NotifyPropertyChanged("OtpremnicaHeaderLinijaIspodWidth")
        End Set
    End Property

    Public Shadows Property OtpremnicaHeaderLinijaIspodBoja As Color
        Get
            Return _OtpremnicaHeaderLinijaIspodBoja
        End Get
        Set(ByVal Value As Color)
            _OtpremnicaHeaderLinijaIspodBoja = Value
            NotifyPropertyChanged("OtpremnicaHeaderLinijaIspodBoja")
        End Set
    End Property

    Public Shadows Property OtpremnicaHeaderLinijaIspod() As Boolean
        Get
            If _OtpremnicaHeaderLinijaIspod = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _OtpremnicaHeaderLinijaIspod = 1
            Else
                _OtpremnicaHeaderLinijaIspod = 0
            End If
            NotifyPropertyChanged("OtpremnicaHeaderLinijaIspod")
        End Set
    End Property

    Public Shadows Property OtpremnicaDatumSatMinuta() As Boolean
        Get
            If _OtpremnicaDatumSatMinuta = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _OtpremnicaDatumSatMinuta = 1
            Else
                _OtpremnicaDatumSatMinuta = 0
            End If
            NotifyPropertyChanged("OtpremnicaDatumSatMinuta")
        End Set
    End Property

    Public Shadows Property SjedisteDatumOtpremnica() As Boolean
        Get
            If _SjedisteDatumOtpremnica = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _SjedisteDatumOtpremnica = 1
            Else
                _SjedisteDatumOtpremnica = 0
            End If
            NotifyPropertyChanged("SjedisteDatumOtpremnica")
        End Set
    End Property

    Public Shadows Property OtpremnicaPrimateljAlajn() As Int32
        Get
            Return _OtpremnicaPrimateljAlajn
        End Get
        Set(ByVal Value As Int32)
            _OtpremnicaPrimateljAlajn = Value
            NotifyPropertyChanged("OtpremnicaPrimateljAlajn")
        End Set
    End Property

    Public Shadows Property PrimateljAlajnDodatnoDesnoCM() As Decimal
        Get
            Return _PrimateljAlajnDodatnoDesnoCM
        End Get
        Set(ByVal Value As Decimal)
            _PrimateljAlajnDodatnoDesnoCM = Value
            NotifyPropertyChanged("PrimateljAlajnDodatnoDesnoCM")
        End Set
    End Property

    Public Shadows Property PrimateljAlajnDodatnoLijevoCM() As Decimal
        Get
            Return _PrimateljAlajnDodatnoLijevoCM
        End Get
        Set(ByVal Value As Decimal)
            _PrimateljAlajnDodatnoLijevoCM = Value
            NotifyPropertyChanged("PrimateljAlajnDodatnoLijevoCM")
        End Set
    End Property

    Public Shadows Property PrimateljAlajnDodatnoDesno() As Boolean
        Get
            If _PrimateljAlajnDodatnoDesno = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _PrimateljAlajnDodatnoDesno = 1
            Else
                _PrimateljAlajnDodatnoDesno = 0
            End If
            NotifyPropertyChanged("PrimateljAlajnDodatnoDesno")
        End Set
    End Property

    Public Shadows Property PrimateljAlajnDodatnoLijevo() As Boolean
        Get
            If _PrimateljAlajnDodatnoLijevo = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _PrimateljAlajnDodatnoLijevo = 1
            Else
                _PrimateljAlajnDodatnoLijevo = 0
            End If
            NotifyPropertyChanged("PrimateljAlajnDodatnoLijevo")
        End Set

    End Property

    Public Shadows Property PrimateljPDVID() As Boolean
        Get
            If _PrimateljPDVID = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _PrimateljPDVID = 1 Else _PrimateljPDVID = 0
            NotifyPropertyChanged("PrimateljPDVID")
        End Set
    End Property

    Public Shadows Property OtpremnicaFooterZiro() As Boolean
        Get
            If _OtpremnicaFooterZiro = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _OtpremnicaFooterZiro = 1
            Else
                _OtpremnicaFooterZiro = 0
            End If
            NotifyPropertyChanged("OtpremnicaFooterZiro")
        End Set
    End Property

    Public Shadows Property OtpremnicaFooterBanka() As Boolean
        Get
            If _OtpremnicaFooterBanka = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _OtpremnicaFooterBanka = 1
            Else
                _OtpremnicaFooterBanka = 0
            End If
            NotifyPropertyChanged("OtpremnicaFooterBanka")
        End Set
    End Property

    Public Shadows Property OtpremnicaRazmakZaglavljePrimatelj As Decimal
        Get
            Return _OtpremnicaRazmakZaglavljePrimatelj
        End Get
        Set(ByVal Value As Decimal)
            _OtpremnicaRazmakZaglavljePrimatelj = Value
            NotifyPropertyChanged("OtpremnicaRazmakZaglavljePrimatelj")
        End Set
    End Property

    Public Shadows Property OtpremnicaRazmakNaslov As Decimal
        Get
            Return _OtpremnicaRazmakNaslov
        End Get
        Set(ByVal Value As Decimal)
            _OtpremnicaRazmakNaslov = Value
            NotifyPropertyChanged("OtpremnicaRazmakNaslov")
        End Set
    End Property

    Public Shadows Property OtpremnicaRazmakNakonContent As Decimal
        Get
            Return _OtpremnicaRazmakNakonContent
        End Get
        Set(ByVal Value As Decimal)
            _OtpremnicaRazmakNakonContent = Value
            NotifyPropertyChanged("OtpremnicaRazmakNakonContent")
        End Set
    End Property

    Public Shadows Property NaslovOtpremnicaMalo As String
        Get
            Return _NaslovOtpremnicaMalo
        End Get
        Set(ByVal Value As String)
            _NaslovOtpremnicaMalo = Value
            NotifyPropertyChanged("NaslovOtpremnicaMalo")
        End Set
    End Property


    Public Shadows Property OtpremnicaFooterFax() As Boolean
        Get
            If _OtpremnicaFooterFax = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _OtpremnicaFooterFax = 1
            Else
                _OtpremnicaFooterFax = 0
            End If
            NotifyPropertyChanged("OtpremnicaFooterFax")
        End Set
    End Property

    Public Shadows Property OtpremnicaBojaContent As Color
        Get
            Return _OtpremnicaBojaContent
        End Get
        Set(ByVal Value As Color)
            _OtpremnicaBojaContent = Value
            NotifyPropertyChanged("OtpremnicaBojaContent")
        End Set
    End Property

    Public Shadows Property OtpremnicaFooterWeb() As Boolean
        Get
            If _OtpremnicaFooterWeb = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _OtpremnicaFooterWeb = 1
            Else
                _OtpremnicaFooterWeb = 0
            End If
            NotifyPropertyChanged("OtpremnicaFooterWeb")
        End Set
    End Property

    Public Shadows Property OtpremnicaFooterEmail() As Boolean
        Get
            If _OtpremnicaFooterEmail = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _OtpremnicaFooterEmail = 1
            Else
                _OtpremnicaFooterEmail = 0
            End If
            NotifyPropertyChanged("OtpremnicaFooterEmail")
        End Set
    End Property

    Public Shadows Property OtpremnicaFooterDrzava() As Boolean
        Get
            If _OtpremnicaFooterDrzava = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _OtpremnicaFooterDrzava = 1
            Else
                _OtpremnicaFooterDrzava = 0
            End If
            NotifyPropertyChanged("OtpremnicaFooterDrzava")
        End Set
    End Property

    Public Shadows Property OtpremnicaFooterMobitel() As Boolean
        Get
            If _OtpremnicaFooterMobitel = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _OtpremnicaFooterMobitel = 1
            Else
                _OtpremnicaFooterMobitel = 0
            End If
            NotifyPropertyChanged("OtpremnicaFooterMobitel")
        End Set
    End Property

    Public Shadows Property OtpremnicaFooterTelefon() As Boolean
        Get
            If _OtpremnicaFooterTelefon = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _OtpremnicaFooterTelefon = 1
            Else
                _OtpremnicaFooterTelefon = 0
            End If
            NotifyPropertyChanged("OtpremnicaFooterTelefon")
        End Set
    End Property

    Public Shadows Property OtpremnicaFooterSjediste() As Boolean
        Get
            If _OtpremnicaFooterSjediste = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _OtpremnicaFooterSjediste = 1
            Else
                _OtpremnicaFooterSjediste = 0
            End If
            NotifyPropertyChanged("OtpremnicaFooterSjediste")
        End Set
    End Property

    Public Shadows Property OtpremnicaFooterLinijaIznadWidth As Int32
        Get
            Return _OtpremnicaFooterLinijaIznadWidth
        End Get
        Set(ByVal Value As Int32)
            _OtpremnicaFooterLinijaIznadWidth = Value
            NotifyPropertyChanged("OtpremnicaFooterLinijaIznadWidth")
        End Set
    End Property

    Public Shadows Property OtpremnicaFooterLinijaIznadBoja As Color
        Get
            Return _OtpremnicaFooterLinijaIznadBoja
        End Get
        Set(ByVal Value As Color)
            _OtpremnicaFooterLinijaIznadBoja = Value
            NotifyPropertyChanged("OtpremnicaFooterLinijaIznadBoja")
        End Set
    End Property

    Public Shadows Property OtpremnicaFooterLinijaIznad() As Boolean
        Get
            If _OtpremnicaFooterLinijaIznad = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _OtpremnicaFooterLinijaIznad = 1
            Else
                _OtpremnicaFooterLinijaIznad = 0
            End If
            NotifyPropertyChanged("OtpremnicaFooterLinijaIznad")
        End Set
    End Property

    Public Shadows Property OtpremnicaFooterAdresa() As Boolean
        Get
            If _OtpremnicaFooterAdresa = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _OtpremnicaFooterAdresa = 1
            Else
                _OtpremnicaFooterAdresa = 0
            End If
            NotifyPropertyChanged("OtpremnicaFooterAdresa")
        End Set
    End Property

    Public Shadows Property OtpremnicaFooterImeTvrtke() As Boolean
        Get
            If _OtpremnicaFooterImeTvrtke = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _OtpremnicaFooterImeTvrtke = 1
            Else
                _OtpremnicaFooterImeTvrtke = 0
            End If
            NotifyPropertyChanged("OtpremnicaFooterImeTvrtke")
        End Set
    End Property

    Public Shadows Property OtpremnicaBojaFooter As Color
        Get
            Return _OtpremnicaBojaFooter
        End Get
        Set(ByVal Value As Color)
            _OtpremnicaBojaFooter = Value
            NotifyPropertyChanged("OtpremnicaBojaFooter")
        End Set
    End Property

    Public Shadows Property OtpremnicaBojaHeader As Color
        Get
            Return _OtpremnicaBojaHeader
        End Get
        Set(ByVal Value As Color)
            _OtpremnicaBojaHeader = Value
            NotifyPropertyChanged("OtpremnicaBojaHeader")
        End Set
    End Property

    Public Shadows Property OtpremnicaFontF As Font
        Get
            Return _OtpremnicaFontF
        End Get
        Set(ByVal Value As Font)
            _OtpremnicaFontF = Value
            NotifyPropertyChanged("OtpremnicaFontF")
        End Set
    End Property

    Public Shadows Property OtpremnicaFontM As Font
        Get
            Return _OtpremnicaFontM
        End Get
        Set(ByVal Value As Font)
            _OtpremnicaFontM = Value
            NotifyPropertyChanged("OtpremnicaFontM")
        End Set
    End Property

    Public Shadows Property OtpremnicaFontV As Font
        Get
            Return _OtpremnicaFontV
        End Get
        Set(ByVal Value As Font)
            _OtpremnicaFontV = Value
            NotifyPropertyChanged("OtpremnicaFontV")
        End Set
    End Property

    Public Shadows Property OtpremnicaFontVNaziv As Font
        Get
            Return _OtpremnicaFontVNaziv
        End Get
        Set(ByVal Value As Font)
            _OtpremnicaFontVNaziv = Value
            NotifyPropertyChanged("OtpremnicaFontVNaziv")
        End Set
    End Property

    Public Shadows Property OtpremniceIspisBrojKopija As Int32
        Get
            Return _OtpremniceIspisBrojKopija
        End Get
        Set(ByVal Value As Int32)
            _OtpremniceIspisBrojKopija = Value
            NotifyPropertyChanged("OtpremniceIspisBrojKopija")
        End Set
    End Property

    Public Shadows Property OtpremnicaOIBPartnerLijevo() As Boolean
        Get
            If _OtpremnicaOIBPartnerLijevo = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _OtpremnicaOIBPartnerLijevo = 1
            Else
                _OtpremnicaOIBPartnerLijevo = 0
            End If
            NotifyPropertyChanged("OtpremnicaOIBPartnerLijevo")
        End Set
    End Property

    Public Shadows Property OtpremniceTekstIznadDatuma() As Boolean
        Get
            If _OtpremniceTekstIznadDatuma = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _OtpremniceTekstIznadDatuma = 1
            Else
                _OtpremniceTekstIznadDatuma = 0
            End If
            NotifyPropertyChanged("OtpremniceTekstIznadDatuma")
        End Set
    End Property

    Public Shadows Property OtpremniceTekstIznadDatumaTekst As String
        Get
            Return _OtpremniceTekstIznadDatumaTekst
        End Get
        Set(ByVal Value As String)
            _OtpremniceTekstIznadDatumaTekst = Value
            NotifyPropertyChanged("OtpremniceTekstIznadDatumaTekst")
        End Set
    End Property

    Public Shadows Property OtpremniceIzradio() As Boolean
        Get
            If _OtpremniceIzradio = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _OtpremniceIzradio = 1
            Else
                _OtpremniceIzradio = 0
            End If
            NotifyPropertyChanged("OtpremniceIzradio")
        End Set
    End Property

    Public Shadows Property OtpremniceIzradioTekst As String
        Get
            Return _OtpremniceIzradioTekst
        End Get
        Set(ByVal Value As String)
            _OtpremniceIzradioTekst = Value
            NotifyPropertyChanged("OtpremniceIzradioTekst")
        End Set
    End Property


    Public Shadows Property OtpremnicaHeaderIBAN() As Boolean
        Get
            If _OtpremnicaHeaderIBAN = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _OtpremnicaHeaderIBAN = 1 Else _OtpremnicaHeaderIBAN = 0
            NotifyPropertyChanged("OtpremnicaHeaderIBAN")
        End Set
    End Property


    Public Shadows Property OtpremnicaFooterIBAN() As Boolean
        Get
            If _OtpremnicaFooterIBAN = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _OtpremnicaFooterIBAN = 1
            Else
                _OtpremnicaFooterIBAN = 0
            End If
            NotifyPropertyChanged("OtpremnicaFooterIBAN")
        End Set
    End Property

    ''' <summary>
    ''' Private, and carries an attribute, so reflection in XmlOpcije and UcitajOpcije never reaches
    ''' it. Its backing field is read directly by OtpremnicaBrojKolona and InitRedosljedKolona.
    ''' </summary>
    <Category("Opcija")>
    Private Shadows Property RedniBrojeviArtikliOtpremnica() As Boolean
        Get
            If _RedniBrojeviArtikliOtpremnica = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _RedniBrojeviArtikliOtpremnica = 1
            Else
                _RedniBrojeviArtikliOtpremnica = 0
            End If
            NotifyPropertyChanged("RedniBrojeviArtikliOtpremnica")
        End Set
    End Property

    Public Shadows Property OtpremnicaPotpisDirektora() As Boolean
        Get
            If _OtpremnicaPotpisDirektora = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _OtpremnicaPotpisDirektora = 1 Else _OtpremnicaPotpisDirektora = 0
            NotifyPropertyChanged("OtpremnicaPotpisDirektora")
        End Set
    End Property

    Public Shadows Property OtpremnicaUkupnoBold As Boolean
        Get
            If _OtpremnicaUkupnoBold = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _OtpremnicaUkupnoBold = 1 Else _OtpremnicaUkupnoBold = 0
            NotifyPropertyChanged("OtpremnicaUkupnoBold")
        End Set
    End Property

    Public Shadows Property OtpremnicaRobuPreuzeo() As Boolean
        Get
            If _OtpremnicaRobuPreuzeo = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _OtpremnicaRobuPreuzeo = 1 Else _OtpremnicaRobuPreuzeo = 0
            NotifyPropertyChanged("OtpremnicaRobuPreuzeo")
        End Set
    End Property

    Public Shadows Property OtpremnicaFooterTemeljniKapital As Boolean
        Get
            If _OtpremnicaFooterTemeljniKapital = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _OtpremnicaFooterTemeljniKapital = 1
            Else
                _OtpremnicaFooterTemeljniKapital = 0
            End If
            NotifyPropertyChanged("OtpremnicaFooterTemeljniKapital")
        End Set
    End Property

    Public Shadows Property OtpremnicaFooterOdgovornaOsoba As Boolean
        Get
            If _OtpremnicaFooterOdgovornaOsoba = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _OtpremnicaFooterOdgovornaOsoba = 1
            Else
                _OtpremnicaFooterOdgovornaOsoba = 0
            End If
            NotifyPropertyChanged("OtpremnicaFooterOdgovornaOsoba")
        End Set
    End Property


    Public Shadows Property OtpremnicaHeaderOIB() As Boolean
        Get
            If _OtpremnicaHeaderOIB = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _OtpremnicaHeaderOIB = 1 Else _OtpremnicaHeaderOIB = 0
            NotifyPropertyChanged("OtpremnicaHeaderOIB")
        End Set
    End Property

    Public Shadows Property OtpremnicaFooterOIB() As Boolean
        Get
            If _OtpremnicaFooterOIB = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _OtpremnicaFooterOIB = 1 Else _OtpremnicaFooterOIB = 0
            NotifyPropertyChanged("OtpremnicaFooterOIB")
        End Set
    End Property


    Public Shadows Property OtpremnicaIspisVozilo As Boolean
        Get
            If _OtpremnicaIspisVozilo = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _OtpremnicaIspisVozilo = 1 Else _OtpremnicaIspisVozilo = 0
            NotifyPropertyChanged("OtpremnicaIspisVozilo")
        End Set
    End Property

    Public Shadows Property OtpremnicaIspisVoziloBold As Boolean
        Get
            If _OtpremnicaIspisVoziloBold = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _OtpremnicaIspisVoziloBold = 1 Else _OtpremnicaIspisVoziloBold = 0
            NotifyPropertyChanged("OtpremnicaIspisVoziloBold")
        End Set
    End Property

    Public Shadows Property OtpremnicaIspisVoziloLinija As Boolean
        Get
            If _OtpremnicaIspisVoziloLinija = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _OtpremnicaIspisVoziloLinija = 1 Else _OtpremnicaIspisVoziloLinija = 0
            NotifyPropertyChanged("OtpremnicaIspisVoziloLinija")
        End Set
    End Property


    Public Shadows Property OtpremnicaDvostrukiIspis() As Boolean
        Get
            If _OtpremnicaDvostrukiIspis = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _OtpremnicaDvostrukiIspis = 1 Else _OtpremnicaDvostrukiIspis = 0
            NotifyPropertyChanged("OtpremnicaDvostrukiIspis")
        End Set
    End Property

    Public Shadows Property OtpremnicaDvostrukiIspisCrta() As Boolean
        Get
            If _OtpremnicaDvostrukiIspisCrta = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _OtpremnicaDvostrukiIspisCrta = 1 Else _OtpremnicaDvostrukiIspisCrta = 0
            NotifyPropertyChanged("OtpremnicaDvostrukiIspisCrta")
        End Set
    End Property

    Public Shadows Property OtpremnicaDvostrukiIspisFooter() As Boolean
        Get
            If _OtpremnicaDvostrukiIspisFooter = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _OtpremnicaDvostrukiIspisFooter = 1 Else _OtpremnicaDvostrukiIspisFooter = 0
            NotifyPropertyChanged("OtpremnicaDvostrukiIspisFooter")
        End Set
    End Property

    Public Shadows Property OtpremnicaDvostrukiIspisHeader() As Boolean
        Get
            If _OtpremnicaDvostrukiIspisHeader = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _OtpremnicaDvostrukiIspisHeader = 1 Else _OtpremnicaDvostrukiIspisHeader = 0
            NotifyPropertyChanged("OtpremnicaDvostrukiIspisHeader")
        End Set
    End Property

    Public Shadows Property OtpremnicaIspisSlovima() As Boolean
        Get
            If _OtpremnicaIspisSlovima = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _OtpremnicaIspisSlovima = 1 Else _OtpremnicaIspisSlovima = 0
            NotifyPropertyChanged("OtpremnicaIspisSlovima")
        End Set
    End Property

    Public Shadows Property OtpremnicaIspisDostavljac() As Boolean
        Get
            If _OtpremnicaIspisDostavljac = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _OtpremnicaIspisDostavljac = 1 Else _OtpremnicaIspisDostavljac = 0
            NotifyPropertyChanged("OtpremnicaIspisDostavljac")
        End Set
    End Property

    Public Shadows Property OtpremnicaIspisDostavljacBold() As Boolean
        Get
            If _OtpremnicaIspisDostavljacBold = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _OtpremnicaIspisDostavljacBold = 1 Else _OtpremnicaIspisDostavljacBold = 0
            NotifyPropertyChanged("OtpremnicaIspisDostavljacBold")
        End Set
    End Property

    Public Shadows Property OtpremnicaIspisDostavljacLinija() As Boolean
        Get
            If _OtpremnicaIspisDostavljacLinija = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _OtpremnicaIspisDostavljacLinija = 1 Else _OtpremnicaIspisDostavljacLinija = 0
            NotifyPropertyChanged("OtpremnicaIspisDostavljacLinija")
        End Set
    End Property

    Public Shadows Property OtpremnicaFooterMBS() As Boolean
        Get
            If _OtpremnicaFooterMBS = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _OtpremnicaFooterMBS = 1 Else _OtpremnicaFooterMBS = 0
            NotifyPropertyChanged("OtpremnicaFooterMBS")
        End Set
    End Property

    Public Shadows Property OtpremnicaArtikliDodatno() As Boolean
        Get
            If _OtpremnicaArtikliDodatno = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _OtpremnicaArtikliDodatno = 1 Else _OtpremnicaArtikliDodatno = 0
            NotifyPropertyChanged("OtpremnicaArtikliDodatno")
        End Set
    End Property

    Public Shadows Property OtpremnicaTekstPrijeArtikala() As String
        Get
            Return _OtpremnicaTekstPrijeArtikala
        End Get
        Set(ByVal Value As String)
            _OtpremnicaTekstPrijeArtikala = Value
            NotifyPropertyChanged("OtpremnicaTekstPrijeArtikala")
        End Set
    End Property

    Public Shadows Property OtpremnicaTesktIspredDatumaBool() As Boolean
        Get
            ' Any value above zero counts as True. The setter stores only 0 or 1.
            Return _OtpremnicaTesktIspredDatumaBool > 0
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _OtpremnicaTesktIspredDatumaBool = 1 Else _OtpremnicaTesktIspredDatumaBool = 0
            NotifyPropertyChanged("OtpremnicaTesktIspredDatumaBool")
        End Set
    End Property


    Public Shadows Property OtpremnicaTesktIspredDatuma() As String
        Get
            Return _OtpremnicaTesktIspredDatuma
        End Get
        Set(ByVal Value As String)
            _OtpremnicaTesktIspredDatuma = Value
            NotifyPropertyChanged("OtpremnicaTesktIspredDatuma")
        End Set
    End Property


    Public Shadows Property OtpremnicaArtikliDodatnoCrta() As Boolean
        Get
            If _OtpremnicaArtikliDodatnoCrta = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _OtpremnicaArtikliDodatnoCrta = 1 Else _OtpremnicaArtikliDodatnoCrta = 0
            NotifyPropertyChanged("OtpremnicaArtikliDodatnoCrta")
        End Set
    End Property

    Public Shadows Property OtpremnicaFooterAlajn() As Int32
        Get
            Return _OtpremnicaFooterAlign
        End Get
        Set(ByVal Value As Int32)
            _OtpremnicaFooterAlign = Value
            NotifyPropertyChanged("OtpremnicaFooterAlajn")
        End Set
    End Property


    Public Shadows Property OtpremnicaFooterDodatniRazmak() As Decimal
        Get
            Return _OtpremnicaFooterDodatniRazmak
        End Get
        Set(ByVal value As Decimal)
            _OtpremnicaFooterDodatniRazmak = value
            NotifyPropertyChanged("OtpremnicaFooterDodatniRazmak")
        End Set
    End Property

    Public Shadows Property OtpremnicaFooterDodatniTekst() As String
        Get
            Return _OtpremnicaFooterDodatniTekst
        End Get
        Set(ByVal Value As String)
            _OtpremnicaFooterDodatniTekst = Value
            NotifyPropertyChanged("OtpremnicaFooterDodatniTekst")
        End Set
    End Property

    Public Shadows Property OtpremnicaFooterDodatniTekstAlajn() As Int32
        Get
            Return _OtpremnicaFooterDodatniTekstAlign
        End Get
        Set(ByVal Value As Int32)
            _OtpremnicaFooterDodatniTekstAlign = Value
            NotifyPropertyChanged("OtpremnicaFooterDodatniTekstAlajn")
        End Set
    End Property

    ''' <summary>
    ''' Like the other private Category("Opcija") flags, this one is outside the XML save and load.
    ''' It feeds the column count and the default column visibility.
    ''' </summary>
    <Category("Opcija")>
    Private Shadows Property OtpremnicaArtikliCijenaRabat() As Boolean
        Get
            If _OtpremnicaArtikliCijenaRabat = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _OtpremnicaArtikliCijenaRabat = 1
            Else
                _OtpremnicaArtikliCijenaRabat = 0
            End If
            NotifyPropertyChanged("OtpremnicaArtikliCijenaRabat")
        End Set
    End Property

    <Category("Opcija")>
    Private Shadows Property OtpremnicaArtikliRabatPosto() As Boolean
        Get
            If _OtpremnicaArtikliRabatPosto = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _OtpremnicaArtikliRabatPosto = 1
            Else
                _OtpremnicaArtikliRabatPosto = 0
            End If
            NotifyPropertyChanged("OtpremnicaArtikliRabatPosto")
        End Set
    End Property

    <Category("Opcija")>
    Private Shadows Property OtpremnicaArtikliRabatKN() As Boolean
        Get
            If _OtpremnicaArtikliRabatKN = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _OtpremnicaArtikliRabatKN = 1
            Else
                _OtpremnicaArtikliRabatKN = 0
            End If
            NotifyPropertyChanged("OtpremnicaArtikliRabatKN")
        End Set
    End Property

    <Category("Opcija")>
    Private Shadows Property OtpremnicaArtikliPopust() As Boolean
        Get
            If _OtpremnicaArtikliPopust = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _OtpremnicaArtikliPopust = 1
            Else
                _OtpremnicaArtikliPopust = 0
            End If
            NotifyPropertyChanged("OtpremnicaArtikliPopust")
        End Set
    End Property

    <Category("Opcija")>
    Private Shadows Property OtpremnicaArtikliPopustPosto() As Boolean
        Get
            If _OtpremnicaArtikliPopustPosto = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _OtpremnicaArtikliPopustPosto = 1
            Else
                _OtpremnicaArtikliPopustPosto = 0
            End If
            NotifyPropertyChanged("OtpremnicaArtikliPopustPosto")
        End Set
    End Property

    <Category("Opcija")>
    Private Shadows Property OtpremnicaArtikliPoreznaStopa() As Boolean
        Get
            If _OtpremnicaArtikliPoreznaStopa = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _OtpremnicaArtikliPoreznaStopa = 1
            Else
                _OtpremnicaArtikliPoreznaStopa = 0
            End If
            NotifyPropertyChanged("OtpremnicaArtikliPoreznaStopa")
        End Set
    End Property

    <Category("Opcija")>
    Private Shadows Property OtpremnicaArtikliPorezIznos() As Boolean
        Get
            If _OtpremnicaArtikliPorezIznos = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _OtpremnicaArtikliPorezIznos = 1
            Else
                _OtpremnicaArtikliPorezIznos = 0
            End If
            NotifyPropertyChanged("OtpremnicaArtikliPorezIznos")
        End Set
    End Property

    <Category("Opcija")>
    Private Shadows Property OtpremnicaArtikliIznosPlusPorez() As Boolean
        Get
            If _OtpremnicaArtikliIznosPlusPorez = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _OtpremnicaArtikliIznosPlusPorez = 1
            Else
                _OtpremnicaArtikliIznosPlusPorez = 0
            End If
            NotifyPropertyChanged("OtpremnicaArtikliIznosPlusPorez")
        End Set
    End Property


    Public Shadows Property OtpremnicaArtikliSlika() As Boolean
        Get
            If _OtpremnicaArtikliSlika = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _OtpremnicaArtikliSlika = 1
            Else
                _OtpremnicaArtikliSlika = 0
            End If
            NotifyPropertyChanged("OtpremnicaArtikliSlika")
        End Set
    End Property


    Public Shadows Property OtpremnicaArtikliSlikaVisina As Decimal
        Get
            Return _OtpremnicaArtikliSlikaVisina
        End Get
        Set(ByVal value As Decimal)
            _OtpremnicaArtikliSlikaVisina = value
            NotifyPropertyChanged("OtpremnicaArtikliSlikaVisina")
        End Set
    End Property


    <Category("Opcija")>
    Private Shadows Property OtpremnicaArtikliMjera() As Boolean
        Get
            If _OtpremnicaArtikliMjera = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _OtpremnicaArtikliMjera = 1
            Else
                _OtpremnicaArtikliMjera = 0
            End If
            NotifyPropertyChanged("OtpremnicaArtikliMjera")
        End Set
    End Property

    <Category("Opcija")>
    Private Shadows Property OtpremnicaArtikliKataloski() As Boolean
        Get
            If _OtpremnicaArtikliKataloski = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _OtpremnicaArtikliKataloski = 1
            Else
                _OtpremnicaArtikliKataloski = 0
            End If
            NotifyPropertyChanged("OtpremnicaArtikliKataloski")
        End Set
    End Property

    <Category("Opcija")>
    Private Shadows Property OtpremnicaArtikliSifra() As Boolean
        Get
            If _OtpremnicaArtikliSifra = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _OtpremnicaArtikliSifra = 1
            Else
                _OtpremnicaArtikliSifra = 0
            End If
            NotifyPropertyChanged("OtpremnicaArtikliSifra")
        End Set
    End Property

    Public Shadows Property OtpremnicaBojaGore As Color
        Get
            Return _OtpremnicaBojaGore
        End Get
        Set(ByVal Value As Color)
            _OtpremnicaBojaGore = Value
            NotifyPropertyChanged("OtpremnicaBojaGore")
        End Set
    End Property

    Public Shadows Property IspisOtpremnicaBojaVrh As Color
        Get
            Return _IspisOtpremnicaBojaVrh
        End Get
        Set(ByVal Value As Color)
            _IspisOtpremnicaBojaVrh = Value
            NotifyPropertyChanged("IspisOtpremnicaBojaVrh")
        End Set
    End Property

    Public Shadows Property OtpremnicaArtikliDodatnoCrtaBoja As Color
        Get
            Return _OtpremnicaArtikliDodatnoCrtaBoja
        End Get
        Set(ByVal Value As Color)
            _OtpremnicaArtikliDodatnoCrtaBoja = Value
            NotifyPropertyChanged("OtpremnicaArtikliDodatnoCrtaBoja")
        End Set
    End Property


    Public Shadows Property OtpremnicaRuboviSirina As Decimal
        Get
            Return _OtpremnicaRuboviSirina
        End Get
        Set(ByVal Value As Decimal)
            _OtpremnicaRuboviSirina = Value
            NotifyPropertyChanged("OtpremnicaRuboviSirina")
        End Set
    End Property

    Public Shadows Property OtpremnicaMargineDesno As Decimal
        Get
            Return _OtpremnicaMargineDesno
        End Get
        Set(ByVal Value As Decimal)
            _OtpremnicaMargineDesno = Value
            NotifyPropertyChanged("OtpremnicaMargineDesno")
        End Set
    End Property

    Public Shadows Property OtpremnicaMargineLijevo As Decimal
        Get
            Return _OtpremnicaMargineLijevo
        End Get
        Set(ByVal Value As Decimal)
            _OtpremnicaMargineLijevo = Value
            NotifyPropertyChanged("OtpremnicaMargineLijevo")
        End Set
    End Property

    Public Shadows Property OtpremnicaLogoSirina As Decimal
        Get
            Return _OtpremnicaLogoSirina
        End Get
        Set(ByVal Value As Decimal)
            _OtpremnicaLogoSirina = Value
            NotifyPropertyChanged("OtpremnicaLogoSirina")
        End Set
    End Property

    Public Shadows Property OtpremnicaLogoVisina As Decimal
        Get
            Return _OtpremnicaLogoVisina
        End Get
        Set(ByVal Value As Decimal)
            _OtpremnicaLogoVisina = Value
            NotifyPropertyChanged("OtpremnicaLogoVisina")
        End Set
    End Property

    Public Shadows Property OtpremnicaLogoDoleSirina As Decimal
        Get
            Return _OtpremnicaLogoDoleSirina
        End Get
        Set(ByVal Value As Decimal)
            _OtpremnicaLogoDoleSirina = Value
            NotifyPropertyChanged("OtpremnicaLogoDoleSirina")
        End Set
    End Property

    Public Shadows Property OtpremnicaLogoDoleVisina As Decimal
        Get
            Return _OtpremnicaLogoDoleVisina
        End Get
        Set(ByVal Value As Decimal)
            _OtpremnicaLogoDoleVisina = Value
            NotifyPropertyChanged("OtpremnicaLogoDoleVisina")
        End Set
    End Property

    Public Shadows Property OtpremnicaArtikliSirina As Decimal
        Get
            Return _OtpremnicaArtikliSirina
        End Get
        Set(ByVal Value As Decimal)
            _OtpremnicaArtikliSirina = Value
            NotifyPropertyChanged("OtpremnicaArtikliSirina")
        End Set
    End Property

    Public Shadows Property OtpremnicaVrhSirina As Decimal
        Get
            Return _OtpremnicaVrhSirina
        End Get
        Set(ByVal Value As Decimal)
            _OtpremnicaVrhSirina = Value
            NotifyPropertyChanged("OtpremnicaVrhSirina")
        End Set
    End Property

    Public Shadows Property OtpremnicaArtikliRazmak As Decimal
        Get
            Return _OtpremnicaArtikliRazmak
        End Get
        Set(ByVal Value As Decimal)
            _OtpremnicaArtikliRazmak = Value
            NotifyPropertyChanged("OtpremnicaArtikliRazmak")
        End Set
    End Property

    Public Shadows Property OtpremnicaGornjaSirina As Decimal
        Get
            Return _OtpremnicaGornjaSirina
        End Get
        Set(ByVal Value As Decimal)
            _OtpremnicaGornjaSirina = Value
            NotifyPropertyChanged("OtpremnicaGornjaSirina")
        End Set
    End Property

    Public Shadows Property IspisOtpremnicaBojaRubovi As Color
        Get
            Return _IspisOtpremnicaBojaRubovi
        End Get
        Set(ByVal Value As Color)
            _IspisOtpremnicaBojaRubovi = Value
            NotifyPropertyChanged("IspisOtpremnicaBojaRubovi")
        End Set
    End Property

    Public Shadows Property IspisOtpremnicaBojaDole As Color
        Get
            Return _IspisOtpremnicaBojaDole
        End Get
        Set(ByVal Value As Color)
            _IspisOtpremnicaBojaDole = Value
            NotifyPropertyChanged("IspisOtpremnicaBojaDole")
        End Set
    End Property

    Public Shadows Property IspisOtpremnicaBojaArtikli As Color
        Get
            Return _IspisOtpremnicaBojaArtikli
        End Get
        Set(ByVal Value As Color)
            _IspisOtpremnicaBojaArtikli = Value
            NotifyPropertyChanged("IspisOtpremnicaBojaArtikli")
        End Set
    End Property

    Public Shadows Property OtpremnicaDonjaSirina As Decimal
        Get
            Return _OtpremnicaDonjaSirina
        End Get
        Set(ByVal Value As Decimal)
            _OtpremnicaDonjaSirina = Value
            NotifyPropertyChanged("OtpremnicaDonjaSirina")
        End Set
    End Property

    Public Shadows Property OtpremnicaIspisBanka() As Boolean
        Get
            If _OtpremnicaIspisBanka = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _OtpremnicaIspisBanka = 1
            Else
                _OtpremnicaIspisBanka = 0
            End If
            NotifyPropertyChanged("OtpremnicaIspisBanka")
        End Set
    End Property

    Public Shadows Property OtpremnicaGraniceArtikli() As Boolean
        Get
            If _OtpremnicaGraniceArtikli = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _OtpremnicaGraniceArtikli = 1
            Else
                _OtpremnicaGraniceArtikli = 0
            End If
            NotifyPropertyChanged("OtpremnicaGraniceArtikli")
        End Set
    End Property

    Public Shadows Property OtpremnicaGraniceDole() As Boolean
        Get
            If _OtpremnicaGraniceDole = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _OtpremnicaGraniceDole = 1
            Else
                _OtpremnicaGraniceDole = 0
            End If
            NotifyPropertyChanged("OtpremnicaGraniceDole")
        End Set
    End Property

    Public Shadows Property OtpremnicaGraniceRubovi() As Boolean
        Get
            If _OtpremnicaGraniceRubovi = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _OtpremnicaGraniceRubovi = 1 Else _OtpremnicaGraniceRubovi = 0
            NotifyPropertyChanged("OtpremnicaGraniceRubovi")
        End Set
    End Property

    Public Shadows Property OtpremnicaGraniceTop() As Boolean
        Get
            If _OtpremnicaGraniceTop = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _OtpremnicaGraniceTop = 1 Else _OtpremnicaGraniceTop = 0
            NotifyPropertyChanged("OtpremnicaGraniceTop")
        End Set
    End Property

    Public Shadows Property OtpremnicaGraniceGore() As Boolean
        Get
            If _OtpremnicaGraniceGore = 1 Then Return True Else Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _OtpremnicaGraniceGore = 1 Else _OtpremnicaGraniceGore = 0
            NotifyPropertyChanged("OtpremnicaGraniceGore")
        End Set
    End Property

    Public Shadows Property OtpremnicaZaglavljeLogo As Int32
        Get
            Return _OtpremnicaZaglavljeLogo
        End Get
        Set(ByVal Value As Int32)
            _OtpremnicaZaglavljeLogo = Value
            NotifyPropertyChanged("OtpremnicaZaglavljeLogo")
        End Set
    End Property

    Public Shadows Property OtpremnicaFooterLogo As Int32
        Get
            Return _OtpremnicaFooterLogo
        End Get
        Set(ByVal Value As Int32)
            _OtpremnicaFooterLogo = Value
            NotifyPropertyChanged("OtpremnicaFooterLogo")
        End Set
    End Property

    Public Shadows Property OtpremnicaDoleAutoLogoSize As Boolean
        Get
            If _OtpremnicaDoleAutoLogoSize = 0 Then Return False Else Return True
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _OtpremnicaDoleAutoLogoSize = 1 Else _OtpremnicaDoleAutoLogoSize = 0
            NotifyPropertyChanged("OtpremnicaDoleAutoLogoSize")
        End Set
    End Property

    Public Shadows Property OtpremnicaArtikliSlikaPozicija As Int32
        Get
            Return _OtpremnicaArtikliSlikaPozicija
        End Get
        Set(ByVal Value As Int32)
            _OtpremnicaArtikliSlikaPozicija = Value
            NotifyPropertyChanged("OtpremnicaArtikliSlikaPozicija")
        End Set
    End Property

    Public Shadows Property OtpremnicaArtikliSlikaAutoSize As Int32
        Get
            Return _OtpremnicaArtikliSlikaAutoSize
        End Get
        Set(ByVal Value As Int32)
            _OtpremnicaArtikliSlikaAutoSize = Value
            NotifyPropertyChanged("OtpremnicaArtikliSlikaAutoSize")
        End Set
    End Property


    Public Shadows Property OtpremnicaIspisZiroTvrtka As Boolean
        Get
            If _OtpremnicaIspisZiroTvrtka = 1 Then Return True Else Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _OtpremnicaIspisZiroTvrtka = 1 Else _OtpremnicaIspisZiroTvrtka = 0
            NotifyPropertyChanged("OtpremnicaIspisZiroTvrtka")
        End Set
    End Property


    Public Shadows Property OtpremnicaPartnerIspisTelefon As Boolean
        Get
            If _OtpremnicaPartnerIspisTelefon = 1 Then Return True Else Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _OtpremnicaPartnerIspisTelefon = 1 Else _OtpremnicaPartnerIspisTelefon = 0
            NotifyPropertyChanged("OtpremnicaPartnerIspisTelefon")
        End Set
    End Property

    Public Shadows Property OtpremnicaPartnerIspisMail As Boolean
        Get
            If _OtpremnicaPartnerIspisMail = 1 Then Return True Else Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _OtpremnicaPartnerIspisMail = 1 Else _OtpremnicaPartnerIspisMail = 0
            NotifyPropertyChanged("OtpremnicaPartnerIspisMail")
        End Set
    End Property

    Public Shadows Property OtpremnicaPartnerIspisKontakt As Boolean
        Get
            If _OtpremnicaPartnerIspisKontakt = 1 Then Return True Else Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _OtpremnicaPartnerIspisKontakt = 1 Else _OtpremnicaPartnerIspisKontakt = 0
            NotifyPropertyChanged("OtpremnicaPartnerIspisKontakt")
        End Set
    End Property

    Public Shadows Property OtpremnicaIspisMBTvrtke As Boolean
        Get
            If _OtpremnicaIspisMBTvrtke = 1 Then Return True Else Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _OtpremnicaIspisMBTvrtke = 1 Else _OtpremnicaIspisMBTvrtke = 0
            NotifyPropertyChanged("OtpremnicaIspisMBTvrtke")
        End Set
    End Property

    Public Shadows Property OtpremnicaIspisKontaktTvrtka As Boolean
        Get
            If _OtpremnicaIspisKontaktTvrtka = 1 Then Return True Else Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _OtpremnicaIspisKontaktTvrtka = 1 Else _OtpremnicaIspisKontaktTvrtka = 0
            NotifyPropertyChanged("OtpremnicaIspisKontaktTvrtka")
        End Set
    End Property

    Public Shadows Property OtpremnicaIspisSjedisteTvrtka As Boolean
        Get
            If _OtpremnicaIspisSjedisteTvrtka = 1 Then Return True Else Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _OtpremnicaIspisSjedisteTvrtka = 1 Else _OtpremnicaIspisSjedisteTvrtka = 0
            NotifyPropertyChanged("OtpremnicaIspisSjedisteTvrtka")
        End Set
    End Property

    Public Shadows Property OtpremnicaIspisSjedisteDrzava As Boolean
        Get
            If _OtpremnicaIspisSjedisteDrzava = 1 Then Return True Else Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _OtpremnicaIspisSjedisteDrzava = 1 Else _OtpremnicaIspisSjedisteDrzava = 0
            NotifyPropertyChanged("OtpremnicaIspisSjedisteDrzava")
        End Set
    End Property

    Public Shadows Property OtpremnicaIspisAdresaTvrtka As Boolean
        Get
            If _OtpremnicaIspisAdresaTvrtka = 1 Then Return True Else Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _OtpremnicaIspisAdresaTvrtka = 1 Else _OtpremnicaIspisAdresaTvrtka = 0
            NotifyPropertyChanged("OtpremnicaIspisAdresaTvrtka")
        End Set
    End Property

    Public Shadows Property OtpremnicaIspisNazivTvrtka As Boolean
        Get
            If _OtpremnicaIspisNazivTvrtka = 1 Then Return True Else Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _OtpremnicaIspisNazivTvrtka = 1 Else _OtpremnicaIspisNazivTvrtka = 0
            NotifyPropertyChanged("OtpremnicaIspisNazivTvrtka")
        End Set
    End Property

    Public Shadows Property OtpremnicaIspisFax As Boolean
        Get
            If _OtpremnicaIspisFax = 1 Then Return True Else Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _OtpremnicaIspisFax = 1 Else _OtpremnicaIspisFax = 0
            NotifyPropertyChanged("OtpremnicaIspisFax")
        End Set
    End Property


    Public Shadows Property OtpremnicaIspisTelefon As Boolean
        Get
            If _OtpremnicaIspisTelefon = 1 Then Return True Else Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _OtpremnicaIspisTelefon = 1 Else _OtpremnicaIspisTelefon = 0
            NotifyPropertyChanged("OtpremnicaIspisTelefon")
        End Set
    End Property


    Public Shadows Property OtpremnicaIspisMail As Boolean
        Get
            If _OtpremnicaIspisMail = 1 Then Return True Else Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _OtpremnicaIspisMail = 1 Else _OtpremnicaIspisMail = 0
            NotifyPropertyChanged("OtpremnicaIspisMail")
        End Set
    End Property


    Public Shadows Property OtpremnicaIspisMobitel As Boolean
        Get
            If _OtpremnicaIspisMobitel = 1 Then Return True Else Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _OtpremnicaIspisMobitel = 1 Else _OtpremnicaIspisMobitel = 0
            NotifyPropertyChanged("OtpremnicaIspisMobitel")
        End Set
    End Property


    Public Shadows Property OtpremnicaAutoLogoSize As Boolean
        Get
            If _OtpremnicaAutoLogoSize = 0 Then Return False Else Return True
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _OtpremnicaAutoLogoSize = 1 Else _OtpremnicaAutoLogoSize = 0
            NotifyPropertyChanged("OtpremnicaAutoLogoSize")
        End Set
    End Property


    Public Shadows Property OtpremnicaZaglavljeTekst As Int32
        Get
            Return _OtpremnicaZaglavljeTekst
        End Get
        Set(ByVal value As Int32)
            _OtpremnicaZaglavljeTekst = value
            NotifyPropertyChanged("OtpremnicaZaglavljeTekst")
        End Set
    End Property


    Public Shadows Property OtpremnicaTXTDodatni As String
        Get
            Return _OtpremnicaTXTDodatni
        End Get
        Set(ByVal value As String)
            _OtpremnicaTXTDodatni = value
            NotifyPropertyChanged("OtpremnicaTXTDodatni")
        End Set
    End Property


#Region "Get Broj stupaca"


    ''' <summary>
    ''' Counts the visible service columns that share width: Naziv, Dodatno1 to Dodatno6, OpisKvar,
    ''' Komentar and Grupa. The maximum, reached with the defaults, is 10. Rbr, Mjera and Kolicina
    ''' are not counted.
    ''' </summary>
    Public Function ServisBrojIstihKolona() As Single
        Dim _StupciBroj As Single = 0
        If _ServisNaziv = 1 Then
            _StupciBroj = _StupciBroj + 1
        End If
        If _ServisDodatno1 = 1 Then
            _StupciBroj = _StupciBroj + 1
        End If
        If _ServisDodatno2 = 1 Then
            _StupciBroj = _StupciBroj + 1
        End If
        If _ServisDodatno3 = 1 Then
            _StupciBroj = _StupciBroj + 1
        End If
        If _ServisDodatno4 = 1 Then
            _StupciBroj = _StupciBroj + 1
        End If
        If _ServisDodatno5 = 1 Then
            _StupciBroj = _StupciBroj + 1
        End If
        If _ServisDodatno6 = 1 Then
            _StupciBroj = _StupciBroj + 1
        End If
        If _ServisOpisKvar = 1 Then
            _StupciBroj = _StupciBroj + 1
        End If
        If _ServisKomentar = 1 Then
            _StupciBroj = _StupciBroj + 1
        End If
        If _ServisGrupa = 1 Then
            _StupciBroj = _StupciBroj + 1
        End If
        Return _StupciBroj
    End Function


    ''' <summary>
    ''' Counts item-table columns for CellWidth. The full layout starts at 6 and adds one for each
    ''' enabled optional column. The quantity-only layout starts at 3.5 and counts only Mjera, Sifra
    ''' and Kataloski, so with the defaults it gives 5.5. The result is never zero, so the division
    ''' in InitRedosljedKolona is always defined.
    ''' </summary>
    Private Function OtpremnicaBrojKolona() As Single
        Dim BrojStupaca As Single
        If _DostavnicaIspisSamoKolicina = 0 Then
            BrojStupaca = 6
            If _OtpremnicaArtikliCijenaRabat = 1 Then BrojStupaca = BrojStupaca + 1
            If _OtpremnicaArtikliMjera = 1 Then BrojStupaca = BrojStupaca + 1
            If _OtpremnicaArtikliKataloski = 1 Then BrojStupaca = BrojStupaca + 1
            If _OtpremnicaArtikliRabatKN = 1 Then BrojStupaca = BrojStupaca + 1
            If _OtpremnicaArtikliRabatPosto = 1 Then BrojStupaca = BrojStupaca + 1
            If _OtpremnicaArtikliPopust = 1 Then BrojStupaca = BrojStupaca + 1
            If _OtpremnicaArtikliPopustPosto = 1 Then BrojStupaca = BrojStupaca + 1
            If _OtpremnicaArtikliPoreznaStopa = 1 Then BrojStupaca = BrojStupaca + 1
            If _OtpremnicaArtikliSifra = 1 Then BrojStupaca = BrojStupaca + 1
            If _OtpremnicaArtikliPorezIznos = 1 Then BrojStupaca = BrojStupaca + 1
            If _OtpremnicaArtikliIznosPlusPorez = 1 Then BrojStupaca = BrojStupaca + 1
        Else
            BrojStupaca = 3.5
            If _OtpremnicaArtikliMjera = 1 Then BrojStupaca = BrojStupaca + 1
            If _OtpremnicaArtikliSifra = 1 Then BrojStupaca = BrojStupaca + 1
            If _OtpremnicaArtikliKataloski = 1 Then BrojStupaca = BrojStupaca + 1
        End If
        Return BrojStupaca
    End Function

#End Region


    Public Shadows Property OtpremnicaLOGO As Boolean
        Get
            If _OtpremnicaLOGO = 0 Then Return False Else Return True
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _OtpremnicaLOGO = 1 Else _OtpremnicaLOGO = 0
            NotifyPropertyChanged("OtpremnicaLOGO")
        End Set
    End Property

    Public Shadows Property OtpremnicaLOGO_DOLE As Boolean
        Get
            If _OtpremnicaLOGO_DOLE = 0 Then Return False Else Return True
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _OtpremnicaLOGO_DOLE = 1 Else _OtpremnicaLOGO_DOLE = 0
            NotifyPropertyChanged("OtpremnicaLOGO_DOLE")
        End Set
    End Property

    Public Shadows Property OtpremnicaFontDodatno As Font
        Get
            Return _OtpremnicaFontDodatno
        End Get
        Set(ByVal Value As Font)
            _OtpremnicaFontDodatno = Value
            NotifyPropertyChanged("OtpremnicaFontDodatno")
        End Set
    End Property

    Public Shadows Property OtpremnicaFontDodatnoBoja As Color
        Get
            Return _OtpremnicaFontDodatnoBoja
        End Get
        Set(ByVal Value As Color)
            _OtpremnicaFontDodatnoBoja = Value
            NotifyPropertyChanged("OtpremnicaFontDodatnoBoja")
        End Set
    End Property

    Public Shadows Property OtpremnicaArtikliDodatnoCrtaSirina As Decimal
        Get
            Return _OtpremnicaArtikliDodatnoCrtaSirina
        End Get
        Set(ByVal value As Decimal)
            _OtpremnicaArtikliDodatnoCrtaSirina = value
            NotifyPropertyChanged("OtpremnicaArtikliDodatnoCrtaSirina")
        End Set
    End Property


    Public Shadows Property NaslovDostavnica As String
        Get
            Return _NaslovDostavnica
        End Get
        Set(value As String)
            _NaslovDostavnica = value
            NotifyPropertyChanged("NaslovDostavnica")
        End Set
    End Property

    ''' <summary>
    ''' Private, and carries an attribute, so XmlOpcije does not save it. When True it switches the
    ''' column count to the quantity-only layout and hides the price columns.
    ''' </summary>
    <Category("Opcija")>
    Private Shadows Property DostavnicaIspisSamoKolicina As Boolean
        Get
            If _DostavnicaIspisSamoKolicina = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            If value = True Then
                _DostavnicaIspisSamoKolicina = 1
            Else
                _DostavnicaIspisSamoKolicina = 0
            End If
            NotifyPropertyChanged("DostavnicaIspisSamoKolicina")
        End Set
    End Property

    Public Shadows Property OtpremnicaPECAT As Boolean
        Get
            If _OtpremnicaPECAT = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _OtpremnicaPECAT = 1
            Else
                _OtpremnicaPECAT = 0
            End If
            NotifyPropertyChanged("OtpremnicaPECAT")
        End Set
    End Property

    Public Shadows Property OtpremnicaPecatPozicija As Int32
        Get
            Return _OtpremnicaPecatPozicija
        End Get
        Set(ByVal Value As Int32)
            _OtpremnicaPecatPozicija = Value
            NotifyPropertyChanged("OtpremnicaPecatPozicija")
        End Set
    End Property

    Public Shadows Property OtpremnicaPecatSirina As Decimal
        Get
            Return _OtpremnicaPecatSirina
        End Get
        Set(ByVal Value As Decimal)
            _OtpremnicaPecatSirina = Value
            NotifyPropertyChanged("OtpremnicaPecatSirina")
        End Set
    End Property

    Public Shadows Property OtpremnicaPecatVisina As Decimal
        Get
            Return _OtpremnicaPecatVisina
        End Get
        Set(ByVal Value As Decimal)
            _OtpremnicaPecatVisina = Value
            NotifyPropertyChanged("OtpremnicaPecatVisina")
        End Set
    End Property
    Public Shadows Property OtpremnicaAutoPecatSize As Boolean
        Get
            If _OtpremnicaAutoPecatSize = 0 Then Return False Else Return True
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _OtpremnicaAutoPecatSize = 1 Else _OtpremnicaAutoPecatSize = 0
            NotifyPropertyChanged("OtpremnicaAutoPecatSize")
        End Set
    End Property

    Private _ServisPrimkaNaslov As String = String.Empty
    Public Shadows Property ServisPrimkaNaslov As String
        Get
            Return _ServisPrimkaNaslov
        End Get
        Set(ByVal value As String)
            _ServisPrimkaNaslov = value
            NotifyPropertyChanged("ServisPrimkaNaslov")
        End Set
    End Property
    Private _ServisPrimkaNaslovBroj As Int32 = 1
    Public Shadows Property ServisPrimkaNaslovBroj As Boolean
        Get
            If _ServisPrimkaNaslovBroj = 0 Then Return False Else Return True
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _ServisPrimkaNaslovBroj = 1 Else _ServisPrimkaNaslovBroj = 0
            NotifyPropertyChanged("ServisPrimkaNaslovBroj")
        End Set
    End Property
    Private _ServisNalogNaslov As String = String.Empty
    Public Shadows Property ServisNalogNaslov As String
        Get
            Return _ServisNalogNaslov
        End Get
        Set(ByVal value As String)
            _ServisNalogNaslov = value
            NotifyPropertyChanged("ServisNalogNaslov")
        End Set
    End Property
    Private _ServisNalogNaslovBroj As Int32 = 1
    Public Shadows Property ServisNalogNaslovBroj As Boolean
        Get
            If _ServisNalogNaslovBroj = 0 Then Return False Else Return True
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _ServisNalogNaslovBroj = 1 Else _ServisNalogNaslovBroj = 0
            NotifyPropertyChanged("ServisNalogNaslovBroj")
        End Set
    End Property
    Private _ServisOtpremnicaNaslov As String = String.Empty
    Public Shadows Property ServisOtpremnicaNaslov As String
        Get
            Return _ServisOtpremnicaNaslov
        End Get
        Set(ByVal value As String)
            _ServisOtpremnicaNaslov = value
            NotifyPropertyChanged("ServisOtpremnicaNaslov")
        End Set
    End Property
    Private _ServisOtpremniceNaslovBroj As Int32 = 1
    Public Shadows Property ServisOtpremniceNaslovBroj As Boolean
        Get
            If _ServisOtpremniceNaslovBroj = 0 Then Return False Else Return True
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _ServisOtpremniceNaslovBroj = 1 Else _ServisOtpremniceNaslovBroj = 0
            NotifyPropertyChanged("ServisOtpremniceNaslovBroj")
        End Set
    End Property

    Private _ServisRbr As Int32 = 1
    Public Shadows Property ServisRbr As Boolean
        Get
            If _ServisRbr = 0 Then Return False Else Return True
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _ServisRbr = 1 Else _ServisRbr = 0
            NotifyPropertyChanged("ServisRbr")
        End Set
    End Property

    Private _ServisNaziv As Int32 = 1
    Public Shadows Property ServisNaziv As Boolean
        Get
            If _ServisNaziv = 0 Then Return False Else Return True
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _ServisNaziv = 1 Else _ServisNaziv = 0
            NotifyPropertyChanged("ServisNaziv")
        End Set
    End Property

    Private _ServisOpisKvar As Int32 = 1
    Public Shadows Property ServisOpisKvar As Boolean
        Get
            If _ServisOpisKvar = 0 Then Return False Else Return True
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _ServisOpisKvar = 1 Else _ServisOpisKvar = 0
            NotifyPropertyChanged("ServisOpisKvar")
        End Set
    End Property

    Private _ServisKomentar As Int32 = 1
    Public Shadows Property ServisKomentar As Boolean
        Get
            If _ServisKomentar = 0 Then Return False Else Return True
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _ServisKomentar = 1 Else _ServisKomentar = 0
            NotifyPropertyChanged("ServisKomentar")
        End Set
    End Property

    Private _ServisMjera As Int32 = 1
    Public Shadows Property ServisMjera As Boolean
        Get
            If _ServisMjera = 0 Then Return False Else Return True
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _ServisMjera = 1 Else _ServisMjera = 0
            NotifyPropertyChanged("ServisMjera")
        End Set
    End Property

    Private _ServisGrupa As Int32 = 1
    Public Shadows Property ServisGrupa As Boolean
        Get
            If _ServisGrupa = 0 Then Return False Else Return True
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _ServisGrupa = 1 Else _ServisGrupa = 0
            NotifyPropertyChanged("ServisGrupa")
        End Set
    End Property

    Private _ServisKolicina As Int32 = 1
    Public Shadows Property ServisKolicina As Boolean
        Get
            If _ServisKolicina = 0 Then Return False Else Return True
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _ServisKolicina = 1 Else _ServisKolicina = 0
            NotifyPropertyChanged("ServisKolicina")
        End Set
    End Property


    Public Shadows Property NotServisArtikliStupci As Boolean
        Get
            Return Not ServisArtikliStupci
        End Get
        Set(value As Boolean)
            ' Setting the inverse writes the real property. Both are saved, from the same state,
            ' so on load whichever attribute comes later gives the same result.
            ServisArtikliStupci = Not value
            NotifyPropertyChanged("NotServisArtikliStupci")
        End Set
    End Property

    Private _ServisArtikliStupci As Int32 = 1
    Public Shadows Property ServisArtikliStupci As Boolean
        Get
            If _ServisArtikliStupci = 0 Then Return False Else Return True
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _ServisArtikliStupci = 1 Else _ServisArtikliStupci = 0
            NotifyPropertyChanged("ServisArtikliStupci")
        End Set
    End Property

    Private _ServisDodatno1 As Int32 = 1
    Public Shadows Property ServisDodatno1 As Boolean
        Get
            If _ServisDodatno1 = 0 Then Return False Else Return True
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _ServisDodatno1 = 1 Else _ServisDodatno1 = 0
            NotifyPropertyChanged("ServisDodatno1")
        End Set
    End Property
    Private _ServisDodatno2 As Int32 = 1
    Public Shadows Property ServisDodatno2 As Boolean
        Get
            If _ServisDodatno2 = 0 Then Return False Else Return True
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _ServisDodatno2 = 1 Else _ServisDodatno2 = 0
            NotifyPropertyChanged("ServisDodatno2")
        End Set
    End Property
    Private _ServisDodatno3 As Int32 = 1
    Public Shadows Property ServisDodatno3 As Boolean
        Get
            If _ServisDodatno3 = 0 Then Return False Else Return True
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _ServisDodatno3 = 1 Else _ServisDodatno3 = 0
            NotifyPropertyChanged("ServisDodatno3")
        End Set
    End Property
    Private _ServisDodatno4 As Int32 = 1
    Public Shadows Property ServisDodatno4 As Boolean
        Get
            If _ServisDodatno4 = 0 Then Return False Else Return True
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _ServisDodatno4 = 1 Else _ServisDodatno4 = 0
            NotifyPropertyChanged("ServisDodatno4")
        End Set
    End Property
    Private _ServisDodatno5 As Int32 = 1
    Public Shadows Property ServisDodatno5 As Boolean
        Get
            If _ServisDodatno5 = 0 Then Return False Else Return True
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _ServisDodatno5 = 1 Else _ServisDodatno5 = 0
            NotifyPropertyChanged("ServisDodatno5")
        End Set
    End Property
    Private _ServisDodatno6 As Int32 = 1
    Public Shadows Property ServisDodatno6 As Boolean
        Get
            If _ServisDodatno6 = 0 Then Return False Else Return True
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _ServisDodatno6 = 1 Else _ServisDodatno6 = 0
            NotifyPropertyChanged("ServisDodatno6")
        End Set
    End Property

    Private _ServisIspisUtrosak As Int32
    Public Shadows Property ServisIspisUtrosak As Boolean
        Get
            If _ServisIspisUtrosak = 0 Then Return False Else Return True
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _ServisIspisUtrosak = 1 Else _ServisIspisUtrosak = 0
            NotifyPropertyChanged("ServisIspisUtrosak")
        End Set
    End Property

    Private _ServisIspisUtrosakNaslov As String = "Utrošak roba i usluga"
    Public Shadows Property ServisIspisUtrosakNaslov As String
        Get
            Return _ServisIspisUtrosakNaslov
        End Get
        Set(ByVal value As String)
            _ServisIspisUtrosakNaslov = value
            NotifyPropertyChanged("ServisIspisUtrosakNaslov")
        End Set
    End Property

    Private _ServisIspisUtrosakRbr As Int32 = 1
    Public Shadows Property ServisIspisUtrosakRbr As Boolean
        Get
            If _ServisIspisUtrosakRbr = 0 Then Return False Else Return True
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _ServisIspisUtrosakRbr = 1 Else _ServisIspisUtrosakRbr = 0
            NotifyPropertyChanged("ServisIspisUtrosakRbr")
        End Set
    End Property

    Private _ServisIspisUtrosakSifra As Int32
    Public Shadows Property ServisIspisUtrosakSifra As Boolean
        Get
            If _ServisIspisUtrosakSifra = 0 Then Return False Else Return True
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _ServisIspisUtrosakSifra = 1 Else _ServisIspisUtrosakSifra = 0
            NotifyPropertyChanged("ServisIspisUtrosakSifra")
        End Set
    End Property

    Private _ServisIspisUtrosakKolicina As Int32 = 1
    Public Shadows Property ServisIspisUtrosakKolicina As Boolean
        Get
            If _ServisIspisUtrosakKolicina = 0 Then Return False Else Return True
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _ServisIspisUtrosakKolicina = 1 Else _ServisIspisUtrosakKolicina = 0
            NotifyPropertyChanged("ServisIspisUtrosakKolicina")
        End Set
    End Property

    Private _ServisIspisUtrosakMjera As Int32 = 1
    Public Shadows Property ServisIspisUtrosakMjera As Boolean
        Get
            If _ServisIspisUtrosakMjera = 0 Then Return False Else Return True
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _ServisIspisUtrosakMjera = 1 Else _ServisIspisUtrosakMjera = 0
            NotifyPropertyChanged("ServisIspisUtrosakMjera")
        End Set
    End Property

    Private _ServisIspisUtrosakCijena As Int32
    Public Shadows Property ServisIspisUtrosakCijena As Boolean
        Get
            If _ServisIspisUtrosakCijena = 0 Then Return False Else Return True
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _ServisIspisUtrosakCijena = 1 Else _ServisIspisUtrosakCijena = 0
            NotifyPropertyChanged("ServisIspisUtrosakCijena")
        End Set
    End Property

    Private _ServisIspisUtrosakNabCijena As Int32
    Public Shadows Property ServisIspisUtrosakNabCijena As Boolean
        Get
            If _ServisIspisUtrosakNabCijena = 0 Then Return False Else Return True
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _ServisIspisUtrosakNabCijena = 1 Else _ServisIspisUtrosakNabCijena = 0
            NotifyPropertyChanged("ServisIspisUtrosakNabCijena")
        End Set
    End Property

    Private _ServisIspisUtrosakIznos As Int32
    Public Shadows Property ServisIspisUtrosakIznos As Boolean
        Get
            If _ServisIspisUtrosakIznos = 0 Then Return False Else Return True
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _ServisIspisUtrosakIznos = 1 Else _ServisIspisUtrosakIznos = 0
            NotifyPropertyChanged("ServisIspisUtrosakIznos")
        End Set
    End Property

    Private _ServisIspisUtrosakNabIznos As Int32
    Public Shadows Property ServisIspisUtrosakNabIznos As Boolean
        Get
            If _ServisIspisUtrosakNabIznos = 0 Then Return False Else Return True
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _ServisIspisUtrosakNabIznos = 1 Else _ServisIspisUtrosakNabIznos = 0
            NotifyPropertyChanged("ServisIspisUtrosakNabIznos")
        End Set
    End Property


    ''' <summary>
    ''' Counts the visible work-order columns that share width, up to 10, and all 10 with the
    ''' defaults. The setters store only 0 or 1, so the "= 1" and "&lt;&gt; 0" tests give the same
    ''' result.
    ''' </summary>
    Public Function RadniNalogBrojIstihKolona() As Single
        Dim _StupciBroj As Single = 0
        If _RadniNalogProizvodSifra = 1 Then
            _StupciBroj = _StupciBroj + 1
        End If
        If _RadniNalogProizvodNaziv = 1 Then
            _StupciBroj = _StupciBroj + 1
        End If
        If _RadniNalogProizvodNapomena = 1 Then
            _StupciBroj = _StupciBroj + 1
        End If
        If _RadniNalogProizvodKomentar <> 0 Then
            _StupciBroj = _StupciBroj + 1
        End If

        If _ProizvodnjaDodatno1 <> 0 Then
            _StupciBroj = _StupciBroj + 1
        End If
        If _ProizvodnjaDodatno2 <> 0 Then
            _StupciBroj = _StupciBroj + 1
        End If
        If _ProizvodnjaDodatno3 <> 0 Then
            _StupciBroj = _StupciBroj + 1
        End If
        If _ProizvodnjaDodatno4 <> 0 Then
            _StupciBroj = _StupciBroj + 1
        End If
        If _ProizvodnjaDodatno5 <> 0 Then
            _StupciBroj = _StupciBroj + 1
        End If
        If _ProizvodnjaDodatno6 <> 0 Then
            _StupciBroj = _StupciBroj + 1
        End If
        Return _StupciBroj
    End Function

#Region "RadniNalog"

    Private _RadniNalogNaslov As String = String.Empty
    Public Shadows Property RadniNalogNaslov As String
        Get
            Return _RadniNalogNaslov
        End Get
        Set(ByVal value As String)
            _RadniNalogNaslov = value
            NotifyPropertyChanged("RadniNalogNaslov")
        End Set
    End Property
    Private _RadniNalogNaslovBroj As Int32 = 1
    Public Shadows Property RadniNalogNaslovBroj As Boolean
        Get
            If _RadniNalogNaslovBroj = 0 Then Return False Else Return True
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _RadniNalogNaslovBroj = 1 Else _RadniNalogNaslovBroj = 0
            NotifyPropertyChanged("RadniNalogNaslovBroj")
        End Set
    End Property

    Private _RadniNalogKomentar As Int32 = 1
    Public Shadows Property RadniNalogKomentar As Boolean
        Get
            If _RadniNalogKomentar = 0 Then Return False Else Return True
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _RadniNalogKomentar = 1 Else _RadniNalogKomentar = 0
            NotifyPropertyChanged("RadniNalogKomentar")
        End Set
    End Property
    Private _RadniNalogNapomena As Int32 = 1
    Public Shadows Property RadniNalogNapomena As Boolean
        Get
            If _RadniNalogNapomena = 0 Then Return False Else Return True
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _RadniNalogNapomena = 1 Else _RadniNalogNapomena = 0
            NotifyPropertyChanged("RadniNalogNapomena")
        End Set
    End Property

    ''' <summary>
    ''' Raised after every change to a work-order or production column flag, even when the new value
    ''' equals the old one.
    ''' </summary>
    Public Shadows Event ProizvodnjaKolonaVisible()

    Private _RadniNalogProizvodRbr As Int32 = 1
    Public Shadows Property RadniNalogProizvodRbr As Boolean
        Get
            If _RadniNalogProizvodRbr = 0 Then Return False Else Return True
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _RadniNalogProizvodRbr = 1 Else _RadniNalogProizvodRbr = 0
            NotifyPropertyChanged("RadniNalogProizvodRbr")
            RaiseEvent ProizvodnjaKolonaVisible()
        End Set
    End Property


    Private _RadniNalogProizvodSifra As Int32 = 1
    Public Shadows Property RadniNalogProizvodSifra As Boolean
        Get
            If _RadniNalogProizvodSifra = 0 Then Return False Else Return True
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _RadniNalogProizvodSifra = 1 Else _RadniNalogProizvodSifra = 0
            NotifyPropertyChanged("RadniNalogProizvodSifra")
            RaiseEvent ProizvodnjaKolonaVisible()
        End Set
    End Property

    Private _RadniNalogProizvodNaziv As Int32 = 1
    Public Shadows Property RadniNalogProizvodNaziv As Boolean
        Get
            If _RadniNalogProizvodNaziv = 0 Then Return False Else Return True
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _RadniNalogProizvodNaziv = 1 Else _RadniNalogProizvodNaziv = 0
            NotifyPropertyChanged("RadniNalogProizvodNaziv")

            RaiseEvent ProizvodnjaKolonaVisible()
        End Set
    End Property

    Private _RadniNalogProizvodKolicina As Int32 = 1
    Public Shadows Property RadniNalogProizvodKolicina As Boolean
        Get
            If _RadniNalogProizvodKolicina = 0 Then Return False Else Return True
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _RadniNalogProizvodKolicina = 1 Else _RadniNalogProizvodKolicina = 0
            NotifyPropertyChanged("RadniNalogProizvodKolicina")
            RaiseEvent ProizvodnjaKolonaVisible()
        End Set
    End Property


    Private _RadniNalogProizvodMjera As Int32 = 1
    Public Shadows Property RadniNalogProizvodMjera As Boolean
        Get
            If _RadniNalogProizvodMjera = 0 Then Return False Else Return True
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _RadniNalogProizvodMjera = 1 Else _RadniNalogProizvodMjera = 0
            NotifyPropertyChanged("RadniNalogProizvodMjera")
            RaiseEvent ProizvodnjaKolonaVisible()
        End Set
    End Property

    Private _RadniNalogProizvodPorez As Int32 = 1
    Public Shadows Property RadniNalogProizvodPorez As Boolean
        Get
            If _RadniNalogProizvodPorez = 0 Then Return False Else Return True
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _RadniNalogProizvodPorez = 1 Else _RadniNalogProizvodPorez = 0
            NotifyPropertyChanged("RadniNalogProizvodPorez")
            RaiseEvent ProizvodnjaKolonaVisible()
        End Set
    End Property

    Private _RadniNalogProizvodNapomena As Int32 = 1
    Public Shadows Property RadniNalogProizvodNapomena As Boolean
        Get
            If _RadniNalogProizvodNapomena = 0 Then Return False Else Return True
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _RadniNalogProizvodNapomena = 1 Else _RadniNalogProizvodNapomena = 0
            NotifyPropertyChanged("RadniNalogProizvodNapomena")
            RaiseEvent ProizvodnjaKolonaVisible()
        End Set
    End Property
    Private _RadniNalogProizvodKomentar As Int32 = 1
    Public Shadows Property RadniNalogProizvodKomentar As Boolean
        Get
            If _RadniNalogProizvodKomentar = 0 Then Return False Else Return True
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _RadniNalogProizvodKomentar = 1 Else _RadniNalogProizvodKomentar = 0
            NotifyPropertyChanged("RadniNalogProizvodKomentar")
            RaiseEvent ProizvodnjaKolonaVisible()
        End Set
    End Property

#End Region

    Private _ProizvodnjaArtikliTablica As Int32 = 1
    Public Shadows Property NotProizvodnjaArtikliTablica As Boolean
        Get
            Return Not ProizvodnjaArtikliTablica
        End Get
        Set(value As Boolean)
            ' Same inverse pairing as NotServisArtikliStupci: storing this property writes
            ' ProizvodnjaArtikliTablica with the opposite value.
            ProizvodnjaArtikliTablica = Not value
            NotifyPropertyChanged("NotProizvodnjaArtikliTablica")
        End Set
    End Property

    Public Shadows Property ProizvodnjaArtikliTablica As Boolean
        Get
            If _ProizvodnjaArtikliTablica = 0 Then Return False Else Return True
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _ProizvodnjaArtikliTablica = 1 Else _ProizvodnjaArtikliTablica = 0
            NotifyPropertyChanged("ProizvodnjaArtikliTablica")
        End Set
    End Property

    Private _ProizvodnjaDodatno1 As Int32 = 1
    Public Shadows Property ProizvodnjaDodatno1 As Boolean
        Get
            If _ProizvodnjaDodatno1 = 0 Then Return False Else Return True
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _ProizvodnjaDodatno1 = 1 Else _ProizvodnjaDodatno1 = 0
            NotifyPropertyChanged("ProizvodnjaDodatno1")
            RaiseEvent ProizvodnjaKolonaVisible()
        End Set
    End Property

    Private _ProizvodnjaDodatno2 As Int32 = 1
    Public Shadows Property ProizvodnjaDodatno2 As Boolean
        Get
            If _ProizvodnjaDodatno2 = 0 Then Return False Else Return True
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _ProizvodnjaDodatno2 = 1 Else _ProizvodnjaDodatno2 = 0
            NotifyPropertyChanged("ProizvodnjaDodatno2")
            RaiseEvent ProizvodnjaKolonaVisible()
        End Set
    End Property

    Private _ProizvodnjaDodatno3 As Int32 = 1
    Public Shadows Property ProizvodnjaDodatno3 As Boolean
        Get
            If _ProizvodnjaDodatno3 = 0 Then Return False Else Return True
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _ProizvodnjaDodatno3 = 1 Else _ProizvodnjaDodatno3 = 0
            NotifyPropertyChanged("ProizvodnjaDodatno3")
            RaiseEvent ProizvodnjaKolonaVisible()
        End Set
    End Property

    Private _ProizvodnjaDodatno4 As Int32 = 1
    Public Shadows Property ProizvodnjaDodatno4 As Boolean
        Get
            If _ProizvodnjaDodatno4 = 0 Then Return False Else Return True
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _ProizvodnjaDodatno4 = 1 Else _ProizvodnjaDodatno4 = 0
            NotifyPropertyChanged("ProizvodnjaDodatno4")
            RaiseEvent ProizvodnjaKolonaVisible()
        End Set
    End Property

    Private _ProizvodnjaDodatno5 As Int32 = 1
    Public Shadows Property ProizvodnjaDodatno5 As Boolean
        Get
            If _ProizvodnjaDodatno5 = 0 Then Return False Else Return True
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _ProizvodnjaDodatno5 = 1 Else _ProizvodnjaDodatno5 = 0
            NotifyPropertyChanged("ProizvodnjaDodatno5")
            RaiseEvent ProizvodnjaKolonaVisible()
        End Set
    End Property

    Private _ProizvodnjaDodatno6 As Int32 = 1
    Public Shadows Property ProizvodnjaDodatno6 As Boolean
        Get
            If _ProizvodnjaDodatno6 = 0 Then Return False Else Return True
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _ProizvodnjaDodatno6 = 1 Else _ProizvodnjaDodatno6 = 0
            NotifyPropertyChanged("ProizvodnjaDodatno6")
            RaiseEvent ProizvodnjaKolonaVisible()
        End Set
    End Property

    Private _ProizvodnjaIspisUtrosak As Int32
    Public Shadows Property ProizvodnjaIspisUtrosak As Boolean
        Get
            If _ProizvodnjaIspisUtrosak = 0 Then Return False Else Return True
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _ProizvodnjaIspisUtrosak = 1 Else _ProizvodnjaIspisUtrosak = 0
            NotifyPropertyChanged("ProizvodnjaIspisUtrosak")
        End Set
    End Property

    Private _ProizvodnjaIspisUtrosakNaslov As String = "Utrošak roba i usluga"
    Public Shadows Property ProizvodnjaIspisUtrosakNaslov As String
        Get
            Return _ProizvodnjaIspisUtrosakNaslov
        End Get
        Set(ByVal value As String)
            _ProizvodnjaIspisUtrosakNaslov = value
            NotifyPropertyChanged("ProizvodnjaIspisUtrosakNaslov")
        End Set
    End Property

    Private _ProizvodnjaIspisUtrosakRbr As Int32 = 1
    Public Shadows Property ProizvodnjaIspisUtrosakRbr As Boolean
        Get
            If _ProizvodnjaIspisUtrosakRbr = 0 Then Return False Else Return True
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _ProizvodnjaIspisUtrosakRbr = 1 Else _ProizvodnjaIspisUtrosakRbr = 0
            NotifyPropertyChanged("ProizvodnjaIspisUtrosakRbr")
        End Set
    End Property

    Private _ProizvodnjaIspisUtrosakSifra As Int32
    Public Shadows Property ProizvodnjaIspisUtrosakSifra As Boolean
        Get
            If _ProizvodnjaIspisUtrosakSifra = 0 Then Return False Else Return True
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _ProizvodnjaIspisUtrosakSifra = 1 Else _ProizvodnjaIspisUtrosakSifra = 0
            NotifyPropertyChanged("ProizvodnjaIspisUtrosakSifra")
        End Set
    End Property

    Private _ProizvodnjaIspisUtrosakKolicina As Int32 = 1
    Public Shadows Property ProizvodnjaIspisUtrosakKolicina As Boolean
        Get
            If _ProizvodnjaIspisUtrosakKolicina = 0 Then Return False Else Return True
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _ProizvodnjaIspisUtrosakKolicina = 1 Else _ProizvodnjaIspisUtrosakKolicina = 0
            NotifyPropertyChanged("ProizvodnjaIspisUtrosakKolicina")
        End Set
    End Property

    Private _ProizvodnjaIspisUtrosakMjera As Int32 = 1
    Public Shadows Property ProizvodnjaIspisUtrosakMjera As Boolean
        Get
            If _ProizvodnjaIspisUtrosakMjera = 0 Then Return False Else Return True
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _ProizvodnjaIspisUtrosakMjera = 1 Else _ProizvodnjaIspisUtrosakMjera = 0
            NotifyPropertyChanged("ProizvodnjaIspisUtrosakMjera")
        End Set
    End Property

    Private _ProizvodnjaIspisUtrosakCijena As Int32
    Public Shadows Property ProizvodnjaIspisUtrosakCijena As Boolean
        Get
            If _ProizvodnjaIspisUtrosakCijena = 0 Then Return False Else Return True
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _ProizvodnjaIspisUtrosakCijena = 1 Else _ProizvodnjaIspisUtrosakCijena = 0
            NotifyPropertyChanged("ProizvodnjaIspisUtrosakCijena")
        End Set
    End Property

    Private _ProizvodnjaIspisUtrosakNabCijena As Int32
    Public Shadows Property ProizvodnjaIspisUtrosakNabCijena As Boolean
        Get
            If _ProizvodnjaIspisUtrosakNabCijena = 0 Then Return False Else Return True
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _ProizvodnjaIspisUtrosakNabCijena = 1 Else _ProizvodnjaIspisUtrosakNabCijena = 0
            NotifyPropertyChanged("ProizvodnjaIspisUtrosakNabCijena")
        End Set
    End Property

    Private _ProizvodnjaIspisUtrosakIznos As Int32
    Public Shadows Property ProizvodnjaIspisUtrosakIznos As Boolean
        Get
            If _ProizvodnjaIspisUtrosakIznos = 0 Then Return False Else Return True
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _ProizvodnjaIspisUtrosakIznos = 1 Else _ProizvodnjaIspisUtrosakIznos = 0
            NotifyPropertyChanged("ProizvodnjaIspisUtrosakIznos")
        End Set
    End Property

    Private _ProizvodnjaIspisUtrosakNabIznos As Int32
    Public Shadows Property ProizvodnjaIspisUtrosakNabIznos As Boolean
        Get
            If _ProizvodnjaIspisUtrosakNabIznos = 0 Then Return False Else Return True
        End Get
        Set(ByVal value As Boolean)
            If value = True Then _ProizvodnjaIspisUtrosakNabIznos = 1 Else _ProizvodnjaIspisUtrosakNabIznos = 0
            NotifyPropertyChanged("ProizvodnjaIspisUtrosakNabIznos")
        End Set
    End Property

    ''' <summary>
    ''' Maps an option name from another document type to a property of this class. It returns
    ''' Nothing when no property matches; any exception is swallowed and also gives Nothing.
    ''' </summary>
    Private Function PrevediOpciju(name As String) As Reflection.PropertyInfo
        Dim otputDTO As Reflection.PropertyInfo = Nothing
        Try
            ' Under Option Compare Text these Case strings match regardless of letter case, so a
            ' name such as "ispisponudabojagore" still takes the hand-written branch.
            Select Case name
                Case "NarudzbenicaTekstPoslijeArtikala"
                    otputDTO = Me.GetType.GetProperty("OtpremnicaTXTDodatni")
                ' The generic renaming would turn these two names into IspisOtpremnicaBojaGore,
                ' which is not a property of this class. They are therefore mapped by hand to
                ' OtpremnicaBojaGore.
                Case "IspisNarudzbenicaBojaGore", "IspisPonudaBojaGore"
                    otputDTO = Me.GetType.GetProperty("OtpremnicaBojaGore")
                Case Else
                    ' Renames options from offer, invoice and order templates to this class's
                    ' names. For example, "PonudaFontV" becomes "OtpremnicaFontV" and
                    ' "PonudeIspisBrojKopija" becomes "OtpremniceIspisBrojKopija". String.Replace
                    ' is ordinal and case-sensitive, and the plural words are replaced before
                    ' the singulars.
                    otputDTO = Me.GetType.GetProperty(name.Replace("Ponude", "Otpremnice").Replace("Racuni", "Otpremnice").Replace("Fakture", "Otpremnice").Replace("Narudzbenice", "Otpremnice").Replace("Ponuda", "Otpremnica").Replace("Racun", "Otpremnica").Replace("Faktura", "Otpremnica").Replace("Narudzbenica", "Otpremnica"))
            End Select
            ' The result passes through the same GetProperty lookup as a direct name, so a
            ' translation can only reach public properties of this class.
            If otputDTO IsNot Nothing Then
                ' A translated name never sets the delivery-note title, so a template loaded from
                ' another document type cannot supply it.
                If otputDTO.Name = "NaslovDostavnica" Then
                    otputDTO = Nothing
                End If
            End If
        Catch ex As Exception
        End Try
        ' The result is Nothing in three cases: no case matched, the lookup failed, or the target
        ' was the delivery-note title. The caller then ignores the attribute.
        Return otputDTO
    End Function

    ''' <summary>
    ''' Loads options from XML produced by XmlOpcije. It returns False when the document cannot be
    ''' parsed or the options element cannot be reached, and options set before the failure are
    ''' kept. The steps after the Try run on both success and failure: the PDV-ID default, the font
    ''' fallback, the quantity-only cleanup, the default columns and the column handlers.
    ''' </summary>
    Public Overloads Function UcitajOpcije(strXml As String, UcitavamIzPredloska As Boolean) As Boolean
        ' OK starts False. It becomes True only after the attribute loop and ReadRedosljedXml have
        ' both finished without an exception escaping to the outer Catch.
        Dim OK As Boolean
        Try
            ' -1 marks "not present in the XML". A PrimateljPDVID attribute in the XML overwrites
            ' it with 1 or 0 through the Boolean setter. If the marker is still -1 after loading,
            ' the company default is applied.
            _PrimateljPDVID = -1
            Dim docXML As XmlDocument = New XmlDocument()
            ' Malformed text throws here, and the outer Catch returns False before any option is
            ' touched. Only the -1 marker has been written by then, and the post-Try steps still
            ' run on the current values.
            docXML.LoadXml(strXml)
            Dim node As XmlNode

            ' An XML declaration is the document's first child. Its InnerText is compared with
            ' this exact declaration text, case-insensitively under Option Compare Text. Only this
            ' declaration is stepped over. With any other declaration the declaration itself is
            ' searched for the options element, nothing is found, and the outer Catch returns
            ' False.
            If docXML.ChildNodes(0).InnerText = "version=""1.0"" standalone=""yes""" Then
                ' With a declaration first, the root is ChildNodes(1) and its first child is the
                ' options element. XmlOpcije writes OuterXml of a document loaded from
                ' "<root></root>", which has no declaration, so its own output takes the Else
                ' branch.
                node = docXML.ChildNodes(1).ChildNodes(0)
            Else
                ' The options element is taken as the first child of the root. XmlOpcije makes
                ' sure of this by appending Opcije before WriteRedosljedXml runs.
                node = docXML.ChildNodes(0).ChildNodes(0)
            End If
            ' If the root's first child is not an element, or the root has no children, this line
            ' throws. The outer Catch then returns False, and the post-Try steps run on the
            ' unchanged state.
            For Each attr As System.Xml.XmlAttribute In node.Attributes
                ' Each attribute has its own Try, so one unreadable value skips just that option
                ' and the rest still load.
                Try
                    ' These locals are declared inside the loop and the per-attribute Try, so no
                    ' colour parts from one attribute carry over to the next.
                    Dim ColorIN As Color
                    Dim A, R, G, B As Int32
                    ' GetProperty finds public properties only, and matches the attribute name
                    ' case-sensitively.
                    Dim property_obj As Reflection.PropertyInfo = Me.GetType().GetProperty(attr.Name)
                    ' Unknown names are translated only when loading from another template.
                    ' Otherwise an attribute with no matching public property is ignored.
                    If UcitavamIzPredloska Then
                        ' The translation is tried only when the direct lookup failed. A name that
                        ' matches a property of this class directly is never renamed.
                        If property_obj Is Nothing Then
                            property_obj = PrevediOpciju(attr.Name)
                        End If
                    End If
                    If property_obj IsNot Nothing Then
                        ' Any property carrying a custom attribute is skipped, whether
                        ' DefaultValue or Category. XmlOpcije applies the same filter, so the
                        ' saved set and the loaded set match. DocumentOrientation is therefore
                        ' never read from or written to the XML; only PropertySetDefault resets
                        ' it.
                        If property_obj.GetCustomAttributes(False).Length = 0 Then
                            ' Properties without a setter are ignored, so read-only values in the
                            ' XML are harmless. The Not… helper properties have setters and pass
                            ' this test.
                            If property_obj.CanWrite Then
                                ' The type is matched by its full name as text, so the Case labels
                                ' below must use the exact names that ToString returns, such as
                                ' "System.Drawing.Color".
                                Dim tipPropertija As String = property_obj.PropertyType.ToString
                                Select Case tipPropertija
                                    Case "System.String"
                                        ' The attribute text is stored verbatim, and an empty
                                        ' attribute gives an empty String rather than Nothing.
                                        property_obj.SetValue(Me, attr.Value, Nothing)
                                    Case "System.Boolean"
                                        ' Boolean properties are written as "True" or "False" by
                                        ' ToString, and CBool reads them back.
                                        property_obj.SetValue(Me, CBool(attr.Value), Nothing)
                                    Case "System.Byte"
                                        property_obj.SetValue(Me, CByte(attr.Value), Nothing)
                                    Case "System.Int32"
                                        ' CInt accepts numeric text and rounds a fraction to the
                                        ' nearest integer, with ties going to the even number, so
                                        ' "2.5" loads as 2 and "3.5" loads as 4.
                                        property_obj.SetValue(Me, CInt(attr.Value), Nothing)
                                    Case "System.Decimal"
                                        ' Decimals are stored as OLE currency integers, which are
                                        ' the value times 10000. For example, "5000" loads as 0.5
                                        ' and "120000" loads as 12. Text that CLng cannot parse
                                        ' throws, and only this attribute is skipped.
                                        property_obj.SetValue(Me, Decimal.FromOACurrency(CLng(attr.Value)), Nothing)
                                    Case "System.Drawing.Color"
                                        ' Colours are stored as "A;R;G;B", for example "255;0;0;0"
                                        ' for opaque black. Any other number of parts leaves the
                                        ' current colour unchanged. A non-numeric part, or a part
                                        ' outside 0 to 255, throws and skips the attribute.
                                        Dim temp As String() = attr.Value.Split(";".ToCharArray)
                                        If temp.Length = 4 Then
                                            A = temp(0)
                                            R = temp(1)
                                            G = temp(2)
                                            B = temp(3)
                                            ColorIN = Color.FromArgb(A, R, G, B)
                                            property_obj.SetValue(Me, ColorIN, Nothing)
                                        End If
                                    Case "System.Drawing.Font"
                                        ' A font that cannot be decoded comes back as Nothing, and
                                        ' the property then keeps its current font instead of
                                        ' being cleared.
                                        Dim fontt As Font = FontUcitajFont(attr.Value.ToString)
                                        If fontt IsNot Nothing Then
                                            property_obj.SetValue(Me, fontt, Nothing)
                                        End If
                                    Case "System.DateTime"
                                        Try
                                            ' FromBinary reverses the ToBinary text written by
                                            ' XmlOpcije. Bad text is dropped silently by this
                                            ' inner Try, and the property keeps its current date.
                                            property_obj.SetValue(Me, DateTime.FromBinary(CLng(attr.Value)), Nothing)
                                        Catch ex As Exception
                                        End Try
                                    Case "Tipovi.Class1+PredlozakOrientation", "Tipovi.Class1+DocumentContentAlign"
                                        Try
                                            ' The inner Try swallows any failure to set the
                                            ' number, so a bad value leaves the current setting in
                                            ' place and the other attributes still load.
                                            property_obj.SetValue(Me, CInt(attr.Value), Nothing)
                                        Catch ex As Exception
                                        End Try
                                    ' The column order list is not an attribute. ReadRedosljedXml
                                    ' and WriteRedosljedXml handle it separately.
                                    Case "Baza.SortableBindingList`1[Baza.Kolona]"
                                    Case Else
                                        ' Other types get the raw text. This only succeeds where
                                        ' the property accepts a String; otherwise the inner Catch
                                        ' skips the attribute.
                                        property_obj.SetValue(Me, attr.Value, Nothing)
                                End Select
                            End If
                        End If
                    End If
                Catch ex As Exception
                End Try
            Next
            ' The column order gets the whole document, not just the Opcije node. If it throws,
            ' every attribute already applied stays applied, but OK stays False.
            ReadRedosljedXml(docXML)
            OK = True
        Catch Exc As Exception
            OK = False
        End Try
        ' Runs even when parsing failed, so a failed load still leaves PrimateljPDVID set from the
        ' company options rather than at -1.
        If _PrimateljPDVID = -1 Then
            ' The value goes through the Boolean setter, so the field becomes 1 or 0, the -1
            ' marker disappears, and PropertyChanged is raised for PrimateljPDVID.
            PrimateljPDVID = bOpcijeTvrtka.PartnerIspisPDV_ID
        End If

        ' A template without its own FontVNaziv shares the same Font object as FontV, so both
        ' properties refer to one instance.
        If _OtpremnicaFontVNaziv Is Nothing Then
            _OtpremnicaFontVNaziv = _OtpremnicaFontV
        End If
        ' Quantity-only mode clears the price and discount column flags through their fields, so
        ' no PropertyChanged is raised for them.
        If DostavnicaIspisSamoKolicina Then
            _OtpremnicaArtikliCijenaRabat = 0
            _OtpremnicaArtikliRabatKN = 0
            _OtpremnicaArtikliRabatPosto = 0
        End If

        ' A default column layout is built only when ReadRedosljedXml left the list empty. A
        ' layout saved in the XML is never replaced here.
        If RedosljedKolona.Count = 0 Then
            ' The default layout reads the option flags as they stand after loading and after the
            ' quantity-only cleanup just above.
            InitRedosljedKolona()
        End If
        ' Called after every load, including when InitRedosljedKolona has just created new Kolona
        ' objects, so every current column reports its changes.
        AddHandlerRedosljedKolona()
        Return OK
    End Function

    ''' <summary>
    ''' Attaches KolonaChanged to every column in the current list. UcitajOpcije calls it once the
    ''' list is final, whether that list was loaded or freshly built.
    ''' </summary>
    Private Sub AddHandlerRedosljedKolona()
        ' If the list has been set to Nothing, no handlers are attached and nothing throws.
        If RedosljedKolona IsNot Nothing Then
            For Each itm As Kolona In RedosljedKolona
                ' Removing before adding keeps one subscription per column when UcitajOpcije runs
                ' more than once on the same list. RemoveHandler on a handler that was never
                ' attached does nothing.
                RemoveHandler itm.PropertyChanged, AddressOf KolonaChanged
                AddHandler itm.PropertyChanged, AddressOf KolonaChanged
            Next
        End If
    End Sub

    Private Sub KolonaChanged(sender As Object, events As PropertyChangedEventArgs)
        ' Any change to any column's properties marks the template as changed.
        ImaPromijene = True
    End Sub

    ''' <summary>
    ''' Writes every public writable property that has no custom attribute as an attribute of one
    ''' Opcije element under root. WriteRedosljedXml then adds the column order.
    ''' </summary>
    Public Function XmlOpcije() As String
        Dim value As String = String.Empty
        ' GetProperties() returns public properties only. The private Category("Opcija")
        ' properties are never written here, and UcitajOpcije does not reach them either.
        Dim propInfo As Reflection.PropertyInfo() = Me.GetType().GetProperties()
        Dim XmlOut As XmlDocument = New XmlDocument()
        ' A fresh document with one root element. The Opcije element and then the column order are
        ' added under it.
        XmlOut.LoadXml("<root></root>")
        Dim root As XmlElement = XmlOut.DocumentElement
        Dim opcijeElement As XmlElement

        Dim boja As Color
        Dim attre As XmlAttribute
        ' The Opcije element must be the first child of root, because UcitajOpcije reads the
        ' options from ChildNodes(0).
        opcijeElement = XmlOut.CreateElement("Opcije")
        ' Appended before the loop and before WriteRedosljedXml, so it stays the first child of
        ' root whatever the column writer adds later.
        root.AppendChild(opcijeElement)

        For Each propertyInfo As System.Reflection.PropertyInfo In propInfo
            ' Read-only properties are skipped. The Not… helper properties have setters, so they
            ' are saved alongside the properties they invert.
            If propertyInfo IsNot Nothing AndAlso propertyInfo.CanWrite Then
                ' Any property carrying a custom attribute is skipped, which keeps the written set
                ' equal to the set UcitajOpcije accepts.
                If propertyInfo.GetCustomAttributes(False).Length = 0 Then
                    ' The attribute takes the exact property name. That is the name UcitajOpcije
                    ' passes to GetProperty, so a renamed property no longer matches templates
                    ' saved under its old name.
                    attre = XmlOut.CreateAttribute(propertyInfo.Name)
                    Select Case propertyInfo.PropertyType.ToString
                        Case "System.String", "System.Int32", "System.Integer", "System.Byte", "System.Boolean"
                            ' ToString is called with no Try around it. A String property holding
                            ' Nothing throws here, and the whole XmlOpcije call fails.
                            attre.Value = propertyInfo.GetValue(Me, Nothing).ToString
                        Case "System.Decimal"
                            ' Writes the decimal as an OLE currency integer, so 0.5 becomes "5000"
                            ' and 12 becomes "120000". Only four decimal places survive the round
                            ' trip, and the value must fit in an Int64 after scaling by 10000.
                            attre.Value = Decimal.ToOACurrency(propertyInfo.GetValue(Me, Nothing)).ToString
                        Case "System.Drawing.Color"
                            ' Color is a value type, so boja holds a copy of the property's
                            ' colour, and reading its parts cannot change the template.
                            boja = propertyInfo.GetValue(Me, Nothing)
                            ' For example, WhiteSmoke is written as "255;245;245;245". When loaded
                            ' back through Color.FromArgb it is not a named colour, so an equality
                            ' test against Color.WhiteSmoke is False even though the ARGB values
                            ' match.
                            attre.Value = boja.A.ToString & ";" &
                            boja.R.ToString & ";" &
                            boja.G.ToString & ";" &
                            boja.B.ToString
                        Case "System.Drawing.Font"
                            attre.Value = FontDajFontString(propertyInfo.GetValue(Me, Nothing))
                        Case "System.DateTime"
                            ' ToBinary keeps the DateTimeKind, so FromBinary in UcitajOpcije gives
                            ' back the same instant and kind.
                            attre.Value = CDate(propertyInfo.GetValue(Me, Nothing)).ToBinary.ToString
                        Case "Tipovi.Class1+PredlozakOrientation", "Tipovi.Class1+DocumentContentAlign"
                            Try
                                ' The enum value is stored as its integer, which UcitajOpcije
                                ' reads back with CInt.
                                attre.Value = CInt(propertyInfo.GetValue(Me, Nothing))
                            Catch ex As Exception
                            End Try
                        ' The column list is left to WriteRedosljedXml below. The attribute is
                        ' still appended, with an empty value.
                        Case "Baza.SortableBindingList`1[Baza.Kolona]"
                        Case Else
                            ' Any other type is written with ToString. The loader's Case Else
                            ' hands that text back raw, so only String-compatible properties
                            ' survive the round trip.
                            attre.Value = propertyInfo.GetValue(Me, Nothing).ToString
                    End Select
                    ' The order of attributes follows GetProperties, whose order .NET does not
                    ' fix. Each attribute is loaded on its own, and the inverse pairs are written
                    ' from one state, so order does not matter.
                    opcijeElement.Attributes.Append(attre)
                End If
            End If
        Next

        ' Runs after the option attributes exist. It writes into the same document, and Opcije
        ' stays first under root.
        WriteRedosljedXml(XmlOut)

        ' The returned text is this document's OuterXml, with no XML declaration, which is what
        ' sends UcitajOpcije down its Else branch.
        value = XmlOut.OuterXml
        XmlOut = Nothing
        Return value
    End Function

    Private Overloads Sub InitRedosljedKolona()
        ' CellWidth is one percent unit per counted column. With the default Sifra and Mjera flags
        ' on, the count is 8 and CellWidth is 12.5, so Naziv gets 25 × 12.5 = 312.5. In
        ' quantity-only mode the count ignores the flags cleared below, so clearing them after
        ' this line does not change CellWidth.
        Dim CellWidth As Single = 100 / OtpremnicaBrojKolona()
        ' These go through the property setters, so each cleared flag raises PropertyChanged. The
        ' cleanup in UcitajOpcije writes the fields without notifying.
        If DostavnicaIspisSamoKolicina Then
            OtpremnicaArtikliRabatKN = False
            OtpremnicaArtikliRabatPosto = False
            OtpremnicaArtikliCijenaRabat = False

            OtpremnicaArtikliPopust = False
            OtpremnicaArtikliPopustPosto = False
            OtpremnicaArtikliPoreznaStopa = False
        End If

        ' Replaces the whole list with new Kolona objects. Handlers attached to the old columns
        ' stay on those objects until AddHandlerRedosljedKolona runs.
        RedosljedKolona = New SortableBindingList(Of Kolona)
        ' Naziv and Kolicina are always created visible. The other columns follow the option
        ' flags, or start hidden.
        RedosljedKolona.Add(New Kolona("RedniBroj", 1, RedniBrojeviArtikliOtpremnica, CellWidth * 5, bTrenutniJezik.Rbr))
        ' Apart from RedniBroj at 5 units and Naziv at 25, every column gets 10 units. With
        ' CellWidth 12.5, RedniBroj is 62.5 wide and each 10-unit column is 125.
        RedosljedKolona.Add(New Kolona("Sifra", 2, OtpremnicaArtikliSifra, CellWidth * 10, bTrenutniJezik.Sifra))
        RedosljedKolona.Add(New Kolona("Naziv", 3, True, CellWidth * 25, bTrenutniJezik.NazivArtikla))
        RedosljedKolona.Add(New Kolona("KataloskiBroj", 4, OtpremnicaArtikliKataloski, CellWidth * 10, bTrenutniJezik.KataloskiBroj))
        RedosljedKolona.Add(New Kolona("Mjera", 5, OtpremnicaArtikliMjera, CellWidth * 10, bTrenutniJezik.MjernaJedinica))
        RedosljedKolona.Add(New Kolona("Kolicina", 6, True, CellWidth * 10, bTrenutniJezik.Kolicina))
        ' Cijena and Iznos are hidden only in quantity-only mode.
        RedosljedKolona.Add(New Kolona("Cijena", 7, Not DostavnicaIspisSamoKolicina, CellWidth * 10, bTrenutniJezik.Cijena))
        ' The three rebate columns read their flags after the quantity-only clearing above, so in
        ' that mode they are always created hidden.
        RedosljedKolona.Add(New Kolona("Rabat", 8, OtpremnicaArtikliRabatKN, CellWidth * 10, bTrenutniJezik.RabatIznos))
        RedosljedKolona.Add(New Kolona("RabatPosto", 9, OtpremnicaArtikliRabatPosto, CellWidth * 10, bTrenutniJezik.RabatPosto))
        RedosljedKolona.Add(New Kolona("CijenaRabat", 10, OtpremnicaArtikliCijenaRabat, CellWidth * 10, bTrenutniJezik.CijenaMinusRabat))

        RedosljedKolona.Add(New Kolona("PopustPosto", 11, OtpremnicaArtikliPopustPosto, CellWidth * 10, bTrenutniJezik.PopustPosto))
        RedosljedKolona.Add(New Kolona("Popust", 12, OtpremnicaArtikliPopust, CellWidth * 10, bTrenutniJezik.PopustIznos))
        RedosljedKolona.Add(New Kolona("PoreznaStopa", 13, OtpremnicaArtikliPoreznaStopa, CellWidth * 10, bTrenutniJezik.PorezKolona))
        RedosljedKolona.Add(New Kolona("Iznos", 14, Not DostavnicaIspisSamoKolicina, CellWidth * 10, bTrenutniJezik.Iznos))

        ' The extra item columns start hidden and take their captions from the company options.
        RedosljedKolona.Add(New Kolona("Dodatno1", 15, False, CellWidth * 10, bOpcijeTvrtka.ArtikalDodatno1))
        RedosljedKolona.Add(New Kolona("Dodatno2", 16, False, CellWidth * 10, bOpcijeTvrtka.ArtikalDodatno2))
        RedosljedKolona.Add(New Kolona("Dodatno3", 17, False, CellWidth * 10, bOpcijeTvrtka.ArtikalDodatno3))
        RedosljedKolona.Add(New Kolona("Dodatno4", 18, False, CellWidth * 10, bOpcijeTvrtka.ArtikalDodatno4))
        RedosljedKolona.Add(New Kolona("Dodatno5", 19, False, CellWidth * 10, bOpcijeTvrtka.ArtikalDodatno5))
        RedosljedKolona.Add(New Kolona("Dodatno6", 20, False, CellWidth * 10, bOpcijeTvrtka.ArtikalDodatno6))
        RedosljedKolona.Add(New Kolona("Dodatno7", 21, False, CellWidth * 10, bOpcijeTvrtka.ArtikalDodatno7))
        RedosljedKolona.Add(New Kolona("Dodatno8", 22, False, CellWidth * 10, bOpcijeTvrtka.ArtikalDodatno8))
        RedosljedKolona.Add(New Kolona("Dodatno9", 23, False, CellWidth * 10, bOpcijeTvrtka.ArtikalDodatno9))
        RedosljedKolona.Add(New Kolona("Dodatno10", 24, False, CellWidth * 10, bOpcijeTvrtka.ArtikalDodatno10))

        ' NabavnaCijena is added before PorezIznos and PorezPlusIznos but carries order 27, while
        ' they carry 25 and 26. List position and order number therefore differ for the last
        ' three. It starts hidden and has no option flag.
        RedosljedKolona.Add(New Kolona("NabavnaCijena", 27, False, CellWidth * 10, bTrenutniJezik.NabavnaCijena))
        ' The two tax columns follow their private flags. The quantity-only clearing above leaves
        ' these flags alone, so in that mode they keep whatever value the fields hold.
        RedosljedKolona.Add(New Kolona("PorezIznos", 25, OtpremnicaArtikliPorezIznos, CellWidth * 10, bTrenutniJezik.PorezIznosKolona))
        RedosljedKolona.Add(New Kolona("PorezPlusIznos", 26, OtpremnicaArtikliIznosPlusPorez, CellWidth * 10, bTrenutniJezik.PorezPlusIznosKolona))
    End Sub


    ''' <summary>
    ''' Applies each public property's DefaultValue attribute value as it stands. That value must
    ''' already have the property's type, as DefaultValue(0) does for the Int32 DocumentOrientation.
    ''' </summary>
    Public Function PropertySetDefault() As Boolean

        ' The function returns this local.
        Dim value As Boolean
        ' Only public properties are visited, so the private Category("Opcija") flags are never
        ' reset here.
        Dim propInfo As Reflection.PropertyInfo() = Me.GetType().GetProperties
        Dim attributes() As Object

        For Each propertyInfo As System.Reflection.PropertyInfo In propInfo
            attributes = propertyInfo.GetCustomAttributes(False)
            ' A property whose only attribute is Category has no DefaultValue and is left alone
            ' here. It is still skipped by the XML save and load.
            If attributes.Length > 0 Then
                For Each attr As Object In attributes
                    If Not TypeOf (attr) Is ComponentModel.DefaultValueAttribute Then
                    Else
                        ' The attribute's Value must fit the property type. A mismatch makes
                        ' SetValue throw, and with no Try here the exception leaves this method.
                        propertyInfo.SetValue(Me, CType(attr, ComponentModel.DefaultValueAttribute).Value, Nothing)
                    End If
                Next
            End If
        Next
        ' value is never assigned, so this always returns False.
        Return value
    End Function

    ''' <summary>
    ''' Serialises the font with BinaryFormatter and encodes it as Base64 before passing it to
    ''' FormatXml. On any failure String.Empty is returned; FontUcitajFont turns that into Nothing,
    ''' so on load the font stays at its current value.
    ''' </summary>
    Private Function FontDajFontString(m_font As Font) As String
        Dim fontString As String = String.Empty
        Try
            Dim bf As BinaryFormatter = New BinaryFormatter()
            ' The formatter writes the Font graph into this memory stream, and ToArray copies the
            ' bytes out for encoding.
            Dim ms As MemoryStream = New MemoryStream()
            bf.Serialize(ms, m_font)
            ' Base64 turns the binary stream into plain ASCII text that can sit in an XML
            ' attribute value.
            fontString = FormatXml(Convert.ToBase64String(ms.ToArray()))
            ms.Close()
        Catch ex As Exception
        End Try
        Return fontString
    End Function

    ''' <summary>
    ''' Decodes a string produced by FontDajFontString. It returns Nothing on bad Base64, on a
    ''' disallowed type or on any other failure, and never throws.
    ''' </summary>
    Private Function FontUcitajFont(InnerText As String) As Font
        Dim value As Font = Nothing
        Try
            Dim bf As BinaryFormatter = New BinaryFormatter()
            ' The binder limits deserialisation to Font, FontStyle and GraphicsUnit. Any other
            ' type in the stream throws, the Catch turns that into Nothing, and the caller then
            ' keeps the font it already had.
            bf.Binder = New FontBinder()
            ' Text that is not valid Base64 throws FormatException here, and the Catch below turns
            ' it into Nothing.
            Dim b() As Byte = Convert.FromBase64String(InnerText)
            Dim ms As MemoryStream = New MemoryStream(b)
            ' Deserialize returns Object, and the assignment converts it to Font without an
            ' explicit cast. If the stream's root object is a FontStyle or GraphicsUnit value,
            ' that conversion throws and the Catch returns Nothing.
            value = bf.Deserialize(ms)
        Catch ex As Exception
        End Try
        Return value
    End Function

    ''' <summary>
    ''' Restricts which types the BinaryFormatter in FontUcitajFont may create while reading a
    ''' stored font.
    ''' </summary>
    Private Class FontBinder
        Inherits SerializationBinder

        ''' <summary>
        ''' Types are matched by full name only and assemblyName is not consulted. Under Option
        ''' Compare Text the comparison ignores case.
        ''' </summary>
        Public Overrides Function BindToType(assemblyName As String, typeName As String) As Type
            ' Each check compares against a type's full name, such as "System.Drawing.Font". The
            ' first match returns that type.
            If typeName = GetType(Font).FullName Then Return GetType(Font)
            If typeName = GetType(FontStyle).FullName Then Return GetType(FontStyle)
            If typeName = GetType(GraphicsUnit).FullName Then Return GetType(GraphicsUnit)
            ' Thrown for every type not listed above; Deserialize passes this exception on to
            ' FontUcitajFont.
            Throw New SerializationException("Nedozvoljeni tip: " & typeName)
        End Function
    End Class

    ''' <summary>
    ''' Each new instance becomes the global bPredlozakOtpremnica, so the most recently constructed
    ''' template is the one held there.
    ''' </summary>
    Sub New()
        bPredlozakOtpremnica = Me
        ' Starts with an empty column list, so the first UcitajOpcije builds the default layout
        ' unless the XML supplies one.
        RedosljedKolona = New SortableBindingList(Of Kolona)
    End Sub
End Class
