' Holds one operator's settings for order forms, reminders, numbering, fiscal numbering, backups,
' grids and company contact details, and saves and restores grid column layouts. Most on/off
' settings are kept as integer fields behind Boolean properties. Some getters return True only for
' a stored 1, while others return True for any nonzero value. Only a few setters raise
' NotifyPropertyChanged, so bindings on the other properties are not refreshed automatically.
' Setting IDFirme either loads settings or saves them, depending on whether a config.xml exists
' for that id. SpremiOpcijeGrid writes a DataGridView's column visibility and widths into one
' delimited string, and UcitajOpcijeGrid later applies that string back to a grid.
Option Strict On

Imports System.ComponentModel
Imports System.Xml.Serialization
Imports System.Xml
Imports System.IO

Partial Public Class OpcijeOperater
    Implements System.ComponentModel.INotifyPropertyChanged

#Region " Properties "

    ''' <summary>
    ''' The flag is kept as an integer. The getter tests for exactly 1, so a stored 2 or -1 reads as
    ''' False. The setter only ever writes 1 or 0, so a value set through this property comes back
    ''' the same.
    ''' </summary>
    Public Property NarudzbenicaGraniceRubovi() As Boolean
        Get
            If Me._NarudzbenicaGraniceRubovi = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Me._NarudzbenicaGraniceRubovi = 1
            Else
                Me._NarudzbenicaGraniceRubovi = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' Uses the same exact-1 test as the border flag above. This setter raises no change
    ''' notification either.
    ''' </summary>
    Public Property NarudzbenicaGraniceTop() As Boolean
        Get
            If Me._NarudzbenicaGraniceTop = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Me._NarudzbenicaGraniceTop = 1
            Else
                Me._NarudzbenicaGraniceTop = 0
            End If
        End Set
    End Property

    Public Property NarudzbenicaGraniceGore() As Boolean
        Get
            If Me._NarudzbenicaGraniceGore = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Me._NarudzbenicaGraniceGore = 1
            Else
                Me._NarudzbenicaGraniceGore = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' The header logo setting is passed through as a raw integer with no range check.
    ''' NarudzbenicaLOGO, by contrast, reduces its field to a flag.
    ''' </summary>
    Public Property NarudzbenicaZaglavljeLogo() As Integer
        Get
            Return Me._NarudzbenicaZaglavljeLogo
        End Get
        Set(ByVal Value As Integer)
            Me._NarudzbenicaZaglavljeLogo = Value
        End Set
    End Property

    Public Property NarudzbenicaFooterLogo() As Integer
        Get
            Return Me._NarudzbenicaFooterLogo
        End Get
        Set(ByVal Value As Integer)
            Me._NarudzbenicaFooterLogo = Value
        End Set
    End Property

    ''' <summary>
    ''' This getter tests against 0 rather than 1, so any nonzero stored value, for example 2, reads
    ''' as True. Writing the result back stores 1, so a stored 2 becomes 1 after one read and write.
    ''' </summary>
    Public Property NarudzbenicaDoleAutoLogoSize() As Boolean
        Get
            If Me._NarudzbenicaDoleAutoLogoSize = 0 Then
                Return False
            Else
                Return True
            End If

        End Get
        Set(ByVal value As Boolean)
            If value Then Me._NarudzbenicaDoleAutoLogoSize = 1 Else Me._NarudzbenicaDoleAutoLogoSize = 0
        End Set
    End Property

    ''' <summary>
    ''' Uses the exact-1 test. The height, position and autosize values below are kept whether this
    ''' flag is on or off.
    ''' </summary>
    Public Property NarudzbenicaArtikliSlika() As Boolean
        Get
            If Me._NarudzbenicaArtikliSlika = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Me._NarudzbenicaArtikliSlika = 1
            Else
                Me._NarudzbenicaArtikliSlika = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' The Decimal height is stored exactly as given. Nothing here rejects zero or negative values.
    ''' </summary>
    Public Property NarudzbenicaArtikliSlikaVisina() As Decimal
        Get
            Return Me._NarudzbenicaArtikliSlikaVisina
        End Get
        Set(ByVal Value As Decimal)
            Me._NarudzbenicaArtikliSlikaVisina = Value
        End Set
    End Property

    Public Property NarudzbenicaArtikliSlikaPozicija() As Integer
        Get
            Return Me._NarudzbenicaArtikliSlikaPozicija
        End Get
        Set(ByVal Value As Integer)
            Me._NarudzbenicaArtikliSlikaPozicija = Value
        End Set
    End Property

    ''' <summary>
    ''' Unlike the AutoLogoSize properties, this autosize setting is exposed as the raw integer
    ''' rather than a Boolean, so callers see whatever number was stored.
    ''' </summary>
    Public Property NarudzbenicaArtikliSlikaAutoSize() As Integer
        Get
            Return Me._NarudzbenicaArtikliSlikaAutoSize
        End Get
        Set(ByVal Value As Integer)
            Me._NarudzbenicaArtikliSlikaAutoSize = Value
        End Set
    End Property

    ''' <summary>
    ''' Every Ispis flag in this block uses the exact-1 getter. Only NarudzbenicaIspisMBTvrtke
    ''' raises a change notification when set.
    ''' </summary>
    Public Property NarudzbenicaIspisZiroTvrtka() As Boolean
        Get
            If Me._NarudzbenicaIspisZiroTvrtka = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Me._NarudzbenicaIspisZiroTvrtka = 1
            Else
                Me._NarudzbenicaIspisZiroTvrtka = 0
            End If
        End Set
    End Property

    Public Property NarudzbenicaIspisFax() As Boolean
        Get
            If Me._NarudzbenicaIspisFax = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Me._NarudzbenicaIspisFax = 1
            Else
                Me._NarudzbenicaIspisFax = 0
            End If
        End Set
    End Property

    Public Property NarudzbenicaIspisMobitel() As Boolean
        Get
            If Me._NarudzbenicaIspisMobitel = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Me._NarudzbenicaIspisMobitel = 1
            Else
                Me._NarudzbenicaIspisMobitel = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' Despite the different prefix, this flag follows the same 1/0 storage rule as the order-form
    ''' flags.
    ''' </summary>
    Public Property SlanjeMailVertikalno() As Boolean
        Get
            If Me._SlanjeMailVertikalno = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Me._SlanjeMailVertikalno = 1
            Else
                Me._SlanjeMailVertikalno = 0
            End If
            ' Raised after the field is written, so a bound control that re-reads the property
            ' gets the new value. It fires on every assignment, even when the value has not
            ' changed.
            Me.NotifyPropertyChanged("SlanjeMailVertikalno")
        End Set
    End Property

    Public Property NarudzbenicaIspisTelefon() As Boolean
        Get
            If Me._NarudzbenicaIspisTelefon = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Me._NarudzbenicaIspisTelefon = 1
            Else
                Me._NarudzbenicaIspisTelefon = 0
            End If
        End Set
    End Property

    Public Property NarudzbenicaIspisMail() As Boolean
        Get
            If Me._NarudzbenicaIspisMail = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Me._NarudzbenicaIspisMail = 1
            Else
                Me._NarudzbenicaIspisMail = 0
            End If
        End Set
    End Property

    Public Property NarudzbenicaIspisMBTvrtke() As Boolean
        Get
            If Me._NarudzbenicaIspisMBTvrtke = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Me._NarudzbenicaIspisMBTvrtke = 1
            Else
                Me._NarudzbenicaIspisMBTvrtke = 0
            End If
            ' This is the only Ispis setter that notifies, so bindings to the sibling Ispis flags
            ' must be refreshed some other way.
            Me.NotifyPropertyChanged("NarudzbenicaIspisMBTvrtke")
        End Set
    End Property

    Public Property NarudzbenicaIspisSjedisteTvrtka() As Boolean
        Get
            If Me._NarudzbenicaIspisSjedisteTvrtka = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Me._NarudzbenicaIspisSjedisteTvrtka = 1
            Else
                Me._NarudzbenicaIspisSjedisteTvrtka = 0
            End If
        End Set
    End Property

    Public Property NarudzbenicaIspisSjedisteDrzava() As Boolean
        Get
            If Me._NarudzbenicaIspisSjedisteDrzava = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Me._NarudzbenicaIspisSjedisteDrzava = 1
            Else
                Me._NarudzbenicaIspisSjedisteDrzava = 0
            End If
        End Set
    End Property

    Public Property NarudzbenicaIspisAdresaTvrtka() As Boolean
        Get
            If Me._NarudzbenicaIspisAdresaTvrtka = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Me._NarudzbenicaIspisAdresaTvrtka = 1
            Else
                Me._NarudzbenicaIspisAdresaTvrtka = 0
            End If
        End Set
    End Property

    Public Property NarudzbenicaIspisNazivTvrtka() As Boolean
        Get
            If Me._NarudzbenicaIspisNazivTvrtka = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Me._NarudzbenicaIspisNazivTvrtka = 1
            Else
                Me._NarudzbenicaIspisNazivTvrtka = 0
            End If
        End Set
    End Property

    Public Property NarudzbenicaIspisKontaktTvrtka() As Boolean
        Get
            If Me._NarudzbenicaIspisKontaktTvrtka = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Me._NarudzbenicaIspisKontaktTvrtka = 1
            Else
                Me._NarudzbenicaIspisKontaktTvrtka = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' Nonzero-means-True getter, like NarudzbenicaDoleAutoLogoSize. A stored 5 reads as True.
    ''' </summary>
    Public Property NarudzbenicaAutoLogoSize() As Boolean
        Get
            If Me._NarudzbenicaAutoLogoSize = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then Me._NarudzbenicaAutoLogoSize = 1 Else Me._NarudzbenicaAutoLogoSize = 0
        End Set
    End Property

    ''' <summary>
    ''' Raw integer passthrough with no validation.
    ''' </summary>
    Public Property NarudzbenicaZaglavljeTekst() As Integer
        Get
            Return Me._NarudzbenicaZaglavljeTekst
        End Get
        Set(ByVal value As Integer)
            Me._NarudzbenicaZaglavljeTekst = value
        End Set
    End Property

    ''' <summary>
    ''' Any nonzero field value reads as True. The setter normalises the field to 1 or 0.
    ''' </summary>
    Public Property NarudzbenicaLOGO() As Boolean
        Get
            If Me._NarudzbenicaLOGO = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then Me._NarudzbenicaLOGO = 1 Else Me._NarudzbenicaLOGO = 0
        End Set
    End Property

    ''' <summary>
    ''' Same nonzero rule as NarudzbenicaLOGO, on a separate field.
    ''' </summary>
    Public Property NarudzbenicaLOGO_DOLE() As Boolean
        Get
            If Me._NarudzbenicaLOGO_DOLE = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then Me._NarudzbenicaLOGO_DOLE = 1 Else Me._NarudzbenicaLOGO_DOLE = 0
        End Set
    End Property

    ''' <summary>
    ''' Returns a column count as a Single, starting from a fixed 3.5 and adding 1 for each enabled
    ''' optional column. The result always ends in .5 and ranges from 3.5 with none enabled to 9.5
    ''' with all six enabled.
    ''' </summary>
    Public Function NarudzbenicaBrojKolona() As Single
        ' The fractional base is kept as is. Every increment is a whole 1, so the .5 carries
        ' through to the result.
        Dim _Broj As Single = 3.5F

        ' Each flag is compared with exactly 1, so a field holding 2 does not add a column, even
        ' where a nonzero-style getter would report True.
        If Me._NarudzbenicaArtikliRbr = 1 Then _Broj += 1
        If Me._NarudzbenicaArtikliSifra = 1 Then _Broj += 1
        If Me._NarudzbenicaArtikliMjera = 1 Then _Broj += 1
        If Me._NarudzbenicaArtikliKataloski = 1 Then _Broj += 1
        If Me._NarudzbenicaArtikliNabavnaCijena = 1 Then _Broj += 1
        If Me._NarudzbenicaArtikliIznos = 1 Then _Broj += 1

        ' Example: with only Rbr and Iznos set to 1, the result is 3.5 + 1 + 1 = 5.5.
        Return _Broj
    End Function

    ''' <summary>
    ''' Exact-1 getter. No change notification is raised.
    ''' </summary>
    Public Property InventuraKoloneAuto() As Boolean
        Get
            If Me._InventuraKoloneAuto = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Me._InventuraKoloneAuto = 1
            Else
                Me._InventuraKoloneAuto = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' Exact-1 getter, same storage rule as the other panel and grid flags.
    ''' </summary>
    Public Property SkladistePanelUkupno() As Boolean
        Get
            If Me._SkladistePanelUkupno = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Me._SkladistePanelUkupno = 1
            Else
                Me._SkladistePanelUkupno = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' The Category attribute only affects how property grids group this entry. It does not stop
    ''' the setter from being called.
    ''' </summary>
    <Category("READONLY")> _
    Public Property IDFirme() As Integer
        Get
            Return Me._IDFirme
        End Get
        Set(ByVal value As Integer)
            ' The field is assigned before the branch below, so any code reached from
            ' UcitajSetings or SpremiSettings that reads _IDFirme sees the new id.
            Me._IDFirme = value

            ' An id of 0 goes straight to loading, without checking for a config file.
            If Me._IDFirme = 0 Then
                If Me.ucitavam = False Then
                    Me.UcitajSetings(Nothing)
                End If
            ElseIf System.IO.File.Exists(Me.mAppPath & "\" & Me._IDFirme.ToString & "\config.xml") = True Then
                ' The ucitavam guard skips the load while that flag is set, so assigning IDFirme
                ' during a load does not start another load.
                If Me.ucitavam = False Then
                    Me.UcitajSetings(Nothing)
                End If
            Else
                ' When no config file exists for a nonzero id, settings are saved instead of
                ' loaded. This branch runs regardless of ucitavam.
                Me.SpremiSettings(Nothing)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Raw integer passthrough. Nothing here maps or checks the format value.
    ''' </summary>
    Public Property BazaBackFormat() As Integer
        Get
            Return Me._BazaBackFormat
        End Get
        Set(ByVal Value As Integer)
            Me._BazaBackFormat = Value
        End Set
    End Property

    ''' <summary>
    ''' Path properties store the string as given. Nothing here checks that the folder exists or
    ''' normalises separators.
    ''' </summary>
    Public Property IzvodiPath() As String
        Get
            Return Me._IzvodiPath
        End Get
        Set(ByVal Value As String)
            Me._IzvodiPath = Value
        End Set
    End Property

    Public Property BackupPath() As String
        Get
            Return Me._BackupPath
        End Get
        Set(ByVal Value As String)
            Me._BackupPath = Value
        End Set
    End Property

    Public Property PartneriLogoPath() As String
        Get
            Return Me._PartneriLogoPath
        End Get
        Set(ByVal Value As String)
            Me._PartneriLogoPath = Value
        End Set
    End Property

    Public Property SpremanjePdfPath() As String
        Get
            Return Me._SpremanjePdfPath
        End Get
        Set(ByVal Value As String)
            Me._SpremanjePdfPath = Value
        End Set
    End Property

    Public Property Posta() As String
        Get
            Return Me._Posta
        End Get
        Set(ByVal value As String)
            Me._Posta = value
        End Set
    End Property

    ''' <summary>
    ''' Decimal line width, stored unvalidated.
    ''' </summary>
    Public Property OtpremnicaArtikliDodatnoCrtaSirina() As Decimal
        Get
            Return Me._OtpremnicaArtikliDodatnoCrtaSirina
        End Get
        Set(ByVal value As Decimal)
            Me._OtpremnicaArtikliDodatnoCrtaSirina = value
        End Set
    End Property


    ''' <summary>
    ''' Company contact strings here are plain passthroughs and raise no notification.
    ''' </summary>
    Public Property Kontakt() As String
        Get
            Return Me._Kontakt
        End Get
        Set(ByVal Value As String)
            Me._Kontakt = Value
        End Set
    End Property

    ''' <summary>
    ''' Exact-1 getter.
    ''' </summary>
    Public Property UlazneFakturePrintajLogo() As Boolean
        Get
            If Me._UlazneFakturePrintajLogo = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Me._UlazneFakturePrintajLogo = 1
            Else
                Me._UlazneFakturePrintajLogo = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' The GridLock flags all use the exact-1 test and 1/0 storage.
    ''' </summary>
    Public Property UslugeGridLock() As Boolean
        Get
            If Me._UslugeGridLock = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Me._UslugeGridLock = 1
            Else
                Me._UslugeGridLock = 0
            End If
        End Set
    End Property

    Public Property PartneriGridLock() As Boolean
        Get
            If Me._PartneriGridLock = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Me._PartneriGridLock = 1
            Else
                Me._PartneriGridLock = 0
            End If
        End Set
    End Property

    Public Property ArtikliGridLock() As Boolean
        Get
            If Me._ArtikliGridLock = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Me._ArtikliGridLock = 1
            Else
                Me._ArtikliGridLock = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' The getter and setter use the backing field _IzvjestaFontM, while the V variant uses
    ''' _IzvjestajFontV.
    ''' </summary>
    Public Property IzvjestajFontM() As System.Drawing.Font
        Get
            Return Me._IzvjestaFontM
        End Get
        Set(ByVal Value As System.Drawing.Font)
            Me._IzvjestaFontM = Value
        End Set
    End Property

    Public Property IzvjestajFontV() As System.Drawing.Font
        Get
            Return Me._IzvjestajFontV
        End Get
        Set(ByVal Value As System.Drawing.Font)
            Me._IzvjestajFontV = Value
        End Set
    End Property

    Public Property NumeriranjeCustomString() As String
        Get
            Return Me._NumeriranjeCustomString
        End Get
        Set(ByVal Value As String)
            Me._NumeriranjeCustomString = Value
        End Set
    End Property

    Public Property PotpisDirektor() As String
        Get
            Return Me._PotpisDirektor
        End Get
        Set(ByVal Value As String)
            Me._PotpisDirektor = Value
        End Set
    End Property


    ''' <summary>
    ''' Declared without an access modifier, which makes it Public in VB. It is the only path
    ''' property here that raises NotifyPropertyChanged.
    ''' </summary>
    Property BazaBackPath() As String
        Get
            Return Me._BazaBackPath
        End Get
        Set(ByVal Value As String)
            Me._BazaBackPath = Value
            Me.NotifyPropertyChanged("BazaBackPath")
        End Set
    End Property

    ''' <summary>
    ''' Colours are stored as given, with no notification.
    ''' </summary>
    Property Boja2() As System.Drawing.Color
        Get
            Return Me._Boja2
        End Get
        Set(ByVal Value As System.Drawing.Color)
            Me._Boja2 = Value
        End Set
    End Property

    Property Boja1() As System.Drawing.Color
        Get
            Return Me._Boja1

        End Get
        Set(ByVal Value As System.Drawing.Color)
            Me._Boja1 = Value
        End Set
    End Property

    ''' <summary>
    ''' Exact-1 getter over an integer field, like the other flags.
    ''' </summary>
    Property BACK() As Boolean
        Get
            If Me._BACK = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Me._BACK = 1
            Else
                Me._BACK = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' The filter is an integer, not a flag, so values other than 0 and 1 pass through unchanged.
    ''' </summary>
    Public Property PartneriAktivanFilter() As Integer
        Get
            Return Me._PartneriAktivanFilter
        End Get
        Set(ByVal Value As Integer)
            Me._PartneriAktivanFilter = Value
        End Set
    End Property

    ''' <summary>
    ''' The AutoVer and AutoHor flags for partners, articles and services all use the exact-1
    ''' getter.
    ''' </summary>
    Public Property PartneriAutoVer() As Boolean
        Get
            If Me._PartneriAutoVer = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Me._PartneriAutoVer = 1
            Else
                Me._PartneriAutoVer = 0
            End If
        End Set
    End Property

    Public Property PartneriAutoHor() As Boolean
        Get
            If Me._PartneriAutoHor = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Me._PartneriAutoHor = 1
            Else
                Me._PartneriAutoHor = 0
            End If
        End Set
    End Property

    Public Property ArtikliAutoHor() As Boolean
        Get
            If Me._ArtikliAutoHor = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Me._ArtikliAutoHor = 1
            Else
                Me._ArtikliAutoHor = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' Exact-1 getter. Setting it raises no notification.
    ''' </summary>
    Public Property ArtikliBojanje() As Boolean
        Get
            If Me._ArtikliBojanje = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Me._ArtikliBojanje = 1
            Else
                Me._ArtikliBojanje = 0
            End If
        End Set
    End Property

    Public Property ArtikliAutoVer() As Boolean
        Get
            If Me._ArtikliAutoVer = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Me._ArtikliAutoVer = 1
            Else
                Me._ArtikliAutoVer = 0
            End If
        End Set
    End Property

    Public Property UslugeAutoHor() As Boolean
        Get
            If Me._UslugeAutoHor = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Me._UslugeAutoHor = 1
            Else
                Me._UslugeAutoHor = 0
            End If
        End Set
    End Property

    Public Property UslugeAutoVer() As Boolean
        Get
            If Me._UslugeAutoVer = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Me._UslugeAutoVer = 1
            Else
                Me._UslugeAutoVer = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' Byte-typed, so it holds only 0 to 255. Under Option Strict, callers must convert explicitly,
    ''' and CByte throws OverflowException above 255.
    ''' </summary>
    Public Property NumeriranjeInterval() As Byte
        Get
            Return Me._NumeriranjeInterval
        End Get
        Set(ByVal Value As Byte)
            Me._NumeriranjeInterval = Value
        End Set
    End Property

    ''' <summary>
    ''' Integer start value, stored without any check against the interval.
    ''' </summary>
    Public Property NumeriranjeStart() As Integer
        Get
            Return Me._NumeriranjeStart
        End Get
        Set(ByVal Value As Integer)
            Me._NumeriranjeStart = Value
        End Set
    End Property

    Public Property BackupIndex() As Integer
        Get
            Return Me._BackupIndex
        End Get
        Set(ByVal Value As Integer)
            Me._BackupIndex = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored separately from BackupIndex. Neither setter changes the other.
    ''' </summary>
    Public Property AutoBackupIndex() As Integer
        Get
            Return Me._AutoBackupIndex
        End Get
        Set(ByVal Value As Integer)
            Me._AutoBackupIndex = Value
        End Set
    End Property

    ''' <summary>
    ''' Byte-typed like NumeriranjeInterval, with the same 0 to 255 range.
    ''' </summary>
    Public Property NumeriranjeRacuna() As Byte
        Get
            Return Me._NumeriranjeRacuna
        End Get
        Set(ByVal Value As Byte)
            Me._NumeriranjeRacuna = Value
        End Set
    End Property

    Public Property Telefon() As String
        Get
            Return Me._Telefon
        End Get
        Set(ByVal Value As String)
            Me._Telefon = Value
        End Set
    End Property

    Public Property Ziro() As String
        Get
            Return Me._Ziro
        End Get
        Set(ByVal Value As String)
            Me._Ziro = Value
        End Set
    End Property

    Public Property WEB() As String
        Get
            Return Me._Web
        End Get
        Set(ByVal Value As String)
            Me._Web = Value
        End Set
    End Property

    Public Property Mail() As String
        Get
            Return Me._Mail
        End Get
        Set(ByVal Value As String)
            Me._Mail = Value
        End Set
    End Property

    Public Property Mobitel() As String
        Get
            Return Me._Mobitel
        End Get
        Set(ByVal Value As String)
            Me._Mobitel = Value
        End Set
    End Property

    Public Property Fax() As String
        Get
            Return Me._Fax
        End Get
        Set(ByVal Value As String)
            Me._Fax = Value
        End Set
    End Property


    Public Property Banka() As String
        Get
            Return Me._Banka
        End Get
        Set(ByVal Value As String)
            Me._Banka = Value
        End Set
    End Property

    ''' <summary>
    ''' The second bank and account pair is independent of Banka and Ziro. Nothing here keeps the
    ''' two pairs consistent.
    ''' </summary>
    Public Property Banka1() As String
        Get
            Return Me._Banka1
        End Get
        Set(ByVal Value As String)
            Me._Banka1 = Value
        End Set
    End Property

    Public Property Ziro1() As String
        Get
            Return Me._Ziro1
        End Get
        Set(ByVal Value As String)
            Me._Ziro1 = Value
        End Set
    End Property

    ''' <summary>
    ''' Byte range 0 to 255, with no mapping of values in this class.
    ''' </summary>
    Public Property FarbanjeMode() As Byte
        Get
            Return Me._FarbanjeMode
        End Get
        Set(ByVal value As Byte)
            Me._FarbanjeMode = value
        End Set
    End Property

    ''' <summary>
    ''' Reminder texts are stored verbatim, and Nothing is accepted.
    ''' </summary>
    Public Property OpomenaTekstPrije() As String
        Get
            Return Me._OpomenaTekstPrije
        End Get
        Set(ByVal Value As String)
            Me._OpomenaTekstPrije = Value
        End Set
    End Property

    Public Property OpomenaTekstPoslije() As String
        Get
            Return Me._OpomenaTekstPoslije
        End Get
        Set(ByVal Value As String)
            Me._OpomenaTekstPoslije = Value
        End Set
    End Property

    Public Property OpomenaTekstPotpis() As String
        Get
            Return Me._OpomenaTekstPotpis
        End Get
        Set(ByVal Value As String)
            Me._OpomenaTekstPotpis = Value
        End Set
    End Property

    Public Property OpomenaNaslov() As String
        Get
            Return Me._OpomenaNaslov
        End Get
        Set(ByVal Value As String)
            Me._OpomenaNaslov = Value
        End Set
    End Property

    ''' <summary>
    ''' Although written with If/Else blocks, this getter tests against 0, so any nonzero stored
    ''' value reads as True.
    ''' </summary>
    Public Property OpomenaPotpis() As Boolean
        Get
            If Me._OpomenaPotpis = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Me._OpomenaPotpis = 1
            Else
                Me._OpomenaPotpis = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' Mail subject and message strings are stored verbatim.
    ''' </summary>
    Public Property OpomenaMailNaslov() As String
        Get
            Return Me._OpomenaMailNaslov
        End Get
        Set(ByVal Value As String)
            Me._OpomenaMailNaslov = Value
        End Set
    End Property

    Public Property OpomenaMailPoruka() As String
        Get
            Return Me._OpomenaMailPoruka
        End Get
        Set(ByVal Value As String)
            Me._OpomenaMailPoruka = Value
        End Set
    End Property

    ''' <summary>
    ''' Per-document texts for invoice, offer and delivery note are kept in separate fields.
    ''' </summary>
    Public Property FakturaTekstPrijeArtikala() As String
        Get
            Return Me._FakturaTekstPrijeArtikala
        End Get
        Set(ByVal Value As String)
            Me._FakturaTekstPrijeArtikala = Value
        End Set
    End Property

    Public Property PonudaTekstPrijeArtikala() As String
        Get
            Return Me._PonudaTekstPrijeArtikala
        End Get
        Set(ByVal Value As String)
            Me._PonudaTekstPrijeArtikala = Value
        End Set
    End Property

    Public Property OtpremnicaTekstPrijeArtikala() As String
        Get
            Return Me._OtpremnicaTekstPrijeArtikala
        End Get
        Set(ByVal Value As String)
            Me._OtpremnicaTekstPrijeArtikala = Value
        End Set
    End Property

    ''' <summary>
    ''' The Fiskalizacija properties keep their native types, Date and Boolean, instead of integer
    ''' flags. Each setter raises a notification with the property's own name.
    ''' </summary>
    Public Property FiskalizacijaPocetakNumeracijaDatum() As Date
        Get
            Return Me._FiskalizacijaPocetakNumeracijaDatum
        End Get
        Set(ByVal Value As Date)
            Me._FiskalizacijaPocetakNumeracijaDatum = Value
            Me.NotifyPropertyChanged("FiskalizacijaPocetakNumeracijaDatum")
        End Set
    End Property

    ''' <summary>
    ''' Stored directly as Boolean, so no 1/0 conversion applies here.
    ''' </summary>
    Public Property FiskalizacijaPocetakNumeracijaOdJedan() As Boolean
        Get
            Return Me._FiskalizacijaPocetakNumeracijaOdJedan
        End Get
        Set(ByVal Value As Boolean)
            Me._FiskalizacijaPocetakNumeracijaOdJedan = Value
            Me.NotifyPropertyChanged("FiskalizacijaPocetakNumeracijaOdJedan")
        End Set
    End Property

    Public Property FiskalizacijaNumeracijaMaloprodaja() As Boolean
        Get
            Return Me._FiskalizacijaNumeracijaMaloprodaja
        End Get
        Set(ByVal Value As Boolean)
            Me._FiskalizacijaNumeracijaMaloprodaja = Value
            Me.NotifyPropertyChanged("FiskalizacijaNumeracijaMaloprodaja")
        End Set
    End Property

    Public Property FiskalizacijaNumeracijaVeleprodaja() As Boolean
        Get
            Return Me._FiskalizacijaNumeracijaVeleprodaja
        End Get
        Set(ByVal Value As Boolean)
            Me._FiskalizacijaNumeracijaVeleprodaja = Value
            Me.NotifyPropertyChanged("FiskalizacijaNumeracijaVeleprodaja")
        End Set
    End Property

    Public Property FiskalizacijaNumeracijaAvans() As Boolean
        Get
            Return Me._FiskalizacijaNumeracijaAvans
        End Get
        Set(ByVal Value As Boolean)
            Me._FiskalizacijaNumeracijaAvans = Value
            Me.NotifyPropertyChanged("FiskalizacijaNumeracijaAvans")
        End Set
    End Property

    ''' <summary>
    ''' Raw integer view of a field that BlagajnickiZajednickoNumeriranjeBool also reads and writes.
    ''' </summary>
    Public Property BlagajnickiZajednickoNumeriranje() As Integer
        Get
            Return Me._BlagajnickiZajednickoNumeriranje
        End Get
        Set(ByVal value As Integer)
            Me._BlagajnickiZajednickoNumeriranje = value
        End Set
    End Property

    ''' <summary>
    ''' Boolean view over the same field: any nonzero value reads as True. Setting True stores 1, so
    ''' an integer value of 3 becomes 1 after the Bool property is written.
    ''' </summary>
    <Category("Opcija")> _
    Public Property BlagajnickiZajednickoNumeriranjeBool As Boolean
        Get
            If Me._BlagajnickiZajednickoNumeriranje = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Me._BlagajnickiZajednickoNumeriranje = 1
            Else
                Me._BlagajnickiZajednickoNumeriranje = 0
            End If
        End Set
    End Property
#End Region


#Region "Grid Opcije"

    ''' <summary>
    ''' Applies a layout string produced by SpremiOpcijeGrid to Grid, optionally restoring
    ''' visibility and widths. It returns True after a full pass and False for an empty string or
    ''' any error. The string must not be Nothing, because its Length is read outside the Try.
    ''' </summary>
    Public Function UcitajOpcijeGrid(ByVal Grid As System.Windows.Forms.DataGridView, ByVal opcije_string As String, ByVal ucitaj_sirinu As Boolean, ByVal ucitaj_vidljivo As Boolean) As Boolean

        ' An empty string skips everything and falls through to Return False.
        If opcije_string.Length > 0 Then
            Try

                Dim strColumnSplit() As String

                Dim i As Integer

                Dim clmOpcijaStupac() As String

                ' Entries are separated by a backtick, and each entry is Name~Visible~Width. For
                ' example, clmNaziv~True~120`clmCijena~False~80 describes two columns.
                strColumnSplit = opcije_string.Split("`"c)

                ' Split always returns at least one element, so this test passes for any non-empty
                ' string.
                If strColumnSplit.Length > 0 Then

                    For i = 0 To strColumnSplit.Length - 1

                        ' Fields within an entry are split on a tilde. Index 0 is the column name,
                        ' 1 is visibility and 2 is width.
                        clmOpcijaStupac = strColumnSplit(i).Split("~"c)

                        ' clmValuta is skipped here just as SpremiOpcijeGrid skips it, so its
                        ' state is never restored from the string.
                        If clmOpcijaStupac.Length >= 2 AndAlso clmOpcijaStupac(0) <> "clmValuta" Then
                            ' Visibility is applied only to columns whose AutoSizeMode is not
                            ' None, matching which columns SpremiOpcijeGrid saves. Boolean.Parse
                            ' accepts the True/False text that Boolean.ToString writes.
                            If ucitaj_vidljivo = True AndAlso Grid.Columns(clmOpcijaStupac(0)).AutoSizeMode <> DataGridViewAutoSizeColumnMode.None Then Grid.Columns(clmOpcijaStupac(0)).Visible = Boolean.Parse(clmOpcijaStupac(1))
                            ' Width is not set on AllCells columns, because their width is sized
                            ' to content anyway. CInt parses the saved width text.
                            If ucitaj_sirinu = True AndAlso Grid.Columns(clmOpcijaStupac(0)).AutoSizeMode <> DataGridViewAutoSizeColumnMode.AllCells Then Grid.Columns(clmOpcijaStupac(0)).Width = CInt(clmOpcijaStupac(2))

                        End If

                    Next

                    ' Reached only when every entry was processed without an exception.
                    Return True

                End If

            Catch ex As Exception
                ' Any exception, such as an unknown column name making the lookup return Nothing,
                ' lands here. Columns already processed keep their new settings.
                Return False
            End Try

        End If

        ' Reached only for an empty input string.
        Return False

    End Function

    ''' <summary>
    ''' Builds the layout string read by UcitajOpcijeGrid, one Name~Visible~Width entry per
    ''' qualifying column, joined by backticks.
    ''' </summary>
    Public Function SpremiOpcijeGrid(ByVal Grid As DataGridView) As String

        Dim opcije_string As String = String.Empty


        Try

            Dim x As Integer

            For x = 0 To Grid.Columns.Count - 1

                ' Columns with AutoSizeMode None and the clmValuta column are left out. A grid
                ' with only such columns yields an empty string, which UcitajOpcijeGrid treats as
                ' nothing to load.
                If Grid.Columns(x).AutoSizeMode <> DataGridViewAutoSizeColumnMode.None AndAlso Grid.Columns(x).Name <> "clmValuta" Then

                    ' The separator is added only before the second and later entries, so the
                    ' string has no leading or trailing backtick.
                    If opcije_string.Length > 0 Then opcije_string += "`"

                    ' For a visible column clmNaziv that is 120 wide, this appends
                    ' clmNaziv~True~120.
                    opcije_string += Grid.Columns(x).Name & "~" & Grid.Columns(x).Visible.ToString & "~" & Grid.Columns(x).Width.ToString

                End If

            Next

        Catch ex As Exception

            ' On failure, any partial output is discarded and an empty string is returned.
            opcije_string = String.Empty

        End Try

        Return opcije_string

    End Function

#End Region

End Class
