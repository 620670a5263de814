' Holds the print-layout options for invoices, advance invoices, quotes, orders and delivery notes
' as properties of the operator options class. On/off options are exposed as Boolean properties
' over numeric backing fields that the setters write as 0 or 1. Sizes, colours, integer position
' codes and texts are stored exactly as given. Two functions, FakturaPredujamBrojKolona and
' FakturaBrojKolona, count item-table columns by reading the backing fields directly, so they see
' raw stored values rather than the Boolean views. Some setters call NotifyPropertyChanged with
' their own name, and NotOtpremnicaMargine is a read-only view derived from OtpremnicaMargine.
Option Explicit On
Option Strict On
Partial Public Class OpcijeOperater
    Implements System.ComponentModel.INotifyPropertyChanged

#Region "Postavljanje"
    'Sve vezano za ispis PDV-a

    Public Property FakturaArtikliRabatKN() As Boolean
        Get
            ' Only a stored value of exactly 1 reads as True. Any other value, such as 2 or -1
            ' loaded into the field, reads as False. This test is shared by most flags in this
            ' class.
            If _FakturaArtikliRabatKN = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            ' The setter writes only 0 or 1, so a value set here always reads back unchanged. No
            ' change notification is raised, so a bound control is not refreshed when code sets
            ' this flag.
            If Value = True Then
                _FakturaArtikliRabatKN = 1
            Else
                _FakturaArtikliRabatKN = 0
            End If
        End Set
    End Property
    ''' <summary>
    ''' When on, adds one column to FakturaBrojKolona. FakturaPredujamBrojKolona does not read this
    ''' field.
    ''' </summary>
    Public Property FakturaArtikliPopust() As Boolean
        Get
            ' With the backing field at 1, the getter returns True and FakturaBrojKolona counts
            ' the extra column. Both checks compare against 1, so they agree.
            If _FakturaArtikliPopust = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _FakturaArtikliPopust = 1
            Else
                _FakturaArtikliPopust = 0
            End If
        End Set
    End Property
    ''' <summary>
    ''' When on, adds one column to FakturaBrojKolona only, next to the discount and rebate columns
    ''' it also counts.
    ''' </summary>
    Public Property FakturaArtikliPopustPosto() As Boolean
        Get
            If _FakturaArtikliPopustPosto = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _FakturaArtikliPopustPosto = 1
            Else
                _FakturaArtikliPopustPosto = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' One of the few flags read by both column counts. Setting it True adds 1 to
    ''' FakturaPredujamBrojKolona and 1 to FakturaBrojKolona.
    ''' </summary>
    Public Property FakturaArtikliPoreznaStopa() As Boolean
        Get
            If _FakturaArtikliPoreznaStopa = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _FakturaArtikliPoreznaStopa = 1
            Else
                _FakturaArtikliPoreznaStopa = 0
            End If
        End Set
    End Property
    'Na fakturi dodatno prikazati sliku
    ''' <summary>
    ''' Not counted as a column in either column count.
    ''' </summary>
    Public Property FakturaArtikliSlika() As Boolean
        Get
            If _FakturaArtikliSlika = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _FakturaArtikliSlika = 1
            Else
                _FakturaArtikliSlika = 0
            End If
        End Set
    End Property


    ''' <summary>
    ''' Decimal height stored without a range check. Unlike the Boolean flags, nothing is
    ''' normalised, so 0 or a negative value is returned as given.
    ''' </summary>
    Public Property FakturaArtikliSlikaVisina() As Decimal
        Get
            Return _FakturaArtikliSlikaVisina
        End Get
        Set(ByVal Value As Decimal)
            _FakturaArtikliSlikaVisina = Value
        End Set
    End Property

    ''' <summary>
    ''' Read by both column counts, each of which adds one column when the backing field is 1.
    ''' </summary>
    Public Property FakturaArtikliMjera() As Boolean
        Get
            If _FakturaArtikliMjera = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _FakturaArtikliMjera = 1
            Else
                _FakturaArtikliMjera = 0
            End If
        End Set
    End Property
    'Prikazati kataloski broj na fakturi - dodatno polje
    ''' <summary>
    ''' The catalogue number adds a column only in FakturaBrojKolona. The advance invoice count
    ''' ignores it.
    ''' </summary>
    Public Property FakturaArtikliKataloski() As Boolean
        Get
            If _FakturaArtikliKataloski = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _FakturaArtikliKataloski = 1
            Else
                _FakturaArtikliKataloski = 0
            End If
        End Set
    End Property
    ''' <summary>
    ''' Also counted by both column functions. For example, with only this flag and
    ''' FakturaArtikliMjera on, FakturaPredujamBrojKolona returns 7.
    ''' </summary>
    Public Property FakturaArtikliSifra() As Boolean
        Get
            If _FakturaArtikliSifra = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _FakturaArtikliSifra = 1
            Else
                _FakturaArtikliSifra = 0
            End If
        End Set
    End Property
    'Na ponudi prikazati cijenu-dodatno polje, kao dodatna kolona
    ''' <summary>
    ''' Neither column count in this class reads the quote price or amount switches.
    ''' </summary>
    Public Property PonudaArtikliCijena() As Boolean
        Get
            ' Same 0/1 convention as the invoice flags. No setter in this group raises a change
            ' notification.
            If _PonudaArtikliCijena = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _PonudaArtikliCijena = 1
            Else
                _PonudaArtikliCijena = 0
            End If
        End Set
    End Property
    Public Property PonudaArtikliIznos() As Boolean
        Get
            If _PonudaArtikliIznos = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _PonudaArtikliIznos = 1
            Else
                _PonudaArtikliIznos = 0
            End If
        End Set
    End Property
    ''' <summary>
    ''' FakturaBrojKolona subtracts one column when this backing field is exactly 0. A stored value
    ''' other than 0 or 1 reads as False here but still leaves the column in the count.
    ''' </summary>
    Public Property FakturaArtikliCijena() As Boolean
        Get
            If _FakturaArtikliCijena = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _FakturaArtikliCijena = 1
            Else
                _FakturaArtikliCijena = 0
            End If
        End Set
    End Property
    ''' <summary>
    ''' Read by FakturaBrojKolona with the same zero test as FakturaArtikliCijena. Turning both off
    ''' takes the base of 6 down to 4.
    ''' </summary>
    Public Property FakturaArtikliIznos() As Boolean
        Get
            If _FakturaArtikliIznos = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _FakturaArtikliIznos = 1
            Else
                _FakturaArtikliIznos = 0
            End If
        End Set
    End Property
    ''' <summary>
    ''' From here, several header, footer and item flags notify after storing. The call is made on
    ''' every set, even when the value does not change.
    ''' </summary>
    Public Property FakturaFooterTemeljniKapital() As Boolean
        Get
            If _FakturaFooterTemeljniKapital = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _FakturaFooterTemeljniKapital = 1
            Else
                _FakturaFooterTemeljniKapital = 0
            End If
            ' The string must match the property name exactly, because the name is passed as text.
            ' Renaming the property without changing this literal makes bound controls miss the
            ' update.
            NotifyPropertyChanged("FakturaFooterTemeljniKapital")
        End Set
    End Property
    ''' <summary>
    ''' Notifying flag. The field is updated first, so a listener reading the property during the
    ''' notification sees the new value.
    ''' </summary>
    Public Property FakturaFooterOdgovornaOsoba() As Boolean
        Get
            If _FakturaFooterOdgovornaOsoba = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _FakturaFooterOdgovornaOsoba = 1
            Else
                _FakturaFooterOdgovornaOsoba = 0
            End If
            NotifyPropertyChanged("FakturaFooterOdgovornaOsoba")
        End Set
    End Property
    ''' <summary>
    ''' Notifies under its own name like the other header and footer flags. The getter still treats
    ''' only 1 as True.
    ''' </summary>
    Public Property FakturaHeaderPDV_ID() As Boolean
        Get
            If _FakturaHeaderPDV_ID = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _FakturaHeaderPDV_ID = 1
            Else
                _FakturaHeaderPDV_ID = 0
            End If
            NotifyPropertyChanged("FakturaHeaderPDV_ID")
        End Set
    End Property

    ''' <summary>
    ''' Header and footer OIB are separate fields, so each can be shown without the other.
    ''' </summary>
    Public Property FakturaHeaderOIB() As Boolean
        Get
            If _FakturaHeaderOIB = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _FakturaHeaderOIB = 1
            Else
                _FakturaHeaderOIB = 0
            End If
            NotifyPropertyChanged("FakturaHeaderOIB")
        End Set
    End Property
    ''' <summary>
    ''' Independent of FakturaHeaderOIB. Each setter writes only its own field and raises only its
    ''' own name.
    ''' </summary>
    Public Property FakturaFooterOIB() As Boolean
        Get
            If _FakturaFooterOIB = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _FakturaFooterOIB = 1
            Else
                _FakturaFooterOIB = 0
            End If
            NotifyPropertyChanged("FakturaFooterOIB")
        End Set
    End Property
    ''' <summary>
    ''' Header IBAN flag with a change notification. It is not linked to FakturaIspisBanka or
    ''' FakturaFooterIBAN in this class.
    ''' </summary>
    Public Property FakturaHeaderIBAN() As Boolean
        Get
            If _FakturaHeaderIBAN = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _FakturaHeaderIBAN = 1
            Else
                _FakturaHeaderIBAN = 0
            End If
            NotifyPropertyChanged("FakturaHeaderIBAN")
        End Set
    End Property
    ''' <summary>
    ''' Footer counterpart of FakturaHeaderIBAN, with its own field and its own notification.
    ''' </summary>
    Public Property FakturaFooterIBAN() As Boolean
        Get
            If _FakturaFooterIBAN = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _FakturaFooterIBAN = 1
            Else
                _FakturaFooterIBAN = 0
            End If
            NotifyPropertyChanged("FakturaFooterIBAN")
        End Set
    End Property

    ''' <summary>
    ''' Notifying footer flag, using the same store-then-notify order as the others.
    ''' </summary>
    Public Property FakturaFooterMBS() As Boolean
        Get
            If _FakturaFooterMBS = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _FakturaFooterMBS = 1
            Else
                _FakturaFooterMBS = 0
            End If
            NotifyPropertyChanged("FakturaFooterMBS")
        End Set
    End Property

    ''' <summary>
    ''' Notifying item flag. Neither column count reads it, so switching it changes no column count.
    ''' </summary>
    Public Property FakturaArtikliDodatno() As Boolean
        Get
            If _FakturaArtikliDodatno = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _FakturaArtikliDodatno = 1
            Else
                _FakturaArtikliDodatno = 0
            End If
            NotifyPropertyChanged("FakturaArtikliDodatno")
        End Set
    End Property
    ''' <summary>
    ''' Notifying item flag, also not read by either column count.
    ''' </summary>
    Public Property FakturaArtikliRUC() As Boolean
        Get
            If _FakturaArtikliRUC = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _FakturaArtikliRUC = 1
            Else
                _FakturaArtikliRUC = 0
            End If
            NotifyPropertyChanged("FakturaArtikliRUC")
        End Set
    End Property

    ''' <summary>
    ''' Plain flag without notification, so a UI bound to it is not told when code changes it.
    ''' </summary>
    Public Property FakturaPrikazValuta() As Boolean
        Get
            If _FakturaPrikazValuta = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _FakturaPrikazValuta = 1
            Else
                _FakturaPrikazValuta = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' Quote-side counterpart of FakturaPrikazValuta, with a separate field.
    ''' </summary>
    Public Property PonudaPrikazValuta() As Boolean
        Get
            If _PonudaPrikazValuta = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _PonudaPrikazValuta = 1
            Else
                _PonudaPrikazValuta = 0
            End If
        End Set
    End Property
    'Boje
    ''' <summary>
    ''' Colour options start as Color.Empty until assigned, not as black or white.
    ''' </summary>
    Public Property FakturaBojaGore() As System.Drawing.Color
        Get
            ' Color is a structure, so the getter returns a copy. Changing the returned value does
            ' not change the stored option until it is assigned back.
            Return _FakturaBojaGore
        End Get
        Set(ByVal Value As System.Drawing.Color)
            _FakturaBojaGore = Value
        End Set
    End Property
    'Boja titlebar -a
    Public Property IspisFakturaBojaVrh() As System.Drawing.Color
        Get
            ' Stored and returned as given, with no notification.
            Return _IspisFakturaBojaVrh
        End Get
        Set(ByVal Value As System.Drawing.Color)
            _IspisFakturaBojaVrh = Value
        End Set
    End Property
    'odabir sirine ruba na fakturi
    ''' <summary>
    ''' Layout sizes are stored as given, with no range check, so zero or negative values pass
    ''' through. Each one starts at 0 until it is assigned.
    ''' </summary>
    Public Property FakturaRuboviSirina() As Decimal
        Get
            Return _FakturaRuboviSirina
        End Get
        Set(ByVal Value As Decimal)
            _FakturaRuboviSirina = Value
        End Set
    End Property
    'Sirina crte kod dodatnog teksta
    Public Property FakturaArtikliDodatnoCrtaSirina() As Decimal
        Get
            ' Decimal width stored without a check and without notification.
            Return _FakturaArtikliDodatnoCrtaSirina
        End Get
        Set(ByVal Value As Decimal)
            _FakturaArtikliDodatnoCrtaSirina = Value
        End Set
    End Property
    'Margina desno
    ''' <summary>
    ''' Stored unchecked. It starts at 0 until set.
    ''' </summary>
    Public Property FakturaMargineDesno() As Decimal
        Get
            ' Read back exactly as written. This class does not combine it with
            ' FakturaMargineLijevo or any width.
            Return _FakturaMargineDesno
        End Get
        Set(ByVal Value As Decimal)
            _FakturaMargineDesno = Value
        End Set
    End Property
    'Margina lijevo
    ''' <summary>
    ''' Stored unchecked. It starts at 0 until set.
    ''' </summary>
    Public Property FakturaMargineLijevo() As Decimal
        Get
            Return _FakturaMargineLijevo
        End Get
        Set(ByVal Value As Decimal)
            _FakturaMargineLijevo = Value
        End Set
    End Property
    ''' <summary>
    ''' The logo width is stored as given. This class does not tie it to FakturaAutoLogoSize, so
    ''' both can hold values at the same time.
    ''' </summary>
    Public Property FakturaLogoSirina() As Decimal
        Get
            Return _FakturaLogoSirina
        End Get
        Set(ByVal Value As Decimal)
            _FakturaLogoSirina = Value
        End Set
    End Property
    ''' <summary>
    ''' Stored unchecked, like FakturaLogoSirina.
    ''' </summary>
    Public Property FakturaLogoVisina() As Decimal
        Get
            Return _FakturaLogoVisina
        End Get
        Set(ByVal Value As Decimal)
            _FakturaLogoVisina = Value
        End Set
    End Property
    ''' <summary>
    ''' Size for the lower logo, held separately from the header logo size.
    ''' </summary>
    Public Property FakturaLogoDoleSirina() As Decimal
        Get
            Return _FakturaLogoDoleSirina
        End Get
        Set(ByVal Value As Decimal)
            _FakturaLogoDoleSirina = Value
        End Set
    End Property
    ''' <summary>
    ''' Stored unchecked. This class does not tie it to FakturaDoleAutoLogoSize.
    ''' </summary>
    Public Property FakturaLogoDoleVisina() As Decimal
        Get
            Return _FakturaLogoDoleVisina
        End Get
        Set(ByVal Value As Decimal)
            _FakturaLogoDoleVisina = Value
        End Set
    End Property
    'Odabir širine stupca artikli
    Public Property FakturaArtikliSirina() As Decimal
        Get
            ' Decimal stored unchecked, starting at the field's default until assigned.
            Return _FakturaArtikliSirina
        End Get
        Set(ByVal Value As Decimal)
            _FakturaArtikliSirina = Value
        End Set
    End Property
    'Maksimalna širina područja vrha dokumenta
    Public Property FakturaVrhSirina() As Decimal
        Get
            ' Stored as given. No relation to the other widths is enforced here.
            Return _FakturaVrhSirina
        End Get
        Set(ByVal Value As Decimal)
            _FakturaVrhSirina = Value
        End Set
    End Property
    'Razmak koji predstavlja rub od naziva artika do samih okvira
    Public Property FakturaArtikliRazmak() As Decimal
        Get
            ' Stored as given, so a negative spacing passes through.
            Return _FakturaArtikliRazmak
        End Get
        Set(ByVal Value As Decimal)
            _FakturaArtikliRazmak = Value
        End Set
    End Property
    'Razmak koji predstavlja maksimanu širinu od margina do prvog okvira gornjeg
    Public Property FakturaGornjaSirina() As Decimal
        Get
            ' Stored unchecked, like the other layout widths.
            Return _FakturaGornjaSirina
        End Get
        Set(ByVal Value As Decimal)
            _FakturaGornjaSirina = Value
        End Set
    End Property
    'Određivanje prilikom ispisa fakture boja pojedinih dijelova (dole, rubovi titl, gore)
    Public Property IspisFakturaBojaRubovi() As System.Drawing.Color
        Get
            ' Colour stored as given. The getter returns a copy of the structure.
            Return _IspisFakturaBojaRubovi
        End Get
        Set(ByVal Value As System.Drawing.Color)
            _IspisFakturaBojaRubovi = Value
        End Set
    End Property
    Public Property IspisFakturaBojaDole() As System.Drawing.Color
        Get
            ' Same plain colour storage as IspisFakturaBojaRubovi.
            Return _IspisFakturaBojaDole
        End Get
        Set(ByVal Value As System.Drawing.Color)
            _IspisFakturaBojaDole = Value
        End Set
    End Property

    Public Property IspisFakturaBojaArtikli() As System.Drawing.Color
        Get
            ' Plain colour storage with no notification.
            Return _IspisFakturaBojaArtikli
        End Get
        Set(ByVal Value As System.Drawing.Color)
            _IspisFakturaBojaArtikli = Value
        End Set
    End Property
    'Širina donjeg dijela fakture, shodno -> margine (3.5cm)- ovaj dio je 17.5cm
    ''' <summary>
    ''' Stored unchecked. The width given in the comment above is not enforced here.
    ''' </summary>
    Public Property FakturaDonjaSirina() As Decimal
        Get
            Return _FakturaDonjaSirina
        End Get
        Set(ByVal Value As Decimal)
            _FakturaDonjaSirina = Value
        End Set
    End Property
    'Podatci o banci + IBAN kod donjeg dijela fakture
    Public Property FakturaIspisBanka() As Boolean
        Get
            ' Only an exact 1 in the field reads as True.
            If _FakturaIspisBanka = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _FakturaIspisBanka = 1
            Else
                _FakturaIspisBanka = 0
            End If
        End Set
    End Property
    'Grafika režim, obučafanje rubova okvira oko artikala
    Public Property FakturaGraniceArtikli() As Boolean
        Get
            ' Plain flag using the 0/1 convention, without notification.
            If _FakturaGraniceArtikli = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _FakturaGraniceArtikli = 1
            Else
                _FakturaGraniceArtikli = 0
            End If
        End Set
    End Property
    'Prazna granica iza ispisa donjih podataka banka, itd.
    Public Property FakturaGraniceDole() As Boolean
        Get
            ' Plain flag. The setter writes 0 or 1 only.
            If _FakturaGraniceDole = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _FakturaGraniceDole = 1
            Else
                _FakturaGraniceDole = 0
            End If
        End Set
    End Property
    Public Property FakturaGraniceRubovi() As Boolean
        Get
            If _FakturaGraniceRubovi = 1 Then Return True
            ' Any stored value other than 1 reads as False.
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _FakturaGraniceRubovi = 1
            Else
                _FakturaGraniceRubovi = 0
            End If
        End Set
    End Property
    'Ispis praznih mjesta između podataka - firma i kupac
    Public Property FakturaGraniceTop() As Boolean
        Get
            ' Plain flag with no notification.
            If _FakturaGraniceTop = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _FakturaGraniceTop = 1
            Else
                _FakturaGraniceTop = 0
            End If
        End Set
    End Property
    'Ispis praznih mjesta iznad teksta (faktura broj:)
    Public Property FakturaGraniceGore() As Boolean
        Get
            ' Same convention as the other FakturaGranice flags.
            If _FakturaGraniceGore = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _FakturaGraniceGore = 1
            Else
                _FakturaGraniceGore = 0
            End If
        End Set
    End Property
    'Pozcija slike artikla (0)- iza podataka (2)- lijevo (3)- desno
    ''' <summary>
    ''' No range check. Any Integer is stored, including values not listed in the comment above.
    ''' </summary>
    Public Property FakturaArtikliSlikaPozicija() As Integer
        Get
            Return _FakturaArtikliSlikaPozicija
        End Get
        Set(ByVal Value As Integer)
            _FakturaArtikliSlikaPozicija = Value
        End Set
    End Property
    'Pozicija automatske veličine  - 0- manja slika od 200 pixela po visini - 1
    ''' <summary>
    ''' Integer code stored unchecked. It starts at 0.
    ''' </summary>
    Public Property FakturaArtikliSlikaAutoSize() As Integer
        Get
            Return _FakturaArtikliSlikaAutoSize
        End Get
        Set(ByVal Value As Integer)
            _FakturaArtikliSlikaAutoSize = Value
        End Set
    End Property
    'Pozicjioniranje loga (0 - desno, 1 - lijevo)
    ''' <summary>
    ''' Integer code stored unchecked. It starts at 0, which the comment above gives as right.
    ''' </summary>
    Public Property FakturaFooterLogo() As Integer
        Get
            Return _FakturaFooterLogo
        End Get
        Set(ByVal Value As Integer)
            _FakturaFooterLogo = Value
        End Set
    End Property
    ''' <summary>
    ''' Integer code stored without a range check and without notification. No list of codes is
    ''' given for it here.
    ''' </summary>
    Public Property FakturaZaglavljeLogo() As Integer
        Get
            Return _FakturaZaglavljeLogo
        End Get
        Set(ByVal Value As Integer)
            _FakturaZaglavljeLogo = Value
        End Set
    End Property
    'Prikaži broj žiro računa tvrtke
    Public Property FakturaIspisZiroTvrtka() As Boolean
        Get
            ' Plain flag. Of the company contact flags in this group, only FakturaIspisMBTvrtke
            ' notifies.
            If _FakturaIspisZiroTvrtka = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _FakturaIspisZiroTvrtka = 1
            Else
                _FakturaIspisZiroTvrtka = 0
            End If
        End Set
    End Property
    'Prikaži MB tvrtke
    Public Property FakturaIspisMBTvrtke() As Boolean
        Get
            If _FakturaIspisMBTvrtke = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _FakturaIspisMBTvrtke = 1
            Else
                _FakturaIspisMBTvrtke = 0
            End If
            ' The only company contact flag in this group whose setter calls
            ' NotifyPropertyChanged. The others change silently.
            NotifyPropertyChanged("FakturaIspisMBTvrtke")
        End Set
    End Property
    'Prikaži fax tvrtke
    Public Property FakturaIspisFax() As Boolean
        Get
            ' Silent setter, so bound controls are not refreshed when code changes it.
            If _FakturaIspisFax = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _FakturaIspisFax = 1
            Else
                _FakturaIspisFax = 0
            End If
        End Set
    End Property
    'Prikaži telefon tvrtke
    Public Property FakturaIspisTelefon() As Boolean
        Get
            ' Plain flag using the 1-only getter test.
            If _FakturaIspisTelefon = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _FakturaIspisTelefon = 1
            Else
                _FakturaIspisTelefon = 0
            End If
        End Set
    End Property
    'Prikaži mail tvrtke
    Public Property FakturaIspisMail() As Boolean
        Get
            ' Plain flag using the 1-only getter test.
            If _FakturaIspisMail = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _FakturaIspisMail = 1
            Else
                _FakturaIspisMail = 0
            End If
        End Set
    End Property
    'Prikaži mobitel tvrtke
    Public Property FakturaIspisMobitel() As Boolean
        Get
            ' Plain flag without notification.
            If _FakturaIspisMobitel = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _FakturaIspisMobitel = 1
            Else
                _FakturaIspisMobitel = 0
            End If
        End Set
    End Property
    Public Property FakturaIspisKontaktTvrtka() As Boolean
        Get
            ' Plain flag using the 0/1 convention.
            If _FakturaIspisKontaktTvrtka = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _FakturaIspisKontaktTvrtka = 1
            Else
                _FakturaIspisKontaktTvrtka = 0
            End If
        End Set
    End Property
    Public Property FakturaIspisSjedisteTvrtka() As Boolean
        Get
            ' Plain flag using the 0/1 convention.
            If _FakturaIspisSjedisteTvrtka = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _FakturaIspisSjedisteTvrtka = 1
            Else
                _FakturaIspisSjedisteTvrtka = 0
            End If
        End Set
    End Property
    Public Property FakturaIspisSjedisteDrzava() As Boolean
        Get
            ' Independent of FakturaIspisSjedisteTvrtka. Each reads only its own field.
            If _FakturaIspisSjedisteDrzava = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _FakturaIspisSjedisteDrzava = 1
            Else
                _FakturaIspisSjedisteDrzava = 0
            End If
        End Set
    End Property
    Public Property FakturaIspisAdresaTvrtka() As Boolean
        Get
            ' Plain flag without notification.
            If _FakturaIspisAdresaTvrtka = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _FakturaIspisAdresaTvrtka = 1
            Else
                _FakturaIspisAdresaTvrtka = 0
            End If
        End Set
    End Property

    Public Property FakturaIspisNazivTvrtka() As Boolean
        Get
            ' Plain flag without notification.
            If _FakturaIspisNazivTvrtka = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _FakturaIspisNazivTvrtka = 1
            Else
                _FakturaIspisNazivTvrtka = 0
            End If
        End Set
    End Property
    'Ispis OIB-a partnera lijevo prazne vrste
    Public Property FakturaOIBPartnerLijevo() As Boolean
        Get
            ' Invoice-side flag. The quote, order and delivery-note versions that follow each have
            ' their own field.
            If _FakturaOIBPartnerLijevo = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _FakturaOIBPartnerLijevo = 1
            Else
                _FakturaOIBPartnerLijevo = 0
            End If
        End Set
    End Property
    'Ispis OIB-a partnera lijevo prazne vrste
    Public Property PonudaOIBPartnerLijevo() As Boolean
        Get
            ' Quote counterpart with a separate field, so it can differ from the invoice setting.
            If _PonudaOIBPartnerLijevo = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _PonudaOIBPartnerLijevo = 1
            Else
                _PonudaOIBPartnerLijevo = 0
            End If
        End Set
    End Property
    Public Property NarudzbenicaOIBPartnerLijevo() As Boolean
        Get
            ' Order counterpart with a separate field.
            If _NarudzbenicaOIBPartnerLijevo = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _NarudzbenicaOIBPartnerLijevo = 1
            Else
                _NarudzbenicaOIBPartnerLijevo = 0
            End If
        End Set
    End Property
    Public Property OtpremnicaOIBPartnerLijevo() As Boolean
        Get
            ' Delivery-note counterpart with a separate field.
            If _OtpremnicaOIBPartnerLijevo = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _OtpremnicaOIBPartnerLijevo = 1
            Else
                _OtpremnicaOIBPartnerLijevo = 0
            End If
        End Set
    End Property
    'Opcioja automatske veličine LOGA
    Public Property FakturaAutoLogoSize() As Boolean
        Get
            ' This getter uses the opposite test: only 0 is False and any other stored value is
            ' True. A loaded 2 reads as True here but as False in a 1-tested flag such as
            ' FakturaArtikliMjera.
            If _FakturaAutoLogoSize = 0 Then Return False
            Return True
        End Get
        Set(ByVal Value As Boolean)
            ' The setter still writes only 0 or 1, so after any set the two getter tests agree.
            If Value = True Then
                _FakturaAutoLogoSize = 1
            Else
                _FakturaAutoLogoSize = 0
            End If
        End Set
    End Property
    'Opcioja automatske veličine PECATa
    Public Property FakturaAutoPecatSize() As Boolean
        Get
            ' Zero-tested getter: any non-zero stored value reads as True.
            If _FakturaAutoPecatSize = 0 Then Return False
            Return True
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _FakturaAutoPecatSize = 1
            Else
                _FakturaAutoPecatSize = 0
            End If
        End Set
    End Property
    Public Property FakturaIspisNakonUnosa() As Boolean
        Get
            ' Zero-tested getter, so a non-zero value from outside these setters turns this option
            ' on.
            If _FakturaIspisNakonUnosa = 0 Then Return False
            Return True
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _FakturaIspisNakonUnosa = 1
            Else
                _FakturaIspisNakonUnosa = 0
            End If
        End Set
    End Property
    'Stil teksta u zaglavlju, pravo, kurziv ...
    ''' <summary>
    ''' Style code stored unchecked. It starts at 0.
    ''' </summary>
    Public Property FakturaZaglavljeTekst() As Integer
        Get
            Return _FakturaZaglavljeTekst
        End Get
        Set(ByVal Value As Integer)
            _FakturaZaglavljeTekst = Value
        End Set
    End Property
    'Dodatni tekst na računima
    ''' <summary>
    ''' Kept as a raw Byte, not behind a Boolean, so any value from 0 to 255 passes through
    ''' unchanged.
    ''' </summary>
    Public Property RacunR1() As Byte
        Get
            Return _RacunR1
        End Get
        Set(ByVal Value As Byte)
            _RacunR1 = Value
        End Set
    End Property
    Public Property RacunTXTDodatni() As String
        Get
            Return _RacunTXTDodatni
        End Get
        Set(ByVal Value As String)
            _RacunTXTDodatni = Value
        End Set
    End Property
    Public Property FakturaPredujamTekstPrijeArtikala() As String
        Get
            Return _FakturaPredujamTekstPrijeArtikala
        End Get
        Set(ByVal Value As String)
            _FakturaPredujamTekstPrijeArtikala = Value
        End Set
    End Property
    Public Property FakturaPredujamTekstPoslijeArtikala() As String
        Get
            Return _FakturaPredujamTekstPoslijeArtikala
        End Get
        Set(ByVal Value As String)
            _FakturaPredujamTekstPoslijeArtikala = Value
        End Set
    End Property
    'Broj kolona kod ispisa računa
    Public Function FakturaPredujamBrojKolona() As Integer
        ' The count starts at 5 fixed columns. Each optional column adds 1 only when its backing
        ' field is exactly 1.
        Dim BrojKolona As Integer = 5
        ' This field has no Boolean wrapper in this file. It is read directly, and
        ' FakturaBrojKolona does not read it.
        If _RedniBrojeviArtikliFaktura = 1 Then
            BrojKolona += 1
        End If
        If _FakturaArtikliMjera = 1 Then
            BrojKolona += 1
        End If
        ' Along with FakturaArtikliMjera and FakturaArtikliSifra, the tax-rate column is counted
        ' here as well as in FakturaBrojKolona.
        If _FakturaArtikliPoreznaStopa = 1 Then
            BrojKolona += 1
        End If
        If _FakturaArtikliSifra = 1 Then
            BrojKolona += 1
        End If
        ' The result ranges from 5 with every option off to 9 with all four on. For example, row
        ' numbers, unit and tax rate on with code off gives 5 + 3 = 8.
        Return BrojKolona
    End Function
    Public Function FakturaBrojKolona() As Integer
        ' The base of 6 includes the price and amount columns, which are taken away below when
        ' turned off. Every other optional column is added on top.
        Dim BrojKolona As Integer = 6 'Opisano, količina, cijena, iznos
        ' Subtracts only when the field is exactly 0, while the additions below need exactly 1. A
        ' value of 2 neither removes nor adds a column.
        If _FakturaArtikliCijena = 0 Then BrojKolona -= 1
        If _FakturaArtikliIznos = 0 Then BrojKolona -= 1
        ' _FakturaArtikliCijenaRabat and _FakturaArtikliRabatPosto have no property in this file.
        ' They are read only as raw fields.
        If _FakturaArtikliCijenaRabat = 1 Then BrojKolona += 1
        If _FakturaArtikliKataloski = 1 Then BrojKolona += 1
        If _FakturaArtikliMjera = 1 Then BrojKolona += 1
        'Rabati i popusti
        If _FakturaArtikliRabatKN = 1 Then BrojKolona += 1
        ' Percentage rebate and percentage discount each add their own column, independent of the
        ' amount versions.
        If _FakturaArtikliRabatPosto = 1 Then BrojKolona += 1
        If _FakturaArtikliPopust = 1 Then BrojKolona += 1
        If _FakturaArtikliPopustPosto = 1 Then BrojKolona += 1
        If _FakturaArtikliPoreznaStopa = 1 Then BrojKolona += 1
        If _FakturaArtikliSifra = 1 Then BrojKolona += 1
        ' The result ranges from 4, with price and amount off and nothing else on, to 15, with
        ' both kept and all nine additions on. For example, price and amount on plus unit, rebate
        ' amount and tax rate gives 6 + 3 = 9.
        Return BrojKolona
    End Function
    Public Property FakturaLOGO() As Boolean
        Get
            ' Zero-tested getter, so any non-zero stored value shows the logo.
            If _FakturaLOGO = 0 Then Return False
            Return True
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _FakturaLOGO = 1
            Else
                _FakturaLOGO = 0
            End If
        End Set
    End Property

    'Uključiti prikaz sata
    Public Property FakturaIspisSatMinuta() As Boolean
        Get
            ' Zero-tested like FakturaLOGO.
            If _FakturaIspisSatMinuta = 0 Then Return False
            Return True
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _FakturaIspisSatMinuta = 1
            Else
                _FakturaIspisSatMinuta = 0
            End If
        End Set
    End Property
    Public Property FakturaIspisFiskal() As Boolean
        Get
            ' Zero-tested getter. The setter writes 0 or 1.
            If _FakturaIspisFiskal = 0 Then Return False
            Return True
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _FakturaIspisFiskal = 1
            Else
                _FakturaIspisFiskal = 0
            End If
        End Set
    End Property
    'LOGO dole, ako je uključen -> footer.. inače nema smisla
    Public Property FakturaLOGO_DOLE() As Boolean
        Get
            ' Zero-tested getter. This class does not link it to FakturaLOGO, so either can be set
            ' alone.
            If _FakturaLOGO_DOLE = 0 Then Return False
            Return True
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _FakturaLOGO_DOLE = 1
            Else
                _FakturaLOGO_DOLE = 0
            End If
        End Set
    End Property
    Public Property FakturaDoleAutoLogoSize() As Boolean
        Get
            ' Zero-tested getter for the lower logo's auto-size option.
            If _FakturaDoleAutoLogoSize = 0 Then Return False
            Return True
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _FakturaDoleAutoLogoSize = 1
            Else
                _FakturaDoleAutoLogoSize = 0
            End If
        End Set
    End Property
    Public Property FakturaPECAT() As Boolean
        Get
            ' Zero-tested getter. The stamp size and position properties below are stored whatever
            ' this flag is.
            If _FakturaPECAT = 0 Then Return False
            Return True
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _FakturaPECAT = 1
            Else
                _FakturaPECAT = 0
            End If
        End Set
    End Property

    'Datum otpreme - uključen ispis ili ne
    Public Property FakturaDatumOtprema() As Boolean
        Get
            ' Zero-tested getter.
            If _FakturaDatumOtprema = 0 Then Return False
            Return True
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _FakturaDatumOtprema = 1
            Else
                _FakturaDatumOtprema = 0
            End If
        End Set
    End Property


    Public Property FakturaPecatPozicija() As Integer
        Get
            ' Integer position code stored unchecked. No code list is given for it here.
            Return _FakturaPecatPozicija
        End Get
        Set(ByVal Value As Integer)
            _FakturaPecatPozicija = Value
        End Set
    End Property
    'Pečat sirina
    Public Property FakturaPecatSirina() As Decimal
        Get
            Return _FakturaPecatSirina
        End Get
        Set(ByVal Value As Decimal)
            _FakturaPecatSirina = Value
            ' Notifies after storing, including when the value does not change. The literal must
            ' match the property name.
            NotifyPropertyChanged("FakturaPecatSirina")
        End Set
    End Property
    'Pečat visina
    Public Property FakturaPecatVisina() As Decimal
        Get
            Return _FakturaPecatVisina
        End Get
        Set(ByVal Value As Decimal)
            _FakturaPecatVisina = Value
            ' Same store-then-notify order as FakturaPecatSirina.
            NotifyPropertyChanged("FakturaPecatVisina")
        End Set
    End Property
    'Pozcija načina plaćanja na fakturi
    Public Property FakturaNacinPlacanjaPozicija() As Integer
        Get
            ' Integer code stored unchecked and not linked to the FakturaNacinPlacanja flag.
            Return _FakturaNacinPlacanjaPozicija
        End Get
        Set(ByVal Value As Integer)
            _FakturaNacinPlacanjaPozicija = Value
        End Set
    End Property
    Public Property FakturaNacinPlacanja() As Boolean
        Get
            ' 1-tested getter, independent of FakturaNacinPlacanjaPozicija.
            If _FakturaNacinPlacanja = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _FakturaNacinPlacanja = 1
            Else
                _FakturaNacinPlacanja = 0
            End If
        End Set
    End Property
    Public Property FakturaUkupnoBold() As Boolean
        Get
            ' Plain 1-tested flag.
            If _FakturaUkupnoBold = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _FakturaUkupnoBold = 1
            Else
                _FakturaUkupnoBold = 0
            End If
        End Set
    End Property


    Public Property FakturaArtikliDodatnoCrtaBoja() As System.Drawing.Color
        Get
            ' Colour for the extra-text line, stored separately from
            ' FakturaArtikliDodatnoCrtaSirina.
            Return _FakturaArtikliDodatnoCrtaBoja
        End Get
        Set(ByVal Value As System.Drawing.Color)
            _FakturaArtikliDodatnoCrtaBoja = Value
        End Set
    End Property

#End Region


#Region "Otpremnica"
    Public Property OtpremnicaRedosljedNazivSifra() As Byte
        Get
            ' Raw Byte stored as given, so any value from 0 to 255 passes through. No code list is
            ' given for it here.
            Return _OtpremnicaRedosljedNazivSifra
        End Get
        Set(ByVal Value As Byte)
            _OtpremnicaRedosljedNazivSifra = Value
        End Set
    End Property

    Public Property OtpremnicaMargine() As Boolean
        Get
            ' Zero-tested getter, so any non-zero stored value reads as True.
            If _OtpremnicaMargine = 0 Then Return False
            Return True
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _OtpremnicaMargine = 1
            Else
                _OtpremnicaMargine = 0
            End If
            ' Assigning the derived property is done only to run its setter, which raises the
            ' NotOtpremnicaMargine notification. The True passed in is ignored. No notification is
            ' raised under the name OtpremnicaMargine itself.
            NotOtpremnicaMargine = True
        End Set
    End Property
    Public Property NotOtpremnicaMargine() As Boolean
        Get
            ' Computed on each read as the inverse of OtpremnicaMargine, so it has no field of its
            ' own and cannot drift out of step.
            Return Not OtpremnicaMargine
        End Get
        Set(ByVal Value As Boolean)
            ' Value is ignored. Setting this property from outside changes nothing and only raises
            ' the notification.
            NotifyPropertyChanged("NotOtpremnicaMargine")
        End Set
    End Property
    Public Property OtpremnicaFontNaslov() As Font
        Get
            ' Returns the stored reference, so the caller and this object share one Font instance.
            Return _OtpremnicaFontNaslov
        End Get
        Set(ByVal Value As Font)
            ' Keeps the reference passed in without copying it.
            _OtpremnicaFontNaslov = Value
        End Set
    End Property
    Public Property OtpremnicaBojaNaslov() As System.Drawing.Color
        Get
            Return _OtpremnicaBojaNaslov
        End Get
        Set(ByVal Value As System.Drawing.Color)
            _OtpremnicaBojaNaslov = Value
        End Set
    End Property

    Public Property OtpremnicaHeaderLinijaIspodWidth() As Integer
        Get
            ' Integer line width stored unchecked, so 0 or a negative value is kept.
            Return _OtpremnicaHeaderLinijaIspodWidth
        End Get
        Set(ByVal Value As Integer)
            _OtpremnicaHeaderLinijaIspodWidth = Value
        End Set
    End Property
    Public Property OtpremnicaHeaderLinijaIspodBoja() As System.Drawing.Color
        Get
            ' Colour for the header underline, stored apart from the on/off flag and the width.
            Return _OtpremnicaHeaderLinijaIspodBoja
        End Get
        Set(ByVal Value As System.Drawing.Color)
            _OtpremnicaHeaderLinijaIspodBoja = Value
        End Set
    End Property

    Public Property OtpremnicaHeaderLinijaIspod() As Boolean
        Get
            ' 1-tested flag. Width and colour are kept whether it is on or off.
            If _OtpremnicaHeaderLinijaIspod = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _OtpremnicaHeaderLinijaIspod = 1
            Else
                _OtpremnicaHeaderLinijaIspod = 0
            End If
        End Set
    End Property
    'Datum otpreme, ispisati i sat/minuta ili ne
    Public Property OtpremnicaDatumSatMinuta() As Boolean
        Get
            ' Plain 1-tested flag without notification.
            If _OtpremnicaDatumSatMinuta = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _OtpremnicaDatumSatMinuta = 1
            Else
                _OtpremnicaDatumSatMinuta = 0
            End If
        End Set
    End Property
    'Prikazivat mjesto i datum ?
    Public Property SjedisteDatumOtpremnica() As Boolean
        Get
            ' Plain 1-tested flag without notification.
            If _SjedisteDatumOtpremnica = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _SjedisteDatumOtpremnica = 1
            Else
                _SjedisteDatumOtpremnica = 0
            End If
        End Set
    End Property
    'Poravnanje primatelja
    ''' <summary>
    ''' Alignment code stored unchecked. It starts at 0.
    ''' </summary>
    Public Property OtpremnicaPrimateljAlajn() As Integer
        Get
            Return _OtpremnicaPrimateljAlajn
        End Get
        Set(ByVal Value As Integer)
            _OtpremnicaPrimateljAlajn = Value
        End Set
    End Property

    Public Property OtpremnicaFooterZiro() As Boolean
        Get
            ' Plain 1-tested flag. Each footer item on the delivery note has its own field.
            If _OtpremnicaFooterZiro = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _OtpremnicaFooterZiro = 1
            Else
                _OtpremnicaFooterZiro = 0
            End If
        End Set
    End Property
    Public Property OtpremnicaFooterBanka() As Boolean
        Get
            ' Plain 1-tested flag, independent of OtpremnicaFooterZiro.
            If _OtpremnicaFooterBanka = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _OtpremnicaFooterBanka = 1
            Else
                _OtpremnicaFooterBanka = 0
            End If
        End Set
    End Property

    Public Property OtpremnicaRazmakZaglavljePrimatelj() As Decimal
        Get
            ' Decimal spacing stored unchecked, so negative values pass through.
            Return _OtpremnicaRazmakZaglavljePrimatelj
        End Get
        Set(ByVal Value As Decimal)
            _OtpremnicaRazmakZaglavljePrimatelj = Value
        End Set
    End Property

    Public Property OtpremnicaRazmakNaslov() As Decimal
        Get
            ' Stored as given, like the other delivery-note spacings.
            Return _OtpremnicaRazmakNaslov
        End Get
        Set(ByVal Value As Decimal)
            _OtpremnicaRazmakNaslov = Value
        End Set
    End Property

    Public Property OtpremnicaRazmakNakonContent() As Decimal
        Get
            ' Stored as given, like the other delivery-note spacings.
            Return _OtpremnicaRazmakNakonContent
        End Get
        Set(ByVal Value As Decimal)
            _OtpremnicaRazmakNakonContent = Value
        End Set
    End Property

    Public Property NaslovOtpremnicaMalo() As String
        Get
            ' String stored and returned as given, with no trimming or empty check.
            Return _NaslovOtpremnicaMalo
        End Get
        Set(ByVal Value As String)
            _NaslovOtpremnicaMalo = Value
        End Set
    End Property
    'fAXTVRTKE
    Public Property OtpremnicaFooterFax() As Boolean
        Get
            ' Plain 1-tested flag without notification.
            If _OtpremnicaFooterFax = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _OtpremnicaFooterFax = 1
            Else
                _OtpremnicaFooterFax = 0
            End If
        End Set
    End Property

    Public Property OtpremnicaBojaContent() As System.Drawing.Color
        Get
            ' Colour stored as given. The getter returns a copy of the structure.
            Return _OtpremnicaBojaContent
        End Get
        Set(ByVal Value As System.Drawing.Color)
            _OtpremnicaBojaContent = Value
        End Set
    End Property
    Public Property OtpremnicaFooterWeb() As Boolean
        Get
            ' Plain 1-tested flag.
            If _OtpremnicaFooterWeb = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _OtpremnicaFooterWeb = 1
            Else
                _OtpremnicaFooterWeb = 0
            End If
        End Set
    End Property
    Public Property OtpremnicaFooterEmail() As Boolean
        Get
            ' Plain 1-tested flag.
            If _OtpremnicaFooterEmail = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _OtpremnicaFooterEmail = 1
            Else
                _OtpremnicaFooterEmail = 0
            End If
        End Set
    End Property
    Public Property OtpremnicaFooterDrzava() As Boolean
        Get
            ' Plain 1-tested flag.
            If _OtpremnicaFooterDrzava = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _OtpremnicaFooterDrzava = 1
            Else
                _OtpremnicaFooterDrzava = 0
            End If
        End Set
    End Property
    Public Property OtpremnicaFooterMobitel() As Boolean
        Get
            ' Plain 1-tested flag, the last of the delivery-note footer items. Like the others,
            ' its setter writes only 0 or 1.
            If _OtpremnicaFooterMobitel = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _OtpremnicaFooterMobitel = 1
            Else
                _OtpremnicaFooterMobitel = 0
            End If
        End Set
    End Property

#End Region
End Class
