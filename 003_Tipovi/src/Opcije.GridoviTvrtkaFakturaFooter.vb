' Holds one operator's saved options: grid column layouts, sort columns and directions, company
' identity text, and the colours, fonts, spacing and switches that shape printed invoices. Nearly
' every property reads and writes one backing field directly, with no validation. Many on/off
' options are kept as 0/1 numbers behind Boolean properties. Their getters test the number in
' three different ways (equal to 0, greater than 0, or equal to 1), so an unusual stored value can
' read differently from one property to the next. Change notifications are raised only for
' NotFakturaMargine and the three DokumentUnos flags.
Imports System.ComponentModel
Imports System.Drawing
Imports Microsoft.VisualBasic
Partial Public Class OpcijeOperater
    Implements INotifyPropertyChanged


    ''' <summary>
    ''' Each grid has up to three opaque strings: which columns are visible, the column widths, and
    ''' a general grid string. They are stored exactly as given, with no parsing or checks here.
    ''' Whoever writes them must use the same format as the code that reads them back. For this
    ''' grid, only the visible-columns string appears in this group.
    ''' </summary>
    Public Property DostavniceDobavljacaGridKolonaVidljive() As String
        Get
            Return _DostavniceDobavljacaGridKolonaVidljive
        End Get
        Set(ByVal value As String)
            _DostavniceDobavljacaGridKolonaVidljive = value
        End Set
    End Property
    ''' <summary>
    ''' The property name puts Sirine before Kolona, but its field is _NarudzbeniceGridKolonaSirine,
    ''' with the words the other way round. A text search for one spelling will not find the other.
    ''' The same swap is used for every grid's widths property below.
    ''' </summary>
    Public Property NarudzbeniceGridSirineKolona() As String
        Get
            Return _NarudzbeniceGridKolonaSirine
        End Get
        Set(ByVal value As String)
            _NarudzbeniceGridKolonaSirine = value
        End Set
    End Property
    ''' <summary>
    ''' Holds the general layout string for the Narudzbenice grid. It is separate from the widths
    ''' and visibility strings, so resetting one of them leaves the other two unchanged.
    ''' </summary>
    Public Property NarudzbeniceGrid() As String
        Get
            Return _NarudzbeniceGrid
        End Get
        Set(ByVal value As String)
            _NarudzbeniceGrid = value
        End Set
    End Property
    Public Property NarudzbeniceGridKolonaVidljive() As String
        Get
            Return _NarudzbeniceGridKolonaVidljive
        End Get
        Set(ByVal value As String)
            _NarudzbeniceGridKolonaVidljive = value
        End Set
    End Property

    ''' <summary>
    ''' The customer-returns grid uses the same trio of strings as the order grid: widths, visible
    ''' columns and a general string. Each one maps to its own field, so the three can be saved or
    ''' reset independently.
    ''' </summary>
    Public Property PovratniceKupcaGridSirineKolona() As String
        Get
            Return _PovratniceKupcaGridKolonaSirine
        End Get
        Set(ByVal value As String)
            _PovratniceKupcaGridKolonaSirine = value
        End Set
    End Property
    Public Property PovratniceKupcaGridKolonaVidljive() As String
        Get
            Return _PovratniceKupcaGridKolonaVidljive
        End Get
        Set(ByVal value As String)
            _PovratniceKupcaGridKolonaVidljive = value
        End Set
    End Property
    ''' <summary>
    ''' The general layout string for the customer-returns grid. Nothing checks that it matches the
    ''' widths or visibility strings stored next to it.
    ''' </summary>
    Public Property PovratniceKupcaGrid() As String
        Get
            Return _PovratniceKupcaGrid
        End Get
        Set(ByVal value As String)
            _PovratniceKupcaGrid = value
        End Set
    End Property
    ''' <summary>
    ''' The supplier-returns grid settings follow the same pattern. The widths property again reads
    ''' the field whose name ends in KolonaSirine.
    ''' </summary>
    Public Property PovratniceDobavljacuGridSirineKolona() As String
        Get
            Return _PovratniceDobavljacuGridKolonaSirine
        End Get
        Set(ByVal value As String)
            _PovratniceDobavljacuGridKolonaSirine = value
        End Set
    End Property
    Public Property PovratniceDobavljacuGridKolonaVidljive() As String
        Get
            Return _PovratniceDobavljacuGridKolonaVidljive
        End Get
        Set(ByVal value As String)
            _PovratniceDobavljacuGridKolonaVidljive = value
        End Set
    End Property
    Public Property PovratniceDobavljacuGrid() As String
        Get
            Return _PovratniceDobavljacuGrid
        End Get
        Set(ByVal value As String)
            _PovratniceDobavljacuGrid = value
        End Set
    End Property
    ''' <summary>
    ''' The services grid stores the same three strings. An empty or null value is stored as is, so
    ''' the code that reads it must handle having no saved layout.
    ''' </summary>
    Public Property UslugeGridSirineKolona() As String
        Get
            Return _UslugeGridKolonaSirine
        End Get
        Set(ByVal value As String)
            _UslugeGridKolonaSirine = value
        End Set
    End Property
    Public Property UslugeGridKolonaVidljive() As String
        Get
            Return _UslugeGridKolonaVidljive
        End Get
        Set(ByVal value As String)
            _UslugeGridKolonaVidljive = value
        End Set
    End Property
    Public Property UslugeGrid() As String
        Get
            Return _UslugeGrid
        End Get
        Set(ByVal value As String)
            _UslugeGrid = value
        End Set
    End Property
    ''' <summary>
    ''' The articles grid settings. Its sort column and direction are stored as separate Byte
    ''' properties further down (ArtikliSortKolona and ArtikliSortDirection).
    ''' </summary>
    Public Property ArtikliGridSirineKolona() As String
        Get
            Return _ArtikliGridKolonaSirine
        End Get
        Set(ByVal value As String)
            _ArtikliGridKolonaSirine = value
        End Set
    End Property
    Public Property ArtikliGridKolonaVidljive() As String
        Get
            Return _ArtikliGridKolonaVidljive
        End Get
        Set(ByVal value As String)
            _ArtikliGridKolonaVidljive = value
        End Set
    End Property
    Public Property ArtikliGrid() As String
        Get
            Return _ArtikliGrid
        End Get
        Set(ByVal value As String)
            _ArtikliGrid = value
        End Set
    End Property
    ''' <summary>
    ''' The partner grid's widths string. Its visibility and general strings come a few properties
    ''' later, after the two SifreProizvoda entries.
    ''' </summary>
    Public Property PartneriGridSirineKolona() As String
        Get
            Return _PartneriGridKolonaSirine
        End Get
        Set(ByVal value As String)
            _PartneriGridKolonaSirine = value
        End Set
    End Property
    ''' <summary>
    ''' Unlike the others, these two SifreProizvoda settings have no Grid in their names. They still
    ''' keep the same visible-columns and widths pair, and the widths property again reads a field
    ''' with the words swapped.
    ''' </summary>
    Public Property SifreProizvodaKolonaVidljive() As String
        Get
            Return _SifreProizvodaKolonaVidljive
        End Get
        Set(ByVal value As String)
            _SifreProizvodaKolonaVidljive = value
        End Set
    End Property
    Public Property SifreProizvodaSirineKolona() As String
        Get
            Return _SifreProizvodaKolonaSirine
        End Get
        Set(ByVal value As String)
            _SifreProizvodaKolonaSirine = value
        End Set
    End Property
    ''' <summary>
    ''' The visible-columns string for the partner grid. It belongs with PartneriGridSirineKolona
    ''' above and PartneriGrid below.
    ''' </summary>
    Public Property PartneriGridKolonaVidljive() As String
        Get
            Return _PartneriGridKolonaVidljive
        End Get
        Set(ByVal value As String)
            _PartneriGridKolonaVidljive = value
        End Set
    End Property
    Public Property PartneriGrid() As String
        Get
            Return _PartneriGrid
        End Get
        Set(ByVal value As String)
            _PartneriGrid = value
        End Set
    End Property
    ''' <summary>
    ''' Sort settings are Byte values, so only 0 through 255 can be stored. If a caller converts a
    ''' larger or negative number to Byte, Visual Basic throws an OverflowException before the
    ''' setter runs. Each document list has its own pair of values: a column and a direction.
    ''' </summary>
    Public Property UlazniRacuniSortKolona() As Byte
        Get
            Return _UlazniRacuniSortKolona
        End Get
        Set(ByVal value As Byte)
            _UlazniRacuniSortKolona = value
        End Set
    End Property

    ''' <summary>
    ''' The direction and column for Dostavnice sorting are kept apart. Restoring a saved sort means
    ''' setting both, because nothing here keeps the pair in step.
    ''' </summary>
    Public Property DostavniceDobavljacaSortDirection() As Byte
        Get
            Return _DostavniceDobavljacaSortDirection
        End Get
        Set(ByVal value As Byte)
            _DostavniceDobavljacaSortDirection = value
        End Set
    End Property
    Public Property DostavniceDobavljacaSortKolona() As Byte
        Get
            Return _DostavniceDobavljacaSortKolona
        End Get
        Set(ByVal value As Byte)
            _DostavniceDobavljacaSortKolona = value
        End Set
    End Property
    ''' <summary>
    ''' This is the second half of the UlazniRacuni sort pair; its column is stored in
    ''' UlazniRacuniSortKolona above. The code stores the direction as a raw byte and does not
    ''' interpret it.
    ''' </summary>
    Public Property UlazniRacuniSortDirection() As Byte
        Get
            Return _UlazniRacuniSortDirection
        End Get
        Set(ByVal value As Byte)
            _UlazniRacuniSortDirection = value
        End Set
    End Property

    ''' <summary>
    ''' The Otpremnice sort column. Like every sort setting here, it is stored without any check
    ''' against how many columns the grid has.
    ''' </summary>
    Public Property OtpremniceSortKolona() As Byte
        Get
            Return _OtpremniceSortKolona
        End Get
        Set(ByVal value As Byte)
            _OtpremniceSortKolona = value
        End Set
    End Property

    Public Property OtpremniceSortDirection() As Byte
        Get
            Return _OtpremniceSortDirection
        End Get
        Set(ByVal value As Byte)
            _OtpremniceSortDirection = value
        End Set
    End Property

    ''' <summary>
    ''' The Narudzbenice sort column and direction, stored as two independent bytes.
    ''' </summary>
    Public Property NarudzbeniceSortKolona() As Byte
        Get
            Return _NarudzbeniceSortKolona
        End Get
        Set(ByVal value As Byte)
            _NarudzbeniceSortKolona = value
        End Set
    End Property
    Public Property NarudzbeniceSortDirection() As Byte
        Get
            Return _NarudzbeniceSortDirection
        End Get
        Set(ByVal value As Byte)
            _NarudzbeniceSortDirection = value
        End Set
    End Property
    ''' <summary>
    ''' The Ponude sort pair follows the same column-then-direction layout.
    ''' </summary>
    Public Property PonudeSortKolona() As Byte
        Get
            Return _PonudeSortKolona
        End Get
        Set(ByVal value As Byte)
            _PonudeSortKolona = value
        End Set
    End Property
    Public Property PonudeSortDirection() As Byte
        Get
            Return _PonudeSortDirection
        End Get
        Set(ByVal value As Byte)
            _PonudeSortDirection = value
        End Set
    End Property

    ''' <summary>
    ''' The Fakture sort pair. It is separate from UlazniRacuniSortKolona, so incoming and outgoing
    ''' invoice lists each remember their own sort.
    ''' </summary>
    Public Property FaktureSortKolona() As Byte
        Get
            Return _FaktureSortKolona
        End Get
        Set(ByVal value As Byte)
            _FaktureSortKolona = value
        End Set
    End Property
    Public Property FaktureSortDirection() As Byte
        Get
            Return _FaktureSortDirection
        End Get
        Set(ByVal value As Byte)
            _FaktureSortDirection = value
        End Set
    End Property

    ''' <summary>
    ''' The Artikli and Usluge sort settings are interleaved: the two columns come first, then the
    ''' two directions. Each property still maps only to the field with its own name.
    ''' </summary>
    Public Property ArtikliSortKolona() As Byte
        Get
            Return _ArtikliSortKolona
        End Get
        Set(ByVal value As Byte)
            _ArtikliSortKolona = value
        End Set
    End Property
    Public Property UslugeSortKolona() As Byte
        Get
            Return _UslugeSortKolona
        End Get
        Set(ByVal value As Byte)
            _UslugeSortKolona = value
        End Set
    End Property
    Public Property ArtikliSortDirection() As Byte
        Get
            Return _ArtikliSortDirection
        End Get
        Set(ByVal value As Byte)
            _ArtikliSortDirection = value
        End Set
    End Property
    Public Property UslugeSortDirection() As Byte
        Get
            Return _UslugeSortDirection
        End Get
        Set(ByVal value As Byte)
            _UslugeSortDirection = value
        End Set
    End Property
    ''' <summary>
    ''' These Integer settings for invoice and incoming-invoice lists are stored as plain numbers.
    ''' They are not turned into Booleans the way the Faktura flags further down are. Any Integer
    ''' value is accepted.
    ''' </summary>
    Public Property FaktureKolonaRazlika() As Integer
        Get
            Return _FaktureKolonaRazlika
        End Get
        Set(ByVal value As Integer)
            _FaktureKolonaRazlika = value
        End Set
    End Property
    Public Property FaktureKolonaPlaceno() As Integer
        Get
            Return _FaktureKolonaPlaceno
        End Get
        Set(ByVal value As Integer)
            _FaktureKolonaPlaceno = value
        End Set
    End Property
    Public Property UlazneFaktureKolonaRazlika() As Integer
        Get
            Return _UlazneFaktureKolonaRazlika
        End Get
        Set(ByVal value As Integer)
            _UlazneFaktureKolonaRazlika = value
        End Set
    End Property
    Public Property UlazneFaktureKolonaPlaceno() As Integer
        Get
            Return _UlazneFaktureKolonaPlaceno
        End Get
        Set(ByVal value As Integer)
            _UlazneFaktureKolonaPlaceno = value
        End Set
    End Property
    ''' <summary>
    ''' Only the incoming-invoice list has a Prodaja column setting. Outgoing invoices have Razlika
    ''' and Placeno only.
    ''' </summary>
    Public Property UlazneFaktureKolonaProdaja() As Integer
        Get
            Return _UlazneFaktureKolonaProdaja
        End Get
        Set(ByVal value As Integer)
            _UlazneFaktureKolonaProdaja = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as a raw Integer with no Boolean wrapper. PlacanjeDetaljno, by contrast, is also
    ''' exposed as PlacanjeDetaljnoBool below.
    ''' </summary>
    Public Property PlacanjeUlazneDetaljno() As Integer
        Get
            Return _PlacanjeUlazneDetaljno
        End Get
        Set(ByVal value As Integer)
            _PlacanjeUlazneDetaljno = value
        End Set
    End Property
    ''' <summary>
    ''' Two Integer system settings for invoices and delivery notes. They are stored as given, and
    ''' nothing here limits their range.
    ''' </summary>
    Public Property FaktureSustav() As Integer
        Get
            Return _FaktureSustav
        End Get
        Set(ByVal value As Integer)
            _FaktureSustav = value
        End Set
    End Property
    Public Property DostavniceSustav() As Integer
        Get
            Return _DostavniceSustav
        End Get
        Set(ByVal value As Integer)
            _DostavniceSustav = value
        End Set
    End Property
    ''' <summary>
    ''' Shares its backing field _PlacanjeDetaljno with PlacanjeDetaljnoBool. Writing either
    ''' property changes what the other returns.
    ''' </summary>
    Public Property PlacanjeDetaljno() As Integer
        Get
            Return _PlacanjeDetaljno
        End Get
        Set(ByVal value As Integer)
            _PlacanjeDetaljno = value
        End Set
    End Property
    ''' <summary>
    ''' CategoryAttribute puts this property under the heading Opcija when it is shown in a
    ''' PropertyGrid. It gives a Boolean view of the same field as PlacanjeDetaljno.
    ''' </summary>
    <CategoryAttribute("Opcija")> Public Property PlacanjeDetaljnoBool() As Boolean
        Get
            ' Any non-zero value reads as True. For example, PlacanjeDetaljno = 5 makes this
            ' return True.
            If _PlacanjeDetaljno = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(ByVal value As Boolean)
            ' The setter writes only 1 or 0. If PlacanjeDetaljno held 5 and this property is set
            ' to True, the field becomes 1, and the original 5 is lost.
            If value = True Then
                _PlacanjeDetaljno = 1
            Else
                _PlacanjeDetaljno = 0
            End If
        End Set
    End Property
    ''' <summary>
    ''' Stores a text value used with article names. This code does not trim it or check it for
    ''' null.
    ''' </summary>
    Public Property DodajUArtikalNazivTekst() As String
        Get
            Return _DodajUArtikalNazivTekst
        End Get
        Set(ByVal value As String)
            _DodajUArtikalNazivTekst = value
        End Set
    End Property


    ''' <summary>
    ''' Company identity strings for printed documents. Each is stored as given, with no format or
    ''' length checks, so empty or malformed values reach the code that prints them unchanged.
    ''' </summary>
    Public Property SWIFT() As String
        Get
            Return _SWIFT
        End Get
        Set(ByVal value As String)
            _SWIFT = value
        End Set
    End Property

    Public Property OdgovornaOsoba() As String
        Get
            Return _OdgovornaOsoba
        End Get
        Set(ByVal value As String)
            _OdgovornaOsoba = value
        End Set
    End Property
    Public Property PDV_ID() As String
        Get
            Return _PDV_ID
        End Get
        Set(ByVal value As String)
            _PDV_ID = value
        End Set
    End Property

    Public Property TemeljniKapital() As String
        Get
            Return _TemeljniKapital
        End Get
        Set(ByVal value As String)
            _TemeljniKapital = value
        End Set
    End Property
    Public Property MBS() As String
        Get
            Return _MBS
        End Get
        Set(ByVal value As String)
            _MBS = value
        End Set
    End Property


    ''' <summary>
    ''' OIB and MB are two separate fields. Setting one does not fill in or check the other.
    ''' </summary>
    Public Property OIB() As String
        Get
            Return _OIB
        End Get
        Set(ByVal value As String)
            _OIB = value
        End Set
    End Property
    Public Property MB() As String
        Get
            Return _MB
        End Get
        Set(ByVal value As String)
            _MB = value
        End Set
    End Property
    ''' <summary>
    ''' Two free-form extra text slots, Dodatno and Dodatno1, each with its own independent field.
    ''' </summary>
    Public Property Dodatno() As String
        Get
            Return _Dodatno
        End Get
        Set(ByVal value As String)
            _Dodatno = value
        End Set
    End Property
    Public Property Dodatno1() As String
        Get
            Return _Dodatno1
        End Get
        Set(ByVal value As String)
            _Dodatno1 = value
        End Set
    End Property
    Public Property Sjediste() As String
        Get
            Return _Sjediste
        End Get
        Set(ByVal value As String)
            _Sjediste = value
        End Set
    End Property
    Public Property Drzava() As String
        Get
            Return _Drzava
        End Get
        Set(ByVal value As String)
            _Drzava = value
        End Set
    End Property
    Public Property Adresa() As String
        Get
            Return _Adresa
        End Get
        Set(ByVal value As String)
            _Adresa = value
        End Set
    End Property
    Public Property DevizniRacun() As String
        Get
            Return _DevizniRacun
        End Get
        Set(ByVal value As String)
            _DevizniRacun = value
        End Set
    End Property
    ''' <summary>
    ''' IBAN and IBAN1 are two independent account slots. Changing the first leaves the second
    ''' untouched.
    ''' </summary>
    Public Property IBAN() As String
        Get
            Return _IBAN
        End Get
        Set(ByVal value As String)
            _IBAN = value
        End Set
    End Property
    Public Property IBAN1() As String
        Get
            Return _IBAN1
        End Get
        Set(ByVal value As String)
            _IBAN1 = value
        End Set
    End Property
    ''' <summary>
    ''' The mapping here is inverted compared with the other flags: a stored 0 means True and 1
    ''' means False. Any other non-zero value, such as 2, also reads as False. Code that writes
    ''' _ToolStripDockDdesno directly must use this reversed meaning.
    ''' </summary>
    Public Property ToolStripDockDesno() As Boolean
        Get
            If _ToolStripDockDdesno = 0 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            ' Setting True writes 0 and setting False writes 1. A round trip therefore keeps the
            ' inverted encoding the getter expects.
            If value = True Then
                _ToolStripDockDdesno = 0
            Else
                _ToolStripDockDdesno = 1
            End If
        End Set
    End Property
    ''' <summary>
    ''' This is the usual 0/1 flag: a stored 0 reads as False and any other value reads as True. The
    ''' setter writes back only 1 or 0.
    ''' </summary>
    Public Property AutoZatvaranjePanela() As Boolean
        Get
            If _AutoZatvaranjePanela = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _AutoZatvaranjePanela = 1
            Else
                _AutoZatvaranjePanela = 0
            End If
        End Set
    End Property
    ''' <summary>
    ''' Uses the same equal-to-0 test, so a stored 2 would read as True. If the setter is then given
    ''' True, it normalises the field to 1.
    ''' </summary>
    Public Property PartneriDetailView() As Boolean
        Get
            If _PartneriDetailView = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _PartneriDetailView = 1
            Else
                _PartneriDetailView = 0
            End If
        End Set
    End Property
    ''' <summary>
    ''' A Byte setting, not a Boolean. It can hold more than two values, and the getter passes it
    ''' back without interpreting it.
    ''' </summary>
    Public Property FakturaRedosljedNazivSifra() As Byte
        Get
            Return _FakturaRedosljedNazivSifra
        End Get
        Set(ByVal value As Byte)
            _FakturaRedosljedNazivSifra = value
        End Set
    End Property

    ''' <summary>
    ''' This flag and the next one work separately: one covers domestic invoices and the other
    ''' foreign (Inozemni) invoices. Each has its own field, and both use the equal-to-0 test.
    ''' </summary>
    Public Property FakturaIspisSlovima() As Boolean
        Get
            If _FakturaIspisSlovima = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _FakturaIspisSlovima = 1
            Else
                _FakturaIspisSlovima = 0
            End If
        End Set
    End Property
    Public Property FakturaInozemniIspisSlovima() As Boolean
        Get
            If _FakturaInozemniIspisSlovima = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _FakturaInozemniIspisSlovima = 1
            Else
                _FakturaInozemniIspisSlovima = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' The foreign-invoice switches for SWIFT, IBAN, foreign-currency account and exchange rate
    ''' each have their own field. Any combination of them can be on at once.
    ''' </summary>
    Public Property FakturaInozemniSWIFT() As Boolean
        Get
            If _FakturaInozemniSWIFT = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _FakturaInozemniSWIFT = 1
            Else
                _FakturaInozemniSWIFT = 0
            End If
        End Set
    End Property

    Public Property FakturaInozemniIBAN() As Boolean
        Get
            If _FakturaInozemniIBAN = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _FakturaInozemniIBAN = 1
            Else
                _FakturaInozemniIBAN = 0
            End If
        End Set
    End Property


    Public Property FakturaInozemniDevizniRacun() As Boolean
        Get
            If _FakturaInozemniDevizniRacun = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _FakturaInozemniDevizniRacun = 1
            Else
                _FakturaInozemniDevizniRacun = 0
            End If
        End Set
    End Property


    Public Property FakturaInozemniTecaj() As Boolean
        Get
            If _FakturaInozemniTecaj = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _FakturaInozemniTecaj = 1
            Else
                _FakturaInozemniTecaj = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' The only Faktura flag whose setter also triggers a change notification, and it does so for
    ''' NotFakturaMargine rather than for itself.
    ''' </summary>
    Public Property FakturaMargine() As Boolean
        Get
            If _FakturaMargine = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _FakturaMargine = 1
            Else
                _FakturaMargine = 0
            End If
            ' The field is updated first. NotFakturaMargine then raises its notification, and any
            ' listener that reads it gets the new inverted value. The True passed in is ignored by
            ' that setter.
            NotFakturaMargine = True
        End Set
    End Property

    ''' <summary>
    ''' Has no backing field of its own. The getter negates FakturaMargine, and the setter only
    ''' announces a change, so NotFakturaMargine = False still raises the notification and stores
    ''' nothing. For example, with _FakturaMargine = 1 it returns False.
    ''' </summary>
    Public Property NotFakturaMargine() As Boolean

        Get
            Return Not FakturaMargine
        End Get
        Set(ByVal value As Boolean)
            ' The value argument is never used. Any assignment to this property works purely as a
            ' way to send the notification to bound controls.
            NotifyPropertyChanged("NotFakturaMargine")
        End Set
    End Property

    ''' <summary>
    ''' Color is a structure, so each setter stores its own copy. Changing a Color variable
    ''' afterwards does not change the stored option.
    ''' </summary>
    Public Property BojaDostavnice() As Color
        Get
            Return _BojaDostavnice
        End Get
        Set(ByVal value As Color)
            _BojaDostavnice = value
        End Set
    End Property

    Public Property BojaStorno() As Color
        Get
            Return _BojaStorno
        End Get
        Set(ByVal value As Color)
            _BojaStorno = value
        End Set
    End Property

    ''' <summary>
    ''' The F versions of these colours (BojaStornoF, BojaDostavniceF and so on) are stored
    ''' separately from their plain counterparts. Setting one of a pair leaves the other unchanged.
    ''' </summary>
    Public Property BojaStornoF() As Color
        Get
            Return _BojaStornoF
        End Get
        Set(ByVal value As Color)
            _BojaStornoF = value
        End Set
    End Property

    Public Property BojaPeriodicni() As Color
        Get
            Return _BojaPeriodicni
        End Get
        Set(ByVal value As Color)
            _BojaPeriodicni = value
        End Set
    End Property

    Public Property BojaInozemni() As Color
        Get
            Return _BojaInozemni
        End Get
        Set(ByVal value As Color)
            _BojaInozemni = value
        End Set
    End Property

    Public Property BojaRate() As Color
        Get
            Return _BojaRate
        End Get
        Set(ByVal value As Color)
            _BojaRate = value
        End Set
    End Property


    Public Property BojaDostavniceF() As Color
        Get
            Return _BojaDostavniceF
        End Get
        Set(ByVal value As Color)
            _BojaDostavniceF = value
        End Set
    End Property


    Public Property BojaPeriodicniF() As Color
        Get
            Return _BojaPeriodicniF
        End Get
        Set(ByVal value As Color)
            _BojaPeriodicniF = value
        End Set
    End Property


    Public Property BojaInozemniF() As Color
        Get
            Return _BojaInozemniF
        End Get
        Set(ByVal value As Color)
            _BojaInozemniF = value
        End Set
    End Property


    Public Property BojaRateF() As Color
        Get
            Return _BojaRateF
        End Get
        Set(ByVal value As Color)
            _BojaRateF = value
        End Set
    End Property


    ''' <summary>
    ''' Unlike the flags above, this one tests greater than 0. A stored 1 or 7 reads True, while 0,
    ''' and any negative value if the field's type allows one, reads False.
    ''' </summary>
    Public Property FakturaTesktIspredDatumaBool() As Boolean
        Get
            If _FakturaTesktIspredDatumaBool > 0 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            ' The setter writes only 1 or 0, so a value written through it always satisfies the
            ' greater-than-0 test when True.
            If value = True Then
                _FakturaTesktIspredDatumaBool = 1
            Else
                _FakturaTesktIspredDatumaBool = 0
            End If
        End Set
    End Property


    ''' <summary>
    ''' The text stored for this option. The on/off switch is the separate
    ''' FakturaTesktIspredDatumaBool property above. This getter returns the text whether the switch
    ''' is on or not.
    ''' </summary>
    Public Property FakturaTesktIspredDatuma() As String
        Get
            Return _FakturaTesktIspredDatuma
        End Get
        Set(ByVal value As String)
            _FakturaTesktIspredDatuma = value
        End Set
    End Property

    ''' <summary>
    ''' The tax recap flags for invoices and for Ponude are stored apart. Both use the
    ''' greater-than-0 test.
    ''' </summary>
    Public Property IspisRekapitulacijaPoreza() As Boolean
        Get
            If _IspisRekapitulacijaPoreza > 0 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _IspisRekapitulacijaPoreza = 1
            Else
                _IspisRekapitulacijaPoreza = 0
            End If
        End Set
    End Property


    Public Property IspisRekapitulacijaPorezaPonude() As Boolean
        Get
            If _IspisRekapitulacijaPorezaPonude > 0 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _IspisRekapitulacijaPorezaPonude = 1
            Else
                _IspisRekapitulacijaPorezaPonude = 0
            End If
        End Set
    End Property
    ''' <summary>
    ''' This flag and the Predujam variant are independent, and both use the equal-to-0 test.
    ''' Turning on one does not turn on the other.
    ''' </summary>
    Public Property FakturaMaloprodajniNacin() As Boolean
        Get
            If _FakturaMaloprodajniNacin = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _FakturaMaloprodajniNacin = 1
            Else
                _FakturaMaloprodajniNacin = 0
            End If
        End Set
    End Property
    Public Property FakturaPredujamMaloprodajniNacin() As Boolean
        Get
            If _FakturaPredujamMaloprodajniNacin = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _FakturaPredujamMaloprodajniNacin = 1
            Else
                _FakturaPredujamMaloprodajniNacin = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' Two related Excel purchase-price switches with separate fields. Neither setter checks or
    ''' changes the other.
    ''' </summary>
    Public Property FakturaNabCijenaExcel() As Boolean
        Get
            If _FakturaNabCijenaExcel = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _FakturaNabCijenaExcel = 1
            Else
                _FakturaNabCijenaExcel = 0
            End If
        End Set
    End Property

    Public Property FakturaNabCijenaExcelMetoda() As Boolean
        Get
            If _FakturaNabCijenaExcelMetoda = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _FakturaNabCijenaExcelMetoda = 1
            Else
                _FakturaNabCijenaExcelMetoda = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' Uses the usual 0/1 encoding: a stored 0 reads as False and any other value reads as True.
    ''' </summary>
    Public Property FakturaArtikliDodatnoCrta() As Boolean
        Get
            If _FakturaArtikliDodatnoCrta = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _FakturaArtikliDodatnoCrta = 1
            Else
                _FakturaArtikliDodatnoCrta = 0
            End If
        End Set
    End Property
    ''' <summary>
    ''' Another equal-to-0 flag, written back as 1 or 0.
    ''' </summary>
    Public Property FakturaNaslovValutaPlacanja() As Boolean
        Get
            If _FakturaNaslovValutaPlacanja = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _FakturaNaslovValutaPlacanja = 1
            Else
                _FakturaNaslovValutaPlacanja = 0
            End If
        End Set
    End Property
    ''' <summary>
    ''' Font is a class, so the setter keeps a reference to the same Font object. If the caller
    ''' disposes that Font, this option then holds a disposed object.
    ''' </summary>
    Public Property FakturaFontNaslov() As Font
        Get
            Return _FakturaFontNaslov
        End Get
        Set(ByVal value As Font)
            _FakturaFontNaslov = value
        End Set
    End Property
    Public Property FakturaBojaNaslov() As Color
        Get
            Return _FakturaBojaNaslov
        End Get
        Set(ByVal value As Color)
            _FakturaBojaNaslov = value
        End Set
    End Property
    ''' <summary>
    ''' The width, colour and on/off state of the line under the header are three separate
    ''' properties. Setting a width does not switch the line on.
    ''' </summary>
    Public Property FakturaHeaderLinijaIspodWidth() As Integer
        Get
            Return _FakturaHeaderLinijaIspodWidth
        End Get
        Set(ByVal value As Integer)
            _FakturaHeaderLinijaIspodWidth = value
        End Set
    End Property
    Public Property FakturaHeaderLinijaIspodBoja() As Color
        Get
            Return _FakturaHeaderLinijaIspodBoja
        End Get
        Set(ByVal value As Color)
            _FakturaHeaderLinijaIspodBoja = value
        End Set
    End Property

    ''' <summary>
    ''' This flag tests equal to 1, not non-zero. A stored 2 reads as False here, even though the
    ''' same 2 would read as True in the equal-to-0 flags above.
    ''' </summary>
    Public Property FakturaHeaderLinijaIspod() As Boolean
        Get
            If Me._FakturaHeaderLinijaIspod = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Me._FakturaHeaderLinijaIspod = 1
            Else
                Me._FakturaHeaderLinijaIspod = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' The line above the footer has the same three-part setup as the header line: width, colour
    ''' and an on/off flag.
    ''' </summary>
    Public Property FakturaFooterLinijaIznadWidth() As Integer
        Get
            Return _FakturaFooterLinijaIznadWidth
        End Get
        Set(ByVal value As Integer)
            _FakturaFooterLinijaIznadWidth = value
        End Set
    End Property
    Public Property FakturaFooterLinijaIznadBoja() As Color
        Get
            Return _FakturaFooterLinijaIznadBoja
        End Get
        Set(ByVal value As Color)
            _FakturaFooterLinijaIznadBoja = value
        End Set
    End Property

    ''' <summary>
    ''' Uses the equal-to-1 test, so only a stored 1 turns the footer line on.
    ''' </summary>
    Public Property FakturaFooterLinijaIznad() As Boolean
        Get
            If Me._FakturaFooterLinijaIznad = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Me._FakturaFooterLinijaIznad = 1
            Else
                Me._FakturaFooterLinijaIznad = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' Uses the equal-to-1 test. The setter writes 1 or 0.
    ''' </summary>
    Public Property SjedisteDatumRacun() As Boolean
        Get
            If Me._SjedisteDatumRacun = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Me._SjedisteDatumRacun = 1
            Else
                Me._SjedisteDatumRacun = 0
            End If
        End Set
    End Property
    ''' <summary>
    ''' Alignment is stored as a plain Integer. Its allowed values are decided by the code that
    ''' reads it, and nothing here limits the range.
    ''' </summary>
    Public Property FakturaPrimateljAlajn() As Integer
        Get
            Return _FakturaPrimateljAlajn
        End Get
        Set(ByVal value As Integer)
            _FakturaPrimateljAlajn = value
        End Set
    End Property
    ''' <summary>
    ''' The property is spelled Alajn, but its field is _FakturaFooterAlign. A search for either
    ''' spelling alone will miss the other.
    ''' </summary>
    Public Property FakturaFooterAlajn() As Integer
        Get
            Return _FakturaFooterAlign
        End Get
        Set(ByVal value As Integer)
            _FakturaFooterAlign = value
        End Set
    End Property
    ''' <summary>
    ''' The spacing values in this part are Decimal. Fractional amounts are stored exactly, without
    ''' binary rounding.
    ''' </summary>
    Public Property FakturaFooterDodatniRazmak() As Decimal
        Get
            Return _FakturaFooterDodatniRazmak
        End Get
        Set(ByVal value As Decimal)
            _FakturaFooterDodatniRazmak = value
        End Set
    End Property
    Public Property FakturaFooterDodatniTekst() As String
        Get
            Return _FakturaFooterDodatniTekst
        End Get
        Set(ByVal value As String)
            _FakturaFooterDodatniTekst = value
        End Set
    End Property
    ''' <summary>
    ''' Another property spelled Alajn whose field ends in Align.
    ''' </summary>
    Public Property FakturaFooterDodatniTekstAlajn() As Integer
        Get
            Return _FakturaFooterDodatniTekstAlign
        End Get
        Set(ByVal value As Integer)
            _FakturaFooterDodatniTekstAlign = value
        End Set
    End Property
    ''' <summary>
    ''' The number of decimal places for quantity and for price are separate Byte values, each
    ''' limited to 0 through 255.
    ''' </summary>
    Public Property FakturaKolicinaDecimala() As Byte
        Get
            Return _FakturaKolicinaDecimala
        End Get
        Set(ByVal value As Byte)
            _FakturaKolicinaDecimala = value
        End Set
    End Property

    Public Property FakturaCijenaDecimala() As Byte
        Get
            Return _FakturaCijenaDecimala
        End Get
        Set(ByVal value As Byte)
            _FakturaCijenaDecimala = value
        End Set
    End Property

    ''' <summary>
    ''' An Integer alignment for a separate part of the invoice, stored apart from the recipient and
    ''' footer alignments.
    ''' </summary>
    Public Property FakturaR1Alajn() As Integer
        Get
            Return _FakturaR1Alajn
        End Get
        Set(ByVal value As Integer)
            _FakturaR1Alajn = value
        End Set
    End Property
    ''' <summary>
    ''' Each kind of invoice has its own title string: normal, advance (Predujam), advance storno
    ''' (PredujamStorno) and Malo. Choosing which title to print is left to the caller.
    ''' </summary>
    Public Property NaslovFaktura() As String
        Get
            Return _NaslovFaktura
        End Get
        Set(ByVal value As String)
            _NaslovFaktura = value
        End Set
    End Property
    Public Property NaslovFakturaPredujam() As String
        Get
            Return _NaslovFakturaPredujam
        End Get
        Set(ByVal value As String)
            _NaslovFakturaPredujam = value
        End Set
    End Property

    Public Property NaslovFakturaPredujamStorno() As String
        Get
            Return _NaslovFakturaPredujamStorno
        End Get
        Set(ByVal value As String)
            _NaslovFakturaPredujamStorno = value
        End Set
    End Property

    ''' <summary>
    ''' Three Decimal spacings: between the header and the recipient, around the title, and after
    ''' the content. Each one is independent.
    ''' </summary>
    Public Property FakturaRazmakZaglavljePrimatelj() As Decimal
        Get
            Return _FakturaRazmakZaglavljePrimatelj
        End Get
        Set(ByVal value As Decimal)
            _FakturaRazmakZaglavljePrimatelj = value
        End Set
    End Property
    Public Property FakturaRazmakNaslov() As Decimal
        Get
            Return _FakturaRazmakNaslov
        End Get
        Set(ByVal value As Decimal)
            _FakturaRazmakNaslov = value
        End Set
    End Property
    Public Property FakturaRazmakNakonContent() As Decimal
        Get
            Return _FakturaRazmakNakonContent
        End Get
        Set(ByVal value As Decimal)
            _FakturaRazmakNakonContent = value
        End Set
    End Property
    Public Property NaslovFakturaMalo() As String
        Get
            Return _NaslovFakturaMalo
        End Get
        Set(ByVal value As String)
            _NaslovFakturaMalo = value
        End Set
    End Property
    ''' <summary>
    ''' There is one business-premises name per sales channel: Veleprodaja, Maloprodaja and
    ''' Predujmovi. Each is stored without any check that it is filled in.
    ''' </summary>
    Public Property FakturaNazivPoslovneVeleprodaja() As String
        Get
            Return _FakturaNazivPoslovneVeleprodaja
        End Get
        Set(ByVal value As String)
            _FakturaNazivPoslovneVeleprodaja = value
        End Set
    End Property
    Public Property FakturaNazivPoslovneMaloprodaja() As String
        Get
            Return _FakturaNazivPoslovneMaloprodaja
        End Get
        Set(ByVal value As String)
            _FakturaNazivPoslovneMaloprodaja = value
        End Set
    End Property
    Public Property FakturaNazivPoslovnePredujmovi() As String
        Get
            Return _FakturaNazivPoslovnePredujmovi
        End Get
        Set(ByVal value As String)
            _FakturaNazivPoslovnePredujmovi = value
        End Set
    End Property
    ''' <summary>
    ''' There is one device number per channel, matching the three premises names above. A device
    ''' number and its premises name can be changed independently.
    ''' </summary>
    Public Property FakturaBrojUredjajaVeleprodaja() As String
        Get
            Return _FakturaBrojUredjajaVeleprodaja
        End Get
        Set(ByVal value As String)
            _FakturaBrojUredjajaVeleprodaja = value
        End Set
    End Property
    Public Property FakturaBrojUredjajaMaloprodaja() As String
        Get
            Return _FakturaBrojUredjajaMaloprodaja
        End Get
        Set(ByVal value As String)
            _FakturaBrojUredjajaMaloprodaja = value
        End Set
    End Property
    Public Property FakturaBrojUredjajaPredujmovi() As String
        Get
            Return _FakturaBrojUredjajaPredujmovi
        End Get
        Set(ByVal value As String)
            _FakturaBrojUredjajaPredujmovi = value
        End Set
    End Property


    ''' <summary>
    ''' The footer switches from here on all use the equal-to-1 test. Only a stored 1 shows the
    ''' item, and the setters write 1 or 0.
    ''' </summary>
    Public Property FakturaFooterFax() As Boolean
        Get
            If Me._FakturaFooterFax = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Me._FakturaFooterFax = 1
            Else
                Me._FakturaFooterFax = 0
            End If
        End Set
    End Property
    Public Property FakturaFooterZiro() As Boolean
        Get
            If Me._FakturaFooterZiro = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Me._FakturaFooterZiro = 1
            Else
                Me._FakturaFooterZiro = 0
            End If
        End Set
    End Property
    Public Property FakturaFooterBanka() As Boolean
        Get
            If Me._FakturaFooterBanka = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Me._FakturaFooterBanka = 1
            Else
                Me._FakturaFooterBanka = 0
            End If
        End Set
    End Property
    ''' <summary>
    ''' The content colour is kept separately from the header and footer colours below.
    ''' </summary>
    Public Property FakturaBojaContent() As Color
        Get
            Return _FakturaBojaContent
        End Get
        Set(ByVal value As Color)
            _FakturaBojaContent = value
        End Set
    End Property


    Public Property FakturaFooterWeb() As Boolean
        Get
            If Me._FakturaFooterWeb = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Me._FakturaFooterWeb = 1
            Else
                Me._FakturaFooterWeb = 0
            End If
        End Set
    End Property

    Public Property FakturaFooterEmail() As Boolean
        Get
            If Me._FakturaFooterEmail = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Me._FakturaFooterEmail = 1
            Else
                Me._FakturaFooterEmail = 0
            End If
        End Set
    End Property
#Region "Faktura Footer elementi"
    ''' <summary>
    ''' This region holds the footer switches for company name, address, seat (Sjediste), phone,
    ''' mobile and country. Each switch has its own field and uses the equal-to-1 test.
    ''' </summary>
    Public Property FakturaFooterDrzava() As Boolean
        Get
            If Me._FakturaFooterDrzava = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Me._FakturaFooterDrzava = 1
            Else
                Me._FakturaFooterDrzava = 0
            End If
        End Set
    End Property

    Public Property FakturaFooterMobitel() As Boolean
        Get
            If Me._FakturaFooterMobitel = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Me._FakturaFooterMobitel = 1
            Else
                Me._FakturaFooterMobitel = 0
            End If
        End Set
    End Property
    Public Property FakturaFooterTelefon() As Boolean
        Get
            If Me._FakturaFooterTelefon = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Me._FakturaFooterTelefon = 1
            Else
                Me._FakturaFooterTelefon = 0
            End If
        End Set
    End Property

    Public Property FakturaFooterSjediste() As Boolean
        Get
            If Me._FakturaFooterSjediste = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Me._FakturaFooterSjediste = 1
            Else
                Me._FakturaFooterSjediste = 0
            End If
        End Set
    End Property


    Public Property FakturaFooterAdresa() As Boolean
        Get
            If Me._FakturaFooterAdresa = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Me._FakturaFooterAdresa = 1
            Else
                Me._FakturaFooterAdresa = 0
            End If
        End Set
    End Property

    Public Property FakturaFooterImeTvrtke() As Boolean
        Get
            If Me._FakturaFooterImeTvrtke = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Me._FakturaFooterImeTvrtke = 1
            Else
                Me._FakturaFooterImeTvrtke = 0
            End If
        End Set
    End Property

#End Region
    ''' <summary>
    ''' The footer and header colours are separate Color copies. Neither one falls back to the
    ''' content colour.
    ''' </summary>
    Public Property FakturaBojaFooter() As Color
        Get
            Return _FakturaBojaFooter
        End Get
        Set(ByVal value As Color)
            _FakturaBojaFooter = value
        End Set
    End Property
    Public Property FakturaBojaHeader() As Color
        Get
            Return _FakturaBojaHeader
        End Get
        Set(ByVal value As Color)
            _FakturaBojaHeader = value
        End Set
    End Property
    ''' <summary>
    ''' The F, M, V, VNaziv and Dodatno fonts are each stored as a reference in their own field. The
    ''' colour for the Dodatno font is a separate property.
    ''' </summary>
    Public Property FakturaFontF() As Font
        Get
            Return _FakturaFontF
        End Get
        Set(ByVal value As Font)
            _FakturaFontF = value
        End Set
    End Property
    Public Property FakturaFontM() As Font
        Get
            Return _FakturaFontM
        End Get
        Set(ByVal value As Font)
            _FakturaFontM = value
        End Set
    End Property
    Public Property FakturaFontDodatnoBoja() As Color
        Get
            Return _FakturaFontDodatnoBoja
        End Get
        Set(ByVal value As Color)
            _FakturaFontDodatnoBoja = value
        End Set
    End Property
    Public Property FakturaFontDodatno() As Font
        Get
            Return _FakturaFontDodatno
        End Get
        Set(ByVal value As Font)
            _FakturaFontDodatno = value
        End Set
    End Property
    Public Property FakturaFontV() As Font
        Get
            Return _FakturaFontV
        End Get
        Set(ByVal value As Font)
            _FakturaFontV = value
        End Set
    End Property
    Public Property FakturaFontVNaziv() As Font
        Get
            Return _FakturaFontVNaziv
        End Get
        Set(ByVal value As Font)
            _FakturaFontVNaziv = value
        End Set
    End Property

    ''' <summary>
    ''' Uses the equal-to-1 test. This setter does not raise a notification, unlike the DokumentUnos
    ''' flags at the end.
    ''' </summary>
    Public Property RedniBrojeviArtikliFaktura() As Boolean
        Get
            If Me._RedniBrojeviArtikliFaktura = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Me._RedniBrojeviArtikliFaktura = 1
            Else
                Me._RedniBrojeviArtikliFaktura = 0
            End If
        End Set
    End Property
    ''' <summary>
    ''' The director signature and goods-received lines are separate switches, both using the
    ''' equal-to-1 test.
    ''' </summary>
    Public Property FakturaPotpisDirektora() As Boolean
        Get
            If Me._FakturaPotpisDirektora = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Me._FakturaPotpisDirektora = 1
            Else
                Me._FakturaPotpisDirektora = 0
            End If
        End Set
    End Property
    Public Property FakturaRobuPreuzeo() As Boolean
        Get
            If Me._FakturaRobuPreuzeo = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Me._FakturaRobuPreuzeo = 1
            Else
                Me._FakturaRobuPreuzeo = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' The price-with-discount and percent-discount switches are independent. Both can be on, and
    ''' nothing here stops that.
    ''' </summary>
    Public Property FakturaArtikliCijenaRabat() As Boolean
        Get
            If Me._FakturaArtikliCijenaRabat = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Me._FakturaArtikliCijenaRabat = 1
            Else
                Me._FakturaArtikliCijenaRabat = 0
            End If
        End Set
    End Property

    Public Property FakturaArtikliRabatPosto() As Boolean
        Get
            If Me._FakturaArtikliRabatPosto = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Me._FakturaArtikliRabatPosto = 1
            Else
                Me._FakturaArtikliRabatPosto = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' Tests equal to 1, like the footer flags. The setter updates the field before raising the
    ''' notification.
    ''' </summary>
    Public Property DokumentUnosRabat() As Boolean
        Get
            If Me._DokumentUnosRabat = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Me._DokumentUnosRabat = 1
            Else
                Me._DokumentUnosRabat = 0
            End If
            ' The notification is raised on every set, even when the value is unchanged. Bound
            ' controls therefore refresh after each assignment.
            NotifyPropertyChanged("DokumentUnosRabat")
        End Set
    End Property

    ''' <summary>
    ''' Same pattern: the field is stored as 1 or 0, then DokumentUnosRbr is announced, so listeners
    ''' read the updated value.
    ''' </summary>
    Public Property DokumentUnosRbr() As Boolean
        Get
            If Me._DokumentUnosRbr = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Me._DokumentUnosRbr = 1
            Else
                Me._DokumentUnosRbr = 0
            End If
            NotifyPropertyChanged("DokumentUnosRbr")
        End Set
    End Property

    ''' <summary>
    ''' The last of the three notifying document-entry flags. Removing the call at the end of the
    ''' setter would stop bound controls from seeing the change.
    ''' </summary>
    Public Property DokumentUnosPopust() As Boolean
        Get
            If Me._DokumentUnosPopust = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Me._DokumentUnosPopust = 1
            Else
                Me._DokumentUnosPopust = 0
            End If
            NotifyPropertyChanged("DokumentUnosPopust")
        End Set
    End Property

End Class
