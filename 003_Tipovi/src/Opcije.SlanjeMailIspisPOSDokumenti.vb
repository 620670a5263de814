Imports System.ComponentModel

Partial Public Class OpcijeOperater
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' DEFAULT VRIJEME ODRZAVANJE - NAKON 1 GODINE
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property OdrzavanjeCount() As Integer
        Get
            Return _OdrzavanjeCount
        End Get
        Set(ByVal Value As Integer)
            ' The count is stored as given; zero and negative values are not rejected.
            _OdrzavanjeCount = Value
            ' Unlike the other setters here, this one calls SpremiSettings with Nothing on every
            ' assignment, even when the value is unchanged, and raises no PropertyChanged.
            ' Assigning it in a loop makes that call once per pass.
            SpremiSettings(Nothing)
        End Set
    End Property

    ''' <summary>
    ''' DEFAULT DATUM ZA ODRZAVANJE
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <CategoryAttribute("Opcija")> _
    Public ReadOnly Property DatumZaOdrzavanje() As Date
        Get
            ' There is no setter, so callers can only read this date. It changes only where the
            ' field itself is assigned.
            Return _DatumZaOdrzavanje
        End Get
    End Property

    ''' <summary>
    ''' PROVJERA UNOSA CIJENA
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ProvjeraUnosCijena() As Boolean
        Get
            ' The option is held as a number with 0 meaning off. Any non-zero value, such as 2,
            ' reads as True here, while the setter only ever writes 0 or 1.
            If _ProvjeraUnosCijena = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(ByVal value As Boolean)
            ' Writing through the Boolean normalises the field to 0 or 1 and then notifies bound
            ' forms. The event fires even when the value did not change.
            If value = True Then
                _ProvjeraUnosCijena = 1
            Else
                _ProvjeraUnosCijena = 0
            End If
            NotifyPropertyChanged("ProvjeraUnosCijena")
        End Set
    End Property

    ''' <summary>
    ''' PROVJERA UNOSA KOLICINA
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ProvjeraUnosKolicina() As Boolean
        Get
            ' Same 0-is-off rule: any non-zero stored value means quantity input is checked.
            If _ProvjeraUnosKolicina = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _ProvjeraUnosKolicina = 1
            Else
                _ProvjeraUnosKolicina = 0
            End If
            NotifyPropertyChanged("ProvjeraUnosKolicina")
        End Set
    End Property

    ''' <summary>
    ''' DIREKTNO SLANJE MAIL-OVA
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property DirektSlanjeMail() As Boolean
        Get
            ' Any non-zero stored value means direct sending is on.
            If _DirektSlanjeMail = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _DirektSlanjeMail = 1
            Else
                _DirektSlanjeMail = 0
            End If
            NotifyPropertyChanged("DirektSlanjeMail")
        End Set
    End Property

    ''' <summary>
    ''' SLANJE MAIL SSL
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SlanjeMail_SSL() As Boolean
        Get
            ' Any non-zero stored value means SSL is on.
            If _SlanjeMail_SSL = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _SlanjeMail_SSL = 1
            Else
                _SlanjeMail_SSL = 0
            End If
            NotifyPropertyChanged("SlanjeMail_SSL")
        End Set
    End Property

    ''' <summary>
    ''' SLANJE MAIL AUTOBCC
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SlanjeMail_AutoBcc() As Boolean
        Get
            ' Any non-zero stored value means automatic Bcc is on.
            If _SlanjeMail_AutoBcc = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _SlanjeMail_AutoBcc = 1
            Else
                _SlanjeMail_AutoBcc = 0
            End If
            NotifyPropertyChanged("SlanjeMail_AutoBcc")
        End Set
    End Property

    ''' <summary>
    ''' SLANJE MAIL, FROM ADRESA
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SlanjeMail_From() As String
        Get
            Return _SlanjeMail_From
        End Get
        Set(ByVal value As String)
            ' Stored as given; Nothing or an empty address is not rejected here. Each assignment
            ' notifies bound forms.
            _SlanjeMail_From = value
            NotifyPropertyChanged("SlanjeMail_From")
        End Set
    End Property

    ''' <summary>
    ''' SLANJE MAIL SERVER ADRESA
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SlanjeMail_Host() As String
        Get
            Return _SlanjeMail_Host
        End Get
        Set(ByVal value As String)
            ' The host name is not checked or trimmed here.
            _SlanjeMail_Host = value
            NotifyPropertyChanged("SlanjeMail_Host")
        End Set
    End Property

    ''' <summary>
    ''' SLANJE MAIL PORT
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SlanjeMail_Port() As String
        Get
            Return _SlanjeMail_Port
        End Get
        Set(ByVal value As String)
            ' The port is kept as text, so no number or range check happens here; "587" and "abc"
            ' are stored alike.
            _SlanjeMail_Port = value
            NotifyPropertyChanged("SlanjeMail_Port")
        End Set
    End Property

    ''' <summary>
    ''' SLANJE MAIL ADRESA
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SlanjeMail_Adresa() As String
        Get
            Return _SlanjeMail_Adresa
        End Get
        Set(ByVal value As String)
            _SlanjeMail_Adresa = value
            NotifyPropertyChanged("SlanjeMail_Adresa")
        End Set
    End Property

    ''' <summary>
    ''' SLANJE MAIL LOZINKA
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SlanjeMail_Lozinka() As String
        Get
            Return _SlanjeMail_Lozinka
        End Get
        Set(ByVal value As String)
            _SlanjeMail_Lozinka = value
            NotifyPropertyChanged("SlanjeMail_Lozinka")
        End Set
    End Property

    'SIFRE PROIZVODA
    ''' <summary>
    ''' SifreProizvodaNazivCheckiran
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SifreProizvodaNazivCheckiran() As Boolean
        Get
            ' Unlike the getters that test for 0, this one needs exactly 1, so a stored 2 reads as
            ' False. The setter raises no PropertyChanged, so bound controls do not see changes
            ' made in code.
            If _SifreProizvodaNazivCheckiran = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _SifreProizvodaNazivCheckiran = 1
            Else
                _SifreProizvodaNazivCheckiran = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' SifreProizvodaOdabranoSlovo
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SifreProizvodaOdabranoSlovo() As String
        Get
            Return _SifreProizvodaOdabranoSlovo
        End Get
        Set(ByVal value As String)
            _SifreProizvodaOdabranoSlovo = value
        End Set
    End Property

    ''' <summary>
    ''' SifreProizvodaOdabranaGrupa
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SifreProizvodaOdabranaGrupa() As Integer
        Get
            Return _SifreProizvodaOdabranaGrupa
        End Get
        Set(ByVal value As Integer)
            ' Stored as given; the value is not checked against any list of groups here.
            _SifreProizvodaOdabranaGrupa = value
        End Set
    End Property

    ''' <summary>
    ''' SifreProizvodaOdabraniLink
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SifreProizvodaOdabraniLink() As Integer
        Get
            Return _SifreProizvodaOdabraniLink
        End Get
        Set(ByVal value As Integer)
            _SifreProizvodaOdabraniLink = value
        End Set
    End Property

    ''' <summary>
    ''' ponuda vrijedi do datum
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PonudaVrijediDo() As Integer
        Get
            Return _PonudaVrijediDo
        End Get
        Set(ByVal value As Integer)
            ' Stored as given; zero and negative values are not rejected.
            _PonudaVrijediDo = value
            NotifyPropertyChanged("PonudaVrijediDo")
        End Set
    End Property

    ''' <summary>
    ''' rok placanja datum
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property RacunRokPlacanja() As Integer
        Get
            Return _RacunRokPlacanja
        End Get
        Set(ByVal value As Integer)
            ' Stored as given; zero and negative values are not rejected.
            _RacunRokPlacanja = value
            NotifyPropertyChanged("RacunRokPlacanja")
        End Set
    End Property

    ''' <summary>
    ''' isprica sastavnicu u dokumentu
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SastavniceIspisDodatno() As Boolean
        Get
            ' Only exactly 1 reads True; any other number reads False.
            If _SastavniceIspisDodatno = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _SastavniceIspisDodatno = 1
            Else
                _SastavniceIspisDodatno = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' isprica sastavnicu u dokumentu uz kolicinu
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SastavniceIspisDodatnoKolicina() As Boolean
        Get
            ' Only exactly 1 reads True. No PropertyChanged is raised, so bound controls are not
            ' refreshed when this changes in code.
            If _SastavniceIspisDodatnoKolicina = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _SastavniceIspisDodatnoKolicina = 1
            Else
                _SastavniceIspisDodatnoKolicina = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' PARTNER NAZIV JEDINSTVEN
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PartneriNazivUnique() As Integer
        Get
            Return _PartneriNazivUnique
        End Get
        Set(ByVal Value As Integer)
            ' The Integer and Boolean views share one field. Any integer can be stored through
            ' this property, and the Boolean view then treats every non-zero value as True.
            _PartneriNazivUnique = Value
        End Set
    End Property

    ''' <summary>
    ''' CategoryAttribute groups this Boolean view under "Opcija" in a property grid. Setting it
    ''' writes 0 or 1 into the same field the Integer property returns.
    ''' </summary>
    <CategoryAttribute("Opcija")> _
    Public Property PartneriNazivUniqueBool() As Boolean
        Get
            ' Non-zero means unique, so a stored -1 or 2 reads as True.
            If _PartneriNazivUnique = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _PartneriNazivUnique = 1
            Else
                _PartneriNazivUnique = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' USLUGE NAZIV JEDINSTVEN
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property UslugeNazivUnique() As Integer
        Get
            Return _UslugeNazivUnique
        End Get
        Set(ByVal Value As Integer)
            ' Stored as given; any integer is accepted.
            _UslugeNazivUnique = Value
        End Set
    End Property

    ''' <summary>
    ''' ARTIKLI NAZIV JEDINSTVEN
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ArtikliNazivUnique() As Integer
        Get
            Return _ArtikliNazivUnique
        End Get
        Set(ByVal Value As Integer)
            ' Stored as given; any integer is accepted.
            _ArtikliNazivUnique = Value
        End Set
    End Property

#Region "Prozor sifre prozivoda"
    ''' <summary>
    ''' SAMO RADNOM JEDINICOM
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SifrePartneriView() As Integer
        Get
            Return _SifrePartneriView
        End Get
        Set(ByVal Value As Integer)
            _SifrePartneriView = Value
        End Set
    End Property

    ''' <summary>
    ''' SIFRE PARTNER WIDTH
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SifrePartneriWidth() As Integer
        Get
            Return _SifrePartneriWidth
        End Get
        Set(ByVal Value As Integer)
            _SifrePartneriWidth = Value
        End Set
    End Property

    ''' <summary>
    ''' SIFRE PARTNER HEIGHT
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SifrePartneriHeight() As Integer
        Get
            Return _SifrePartneriHeight
        End Get
        Set(ByVal Value As Integer)
            _SifrePartneriHeight = Value
        End Set
    End Property

    ''' <summary>
    ''' SAMO RADNOM JEDINICOM
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SifreArtikliView() As Integer
        Get
            Return _SifreArtikliView
        End Get
        Set(ByVal Value As Integer)
            _SifreArtikliView = Value
        End Set
    End Property
#End Region
    'END SIFRE PROIZVODA

    ''' <summary>
    ''' SAMO RADNOM JEDINICOM
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property pnlBojaTop() As Color
        Get
            Return _pnlBojaTop
        End Get
        Set(ByVal Value As Color)
            _pnlBojaTop = Value
        End Set
    End Property

    ''' <summary>
    ''' SAMO RADNOM JEDINICOM
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property pnlBojaPnl() As Color
        Get
            Return _pnlBojaPnl
        End Get
        Set(ByVal Value As Color)
            _pnlBojaPnl = Value
        End Set
    End Property

    ''' <summary>
    ''' SAMO RADNOM JEDINICOM
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property BojaProdaja() As Color
        Get
            Return _BojaProdaja
        End Get
        Set(ByVal Value As Color)
            _BojaProdaja = Value
        End Set
    End Property

    ''' <summary>
    ''' SAMO RADNOM JEDINICOM
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property BojaNabava() As Color
        Get
            Return _BojaNabava
        End Get
        Set(ByVal Value As Color)
            _BojaNabava = Value
        End Set
    End Property

    ''' <summary>
    ''' KORISNICKO ID (USERNAME) NA GMAIL
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property GUserName() As String
        Get
            Return _GUserName
        End Get
        Set(ByVal Value As String)
            _GUserName = Value
        End Set
    End Property

    ''' <summary>
    ''' IME KORISNIKA
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PIme() As String
        Get
            Return _PIme
        End Get
        Set(ByVal Value As String)
            _PIme = Value
        End Set
    End Property

    ''' <summary>
    ''' POCETNI PROZOR - PRIKAZANI TJEDAN
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PocetniProzorPrikazan() As Byte
        Get
            Return _PocetniProzorPrikazan
        End Get
        Set(ByVal Value As Byte)
            ' Byte limits this to 0 through 255.
            _PocetniProzorPrikazan = Value
        End Set
    End Property

    ''' <summary>
    ''' TEKST ISPOD ODOBRENJA - ODGOVORNA OSOBA
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property OdobrenjeTekstOdgovornaOsoba() As String
        Get
            Return _OdobrenjeTekstOdgovornaOsoba
        End Get
        Set(ByVal Value As String)
            _OdobrenjeTekstOdgovornaOsoba = Value
        End Set
    End Property

    ''' <summary>
    ''' TEKST ISPOD ODOBRENJA - KUPAC
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property OdobrenjeTekstKupac() As String
        Get
            Return _OdobrenjeTekstKupac
        End Get
        Set(ByVal Value As String)
            _OdobrenjeTekstKupac = Value
        End Set
    End Property

    ''' <summary>
    ''' TEKST ISPOD ODOBRENJA - KUPAC
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property OdobrenjeTekstPoslije() As String
        Get
            Return _OdobrenjeTekstPoslije
        End Get
        Set(ByVal Value As String)
            _OdobrenjeTekstPoslije = Value
        End Set
    End Property

    ''' <summary>
    ''' TEKST ISPOD ODOBRENJA - KUPAC
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property OdobrenjeTekstPrije() As String
        Get
            Return _OdobrenjeTekstPrije
        End Get
        Set(ByVal Value As String)
            _OdobrenjeTekstPrije = Value
        End Set
    End Property

    ''' <summary>
    ''' TEKST ISPOD ODOBRENJA - KUPAC
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property OdobrenjeBrojRacun() As String
        Get
            Return _OdobrenjeBrojRacun
        End Get
        Set(ByVal Value As String)
            _OdobrenjeBrojRacun = Value
        End Set
    End Property

    ''' <summary>
    ''' TEKST ISPOD ODOBRENJA - KUPAC
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property OdobrenjeNaslov() As String
        Get
            Return _OdobrenjeNaslov
        End Get
        Set(ByVal Value As String)
            _OdobrenjeNaslov = Value
        End Set
    End Property

#Region "IspisPOS"
    ''' <summary>
    ''' PROVJERI DA LI POSTOJI TAKAV PRINTER U DATOTECI, U SLUCAJU PROMJENE NA RACUNALU...
    ''' </summary>
    ''' <remarks></remarks>
    Public Function ProvijeriImePos() As Byte
        ' Keeps the stored receipt printer name in line with the printers installed on this
        ' machine. An empty name is filled with the first installed printer named exactly "Generic
        ' / Text Only", and stays empty if there is none. A non-empty name is kept only when an
        ' installed printer has exactly that name; otherwise it is cleared.
        Try
            ' Length is read on the field directly, so a Nothing value raises an exception here
            ' and ends in the Catch below, which shows a message box and chooses no printer.
            If _IspisPOSPrinter.Length = 0 Then
                ' Only this branch picks a default. A name cleared by the other branch is replaced
                ' by the generic printer on the next call, not on the same one.
                For i As Integer = 0 To System.Drawing.Printing.PrinterSettings.InstalledPrinters.Count - 1
                    Dim tmp As String = System.Drawing.Printing.PrinterSettings.InstalledPrinters.Item(i)
                    If tmp = "Generic / Text Only" Then
                        _IspisPOSPrinter = tmp
                        ' The first match wins and the loop stops, so later entries are not read.
                        Exit For
                    End If
                Next
            Else
                ' The comparison is a whole-string match with no trimming, so a stored name with
                ' extra spaces counts as not installed and is cleared.
                For i As Integer = 0 To System.Drawing.Printing.PrinterSettings.InstalledPrinters.Count - 1
                    Dim tmp As String = System.Drawing.Printing.PrinterSettings.InstalledPrinters.Item(i)
                    If tmp = _IspisPOSPrinter Then
                        ' Exit Try leaves the block at once and skips the reset below. Reaching
                        ' the line after this loop therefore means no installed printer matched.
                        Exit Try
                    End If
                Next
                ' After this the property returns an empty string until a name is assigned again
                ' or a later call fills in the generic printer.
                _IspisPOSPrinter = String.Empty
            End If
        Catch Err As Exception
            ' Any failure, including one while reading the installed printer list, is shown to the
            ' user and not rethrown. Callers continue with whatever value the field held when the
            ' error happened.
            MsgBox("Došlo je do greške kod provijere pisača !!!" & vbNewLine & "Poruka greške : " & Err.Message, MsgBoxStyle.Critical, "Sistemska greška")
        End Try
    End Function

    ''' <summary>
    ''' NAZIV PRINTERA NA STOLU
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property IspisPOSPrinter() As String
        Get
            Return _IspisPOSPrinter
        End Get
        Set(ByVal value As String)
            _IspisPOSPrinter = value
        End Set
    End Property

    ''' <summary>
    ''' NAZIV PRINTERA NA STOLU
    ''' </summary>
    ''' <value></value>
    ''' <returns>1. iporuka u kuhinju
    ''' 2. presjek
    ''' 3. vsto
    ''' 4. visual stil</returns>
    ''' <remarks></remarks>
    Public Property IspisPOSVrsta() As Integer
        Get
            ' The value is not checked against the listed kinds; any integer is stored.
            Return _IspisPOSVrsta
        End Get
        Set(ByVal value As Integer)
            _IspisPOSVrsta = value
        End Set
    End Property

    ''' <summary>
    ''' GENERIRANJE RACUNA SA JEDNOG MJESTA
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property IspisPOS() As Byte
        Get
            Return _IspisPOS
        End Get
        Set(ByVal Value As Byte)
            _IspisPOS = Value
        End Set
    End Property

    ''' <summary>
    ''' GENERIRANJE RACUNA SA JEDNOG MJESTA
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property IspisPosSirinaSlova() As Integer
        Get
            Return _IspisPosSirinaSlova
        End Get
        Set(ByVal Value As Integer)
            ' Zero is replaced by 40, so 0 cannot be stored and reads back as 40. Negative values
            ' and values above 40 are stored unchanged. The getter returns the field as it is, so
            ' a value never assigned through this setter gets no default.
            If Value = 0 Then Value = 40
            _IspisPosSirinaSlova = Value
        End Set
    End Property

    ''' <summary>
    ''' GENERIRANJE RACUNA SA JEDNOG MJESTA
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property IspisPosHrvatskaSlova() As Byte
        Get
            Return _IspisPosHrvatskaSlova
        End Get
        Set(ByVal Value As Byte)
            _IspisPosHrvatskaSlova = Value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' MOGUCE IMATI VISE OTVORENIH PROZORA ISTE APLIKACIJE ISTOVREMENO
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property UnosViseProzora() As Integer
        Get
            Return _UnosViseProzora
        End Get
        Set(ByVal Value As Integer)
            _UnosViseProzora = Value
        End Set
    End Property
    ''' <summary>
    ''' Boolean view of UnosViseProzora. Only exactly 1 reads True here, whereas
    ''' ViseTvrtkiSinkroBool treats any non-zero value as True; a stored 2 gives different answers
    ''' in the two.
    ''' </summary>
    <CategoryAttribute("Opcija")> _
    Public Property UnosViseProzoraBool() As Boolean
        Get
            ' A stored 2 or -1 reads as False.
            If _UnosViseProzora = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _UnosViseProzora = 1
            Else
                _UnosViseProzora = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' PROVJERA ZA NADOGRADNJU, 1-UVIJEK, 0-PO NASOJANJU
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ProvjeraZaNadogranje() As Integer
        Get
            Return _ProvjeraZaNadogranje
        End Get
        Set(ByVal Value As Integer)
            _ProvjeraZaNadogranje = Value
        End Set
    End Property
    ''' <summary>
    ''' Boolean view of ProvjeraZaNadogranje; only exactly 1 reads True.
    ''' </summary>
    <CategoryAttribute("Opcija")> _
    Public Property ProvjeraZaNadogranjeBool() As Boolean
        Get
            If _ProvjeraZaNadogranje = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                ' Goes through the Integer property rather than the field, so anything that setter
                ' does also runs for the Boolean view.
                ProvjeraZaNadogranje = 1
            Else
                ProvjeraZaNadogranje = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' VISE TVRTKI SINKRONIZACIJA - AKO GOVORIMO O VISE TVRTKI, POSTAVLJA SE NA TRGOVACKOM PODUZECU APLIKACIJI!!!
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ViseTvrtkiSinkro() As Integer
        Get
            Return _ViseTvrtkiSinkro
        End Get
        Set(ByVal Value As Integer)
            _ViseTvrtkiSinkro = Value
        End Set
    End Property
    ''' <summary>
    ''' Boolean view of ViseTvrtkiSinkro. CategoryAttribute groups it under "Opcija" in a property
    ''' grid.
    ''' </summary>
    <CategoryAttribute("Opcija")> _
    Public Property ViseTvrtkiSinkroBool() As Boolean
        Get
            ' Any non-zero value means on, so a stored 2 reads as True.
            If _ViseTvrtkiSinkro = 0 Then Return False
            Return True
        End Get
        Set(ByVal value As Boolean)
            ' Goes through the Integer property rather than the field, so anything that setter
            ' does also runs here.
            If value = True Then
                ViseTvrtkiSinkro = 1
            Else
                ViseTvrtkiSinkro = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' IZRADIO TEKST IZNAD DATUMA (NARUDZBENICE)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property NarudzbeniceTekstIznadDatuma() As Boolean
        Get
            ' Only exactly 1 reads True. No PropertyChanged is raised by this setter.
            If _NarudzbeniceTekstIznadDatuma = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _NarudzbeniceTekstIznadDatuma = 1
            Else
                _NarudzbeniceTekstIznadDatuma = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' TEKST TEKST IZNAD DATUMA (NARUDZBENICE)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property NarudzbeniceTekstIznadDatumaTekst() As String
        Get
            Return _NarudzbeniceTekstIznadDatumaTekst
        End Get
        Set(ByVal value As String)
            _NarudzbeniceTekstIznadDatumaTekst = value

            NotifyPropertyChanged("NarudzbeniceTekstIznadDatumaTekst")
        End Set
    End Property

    ''' <summary>
    ''' IZRADIO TEKST IZNAD DATUMA (FAKTURE)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property FaktureTekstIznadDatuma() As Boolean
        Get
            ' Only exactly 1 reads True. No PropertyChanged is raised by this setter.
            If _FaktureTekstIznadDatuma = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _FaktureTekstIznadDatuma = 1
            Else
                _FaktureTekstIznadDatuma = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' TEKST IZNAD DATUMA (FAKTURE)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property FaktureTekstIznadDatumaTekst() As String
        Get
            Return _FaktureTekstIznadDatumaTekst
        End Get
        Set(ByVal value As String)
            _FaktureTekstIznadDatumaTekst = value
            NotifyPropertyChanged("FaktureTekstIznadDatumaTekst")
        End Set
    End Property

    ''' <summary>
    ''' IZRADIO TEKST IZNAD DATUMA (PONUDE)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PonudeTekstIznadDatuma() As Boolean
        Get
            ' Only exactly 1 reads True. No PropertyChanged is raised by this setter.
            If _PonudeTekstIznadDatuma = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _PonudeTekstIznadDatuma = 1
            Else
                _PonudeTekstIznadDatuma = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' TEKST IZNAD DATUMA (PONUDE)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PonudeTekstIznadDatumaTekst() As String
        Get
            Return _PonudeTekstIznadDatumaTekst
        End Get
        Set(ByVal value As String)
            _PonudeTekstIznadDatumaTekst = value
            NotifyPropertyChanged("PonudeTekstIznadDatumaTekst")
        End Set
    End Property

    ''' <summary>
    ''' IZRADIO TEKST IZNAD DATUMA (OTPREMNICE)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property OtpremniceTekstIznadDatuma() As Boolean
        Get
            ' Only exactly 1 reads True. No PropertyChanged is raised by this setter.
            If _OtpremniceTekstIznadDatuma = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _OtpremniceTekstIznadDatuma = 1
            Else
                _OtpremniceTekstIznadDatuma = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' TEKST IZNAD DATUMA (OTPREMNICE)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property OtpremniceTekstIznadDatumaTekst() As String
        Get
            Return _OtpremniceTekstIznadDatumaTekst
        End Get
        Set(ByVal value As String)
            _OtpremniceTekstIznadDatumaTekst = value
            NotifyPropertyChanged("OtpremniceTekstIznadDatumaTekst")
        End Set
    End Property

    ''' <summary>
    ''' IZRADIO OTPREMNICE
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property OtpremniceIzradio() As Boolean
        Get
            ' Only exactly 1 reads True; the setter writes 0 or 1 and then notifies bound forms.
            If _OtpremniceIzradio = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _OtpremniceIzradio = 1
            Else
                _OtpremniceIzradio = 0
            End If
            NotifyPropertyChanged("OtpremniceIzradio")
        End Set
    End Property


    ''' <summary>
    ''' IZRADIO OTPREMNICE TEKST
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property OtpremniceIzradioTekst() As String
        Get
            Return _OtpremniceIzradioTekst
        End Get
        Set(ByVal value As String)
            _OtpremniceIzradioTekst = value
            NotifyPropertyChanged("OtpremniceIzradioTekst")
        End Set
    End Property

    ''' <summary>
    ''' IZRADIO PONUDE BROJ/GODINA
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PonudeBrojOdobrenje() As Boolean
        Get
            ' Only exactly 1 reads True; the setter writes 0 or 1 and then notifies bound forms.
            If _PonudeBrojOdobrenje = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _PonudeBrojOdobrenje = 1
            Else
                _PonudeBrojOdobrenje = 0
            End If

            NotifyPropertyChanged("PonudeBrojOdobrenje")
        End Set
    End Property

    ''' <summary>
    ''' IZRADIO FAKTURE BROJ/GODINA
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property FaktureBrojOdobrenje() As Boolean
        Get
            If _FaktureBrojOdobrenje = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _FaktureBrojOdobrenje = 1
            Else
                _FaktureBrojOdobrenje = 0
            End If
            NotifyPropertyChanged("FaktureBrojOdobrenje")
        End Set
    End Property

    ''' <summary>
    ''' IZRADIO PONUDE
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PonudeIzradio() As Boolean
        Get
            If _PonudeIzradio = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _PonudeIzradio = 1
            Else
                _PonudeIzradio = 0
            End If
            NotifyPropertyChanged("PonudeIzradio")
        End Set
    End Property

    ''' <summary>
    ''' IZRADIO FAKTURE
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property FaktureIzradio() As Boolean
        Get
            If _FaktureIzradio = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _FaktureIzradio = 1
            Else
                _FaktureIzradio = 0
            End If
            NotifyPropertyChanged("FaktureIzradio")
        End Set
    End Property

    ''' <summary>
    ''' IZRADIO FAKTURE POSLOVNA JEDINICA
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property FakturePoslovnaJedinica() As Boolean
        Get
            If _FakturePoslovnaJedinica = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _FakturePoslovnaJedinica = 1
            Else
                _FakturePoslovnaJedinica = 0
            End If
            NotifyPropertyChanged("FakturePoslovnaJedinica")
        End Set
    End Property

    ''' <summary>
    ''' IZRADIO FAKTURE POSLOVNA JEDINICA TEKST
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property FakturePoslovnaJedinicaTekst() As String
        Get
            Return _FakturePoslovnaJedinicaTekst
        End Get
        Set(ByVal value As String)
            _FakturePoslovnaJedinicaTekst = value
            NotifyPropertyChanged("FakturePoslovnaJedinicaTekst")
        End Set
    End Property

    ''' <summary>
    ''' IZRADIO BROJ KOPIJA ISPISA DOKUMENTA UZ POVEZIVANJE
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property DokumentiIspisBrojKopijaPovezi() As Boolean
        Get
            ' Only exactly 1 reads True; the setter writes 0 or 1 and then notifies bound forms.
            If _DokumentiIspisBrojKopijaPovezi = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _DokumentiIspisBrojKopijaPovezi = 1
            Else
                _DokumentiIspisBrojKopijaPovezi = 0
            End If
            NotifyPropertyChanged("DokumentiIspisBrojKopijaPovezi")
        End Set
    End Property

    ''' <summary>
    ''' IZRADIO BROJ KOPIJA ISPISA DOKUMENTA PROGRAM
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property DokumentiIspisBrojKopijaProgram() As Boolean
        Get
            If _DokumentiIspisBrojKopijaProgram = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _DokumentiIspisBrojKopijaProgram = 1
            Else
                _DokumentiIspisBrojKopijaProgram = 0
            End If
            NotifyPropertyChanged("DokumentiIspisBrojKopijaProgram")
        End Set
    End Property

    ''' <summary>
    ''' IZRADIO BROJ KOPIJA ISPISA DOKUMENTA PROGRAM
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property DokumentiPDFIspisBrojStranice() As Byte
        Get
            Return _DokumentiPDFIspisBrojStranice
        End Get
        Set(ByVal value As Byte)
            ' Byte limits this to 0 through 255. Each assignment notifies bound forms, even with
            ' the same value.
            _DokumentiPDFIspisBrojStranice = value
            NotifyPropertyChanged("DokumentiPDFIspisBrojStranice")
        End Set
    End Property


    ''' <summary>
    ''' IZRADIO NARUDZBENICE
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property NarudzbeniceIzradio() As Boolean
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

    ''' <summary>
    ''' IZRADIO NARUDZBENICE TEKST
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property NarudzbeniceIzradioTekst() As String
        Get
            Return _NarudzbeniceIzradioTekst
        End Get
        Set(ByVal value As String)
            _NarudzbeniceIzradioTekst = value
            NotifyPropertyChanged("NarudzbeniceIzradioTekst")
        End Set
    End Property

    ''' <summary>
    ''' IZRADIO NARUDZBENICE BROJ KOPIJA
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property NarudzbeniceIspisBrojKopija() As Integer
        Get
            Return _NarudzbeniceIspisBrojKopija
        End Get
        Set(ByVal Value As Integer)
            ' Stored as given; zero and negative copy counts are not rejected.
            _NarudzbeniceIspisBrojKopija = Value
        End Set
    End Property

    ''' <summary>
    ''' IZRADIO OTPREMNICE BROJ KOPIJA
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property OtpremniceIspisBrojKopija() As Integer
        Get
            Return _OtpremniceIspisBrojKopija
        End Get
        Set(ByVal Value As Integer)
            ' Stored as given; zero and negative copy counts are not rejected.
            _OtpremniceIspisBrojKopija = Value
        End Set
    End Property

    ''' <summary>
    ''' IZRADIO PONUDE BROJ KOPIJA
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PonudeIspisBrojKopija() As Integer
        Get
            Return _PonudeIspisBrojKopija
        End Get
        Set(ByVal Value As Integer)
            ' Stored as given; zero and negative copy counts are not rejected.
            _PonudeIspisBrojKopija = Value
        End Set
    End Property

    ''' <summary>
    ''' IZRADIO FAKTURE BROJ KOPIJA
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property FaktureIspisBrojKopija() As Integer
        Get
            Return _FaktureIspisBrojKopija
        End Get
        Set(ByVal Value As Integer)
            ' Stored as given; zero and negative copy counts are not rejected.
            _FaktureIspisBrojKopija = Value
        End Set
    End Property

    ''' <summary>
    ''' URACUNAJ OVISNE TROSKOVE U NABAVNU CIJENU
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property UracunajOvisneUNabavnuCijenu() As Boolean
        Get
            ' Any non-zero stored value reads as True.
            If _UracunajOvisneUNabavnuCijenu = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(ByVal Value As Boolean)
            ' Writes 0 or 1 but raises no PropertyChanged, unlike DostavniceDostavljac, so bound
            ' controls are not refreshed by changes made in code.
            If Value = True Then
                _UracunajOvisneUNabavnuCijenu = 1
            Else
                _UracunajOvisneUNabavnuCijenu = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' DOSTAVNICI NAKON KUPCA UVIJEK PITAJ DOSTAVLJACA S LISTE
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property DostavniceDostavljac() As Boolean
        Get
            ' Any non-zero stored value reads as True.
            If _DostavniceDostavljac = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _DostavniceDostavljac = 1
            Else
                _DostavniceDostavljac = 0
            End If
            NotifyPropertyChanged("DostavniceDostavljac")
        End Set
    End Property

    ''' <summary>
    ''' UZ INOZENMG KUPCA UVIJEK PITAJ ZA JEZIK RACUNA
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property InozemniPitajJezik() As Boolean
        Get
            ' Any non-zero stored value reads as True.
            If _InozemniPitajJezik = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(ByVal Value As Boolean)
            ' Writes 0 or 1 with no PropertyChanged.
            If Value = True Then
                _InozemniPitajJezik = 1
            Else
                _InozemniPitajJezik = 0
            End If
        End Set
    End Property


    ''' <summary>
    ''' VISINA PROZORA UNOS FAKTURE ARTIKLI
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ProzorUlazneFaktureArtikliVisina() As Integer
        Get
            Return _ProzorUlazneFaktureArtikliVisina
        End Get
        Set(ByVal Value As Integer)
            ' Stored as given; zero and negative heights are not rejected.
            _ProzorUlazneFaktureArtikliVisina = Value
        End Set
    End Property

    ''' <summary>
    ''' VISINA PROZORA PONUDE ARTIKLI
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ProzorPonudeArtikliVisina() As Integer
        Get
            Return _ProzorPonudeArtikliVisina
        End Get
        Set(ByVal Value As Integer)
            _ProzorPonudeArtikliVisina = Value
        End Set
    End Property

    ''' <summary>
    ''' VISINA PROZORA OTPREMNICE ARTIKLI
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ProzorOtpremniceArtikliVisina() As Integer
        Get
            Return _ProzorOtpremniceArtikliVisina
        End Get
        Set(ByVal Value As Integer)
            _ProzorOtpremniceArtikliVisina = Value
        End Set
    End Property

    ''' <summary>
    ''' VISINA PROZORA FAKTURE ARTIKLI
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ProzorFaktureArtikliVisina() As Integer
        Get
            Return _ProzorFaktureArtikliVisina
        End Get
        Set(ByVal Value As Integer)
            _ProzorFaktureArtikliVisina = Value
        End Set
    End Property

    ''' <summary>
    ''' SAKRIJ GRID PROMJENE SKLADISTE I FAKTURU U PROZORU MANIPULACIJE ARTIKLI
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SkladisteManipulacijaVidljiva() As Boolean
        Get
            ' Any non-zero stored value reads as True. What True means for the grid is decided
            ' where the property is read.
            If _SkladisteManipulacijaVidljiva = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _SkladisteManipulacijaVidljiva = 1
            Else
                _SkladisteManipulacijaVidljiva = 0
            End If
            NotifyPropertyChanged("SkladisteManipulacijaVidljiva")
        End Set
    End Property

    ''' <summary>
    ''' SAKRIJ GRID PROMJENE SKLADISTE I FAKTURU U PROZORU MANIPULACIJE USLUGE
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property UslugeManipulacijaVidljiva() As Boolean
        Get
            ' Any non-zero stored value reads as True.
            If _UslugeManipulacijaVidljiva = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _UslugeManipulacijaVidljiva = 1
            Else
                _UslugeManipulacijaVidljiva = 0
            End If
            NotifyPropertyChanged("UslugeManipulacijaVidljiva")
        End Set
    End Property

    ''' <summary>
    ''' VRATI VRIJEDNOST KOMBA SLOVO U SKLADISTE ZADNJEG KLIKA
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SkladisteKomboSlova() As Integer
        Get
            Return _SkladisteKomboSlova
        End Get
        Set(ByVal Value As Integer)
            _SkladisteKomboSlova = Value
        End Set
    End Property

    ''' <summary>
    ''' VRATI VRIJEDNOST KOMBA SLOVO U USLUGE ZADNJEG KLIKA
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property UslugeKomboSlova() As Integer
        Get
            Return _UslugeKomboSlova
        End Get
        Set(ByVal Value As Integer)
            _UslugeKomboSlova = Value
        End Set
    End Property

    ''' <summary>
    ''' AKTIVNI ARTIKLI U SKLADISTU
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SkladisteAktivniArtikli() As Integer
        Get
            Return _SkladisteAktivniArtikli
        End Get
        Set(ByVal Value As Integer)
            _SkladisteAktivniArtikli = Value
        End Set
    End Property

    ''' <summary>
    ''' VRATI VRIJEDNOST KOMBA SKLADISTE U KOJEM SE SELEKTIRAO SPECIFICNI ARTIKL
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SkladisteOdabranoSkladiste() As Integer
        Get
            Return _SkladisteOdabranoSkladiste
        End Get
        Set(ByVal Value As Integer)
            _SkladisteOdabranoSkladiste = Value
        End Set
    End Property

    ''' <summary>
    ''' DA LI JE ZELJENO PRIKAZATI STATISTIKE ARTIKALA U PROZORU UNOSA ULAZNE FAKTURE
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ProzorUlazneFaktureStatistika() As Boolean
        Get
            ' Only exactly 1 reads True. No PropertyChanged is raised by this setter.
            If _ProzorUlazneFaktureStatistika = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _ProzorUlazneFaktureStatistika = 1
            Else
                _ProzorUlazneFaktureStatistika = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' DA LI JE ZELJENO PRIKAZATI STATISTIKE ARTIKALA U PROZORU UNOSA PONUDE
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ProzorPonudeStatistika() As Boolean
        Get
            If _ProzorPonudeStatistika = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _ProzorPonudeStatistika = 1
            Else
                _ProzorPonudeStatistika = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' DA LI JE ZELJENO PRIKAZATI STATISTIKE ARTIKALA U PROZORU UNOSA OTPREMNICE
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ProzorOtpremniceStatistika() As Boolean
        Get
            If _ProzorOtpremniceStatistika = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _ProzorOtpremniceStatistika = 1
            Else
                _ProzorOtpremniceStatistika = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' DA LI JE ZELJENO PRIKAZATI STATISTIKE ARTIKALA U PROZORU UNOSA FAKTURE
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ProzorFaktureStatistika() As Boolean
        Get
            If _ProzorFaktureStatistika = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _ProzorFaktureStatistika = 1
            Else
                _ProzorFaktureStatistika = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' GLAVNA FORMA, PRODAJA LAYOUT
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property GlavnaLayoutProdaja() As Boolean
        Get
            ' The three layout flags are separate fields. Nothing here keeps them exclusive, so
            ' all three can be True at once, or none.
            If _GlavnaLayoutProdaja = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _GlavnaLayoutProdaja = 1
            Else
                _GlavnaLayoutProdaja = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' GLAVNA FROMA, OSNOVNO LAYOUT
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property GlavnaLayoutOsnovno() As Boolean
        Get
            If _GlavnaLayoutOsnovno = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _GlavnaLayoutOsnovno = 1
            Else
                _GlavnaLayoutOsnovno = 0
            End If
        End Set
    End Property


    ''' <summary>
    ''' GLAVNA FROMA, NABAVA LAYOUT
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property GlavnaLayoutNabava() As Boolean
        Get
            If _GlavnaLayoutNabava = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _GlavnaLayoutNabava = 1
            Else
                _GlavnaLayoutNabava = 0
            End If
        End Set
    End Property


    ''' <summary>
    ''' PRIKAZI PDV_ID
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PartnerIspisPDV_ID() As Boolean
        Get
            ' Only exactly 1 reads True. No PropertyChanged is raised by this setter.
            If _PartnerIspisPDV_ID = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _PartnerIspisPDV_ID = 1
            Else
                _PartnerIspisPDV_ID = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' PRIKAZI DODATNE INFORMACIJE O PARTNERU
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PartnerIspisDodatno() As Boolean
        Get
            ' Only exactly 1 reads True. No PropertyChanged is raised by this setter.
            If _PartnerIspisDodatno = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _PartnerIspisDodatno = 1
            Else
                _PartnerIspisDodatno = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' DODAJ OPCIONI MBO PARTNERU
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PartnerIspisMBOIB() As Integer
        Get
            Return _PartnerIspisMBOIB
        End Get
        Set(ByVal Value As Integer)
            ' Stored as given; any integer is accepted.
            _PartnerIspisMBOIB = Value
        End Set
    End Property

    ''' <summary>
    ''' AUTOMATSKA SIFRA PODESI ARTIKLI
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property AutoSifraArtikliPrefiks() As String
        Get
            Return _AutoSifraArtikliPrefiks
        End Get
        Set(ByVal Value As String)
            ' Stored as given; Nothing and an empty prefix are not told apart here.
            _AutoSifraArtikliPrefiks = Value
        End Set
    End Property

    ''' <summary>
    ''' AUTOMATSKA SIFRA PODESI USLUGE
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property AutoSifraUslugePrefiks() As String
        Get
            Return _AutoSifraUslugePrefiks
        End Get
        Set(ByVal Value As String)
            ' Stored as given; Nothing and an empty prefix are not told apart here.
            _AutoSifraUslugePrefiks = Value
        End Set
    End Property

    ''' <summary>
    ''' AUTOMATSKA SIFRA PODESI ARTIKLI
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property AutoSifraArtikliSufiks() As String
        Get
            Return _AutoSifraArtikliSufiks
        End Get
        Set(ByVal Value As String)
            _AutoSifraArtikliSufiks = Value
        End Set
    End Property

    ''' <summary>
    ''' AUTOMATSKA SIFRA PODESI USLUGE
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property AutoSifraUslugeSufiks() As String
        Get
            Return _AutoSifraUslugeSufiks
        End Get
        Set(ByVal Value As String)
            _AutoSifraUslugeSufiks = Value
        End Set
    End Property

    ''' <summary>
    ''' AUTOMATSKA SIFRA NACIN
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property AutoSifreNacin() As Byte
        Get
            Return _AutoSifreNacin
        End Get
        Set(ByVal Value As Byte)
            ' Any byte is accepted; the value is not checked against a list of modes.
            _AutoSifreNacin = Value
        End Set
    End Property

    ''' <summary>
    ''' The rounding mode is worked out from NacinZaokruzivanje on every read, so a change to that
    ''' byte takes effect on the next read with no refresh step. CategoryAttribute groups it under
    ''' "Opcija" in a property grid.
    ''' </summary>
    <CategoryAttribute("Opcija")> _
    Public ReadOnly Property ZaokruzivanjeDecimala() As MidpointRounding
        Get
            ' Only 0 selects rounding to even; every other stored byte, 1 through 255, selects
            ' rounding away from zero. With decimals, Math.Round(2.5D, 0) gives 2 under ToEven and
            ' 3 under AwayFromZero, and 0.125D to two places gives 0.12 and 0.13.
            If _NacinZaokruzivanje = 0 Then
                Return MidpointRounding.ToEven
            Else
                Return MidpointRounding.AwayFromZero
            End If
        End Get
    End Property

    ''' <summary>
    ''' NACIN ZAKRUZIVANJA - !!!
    ''' </summary>
    ''' <value></value>
    ''' <returns>0-MidpointRounding.ToEven || 1-MidpointRounding.AwayFromZero</returns>
    ''' <remarks></remarks>
    Public Property NacinZaokruzivanje() As Byte
        Get
            Return _NacinZaokruzivanje
        End Get
        Set(ByVal Value As Byte)
            ' Any byte is accepted and read back unchanged, while ZaokruzivanjeDecimala treats
            ' every value above 0 like 1. No PropertyChanged is raised, so a bound control showing
            ' either property is not told about the change.
            _NacinZaokruzivanje = Value
        End Set
    End Property

    ''' <summary>
    ''' STRIKTNO RACUNANJE
    ''' </summary>
    ''' <value></value>
    ''' <returns>0-NE || 1-DA</returns>
    ''' <remarks></remarks>
    Public Property StriktnoRacunanje() As Boolean
        Get
            ' Only exactly 1 reads True, matching the documented 0 and 1; any other number reads
            ' False.
            If _StriktnoRacunanje = 1 Then Return True
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _StriktnoRacunanje = 1
            Else
                _StriktnoRacunanje = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' PERIODICNI, OPCIJA FILTER DATUM
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PeriodicniOpcijaFilterDatum() As Byte
        Get
            Return _PeriodicniOpcijaFilterDatum
        End Get
        Set(ByVal Value As Byte)
            _PeriodicniOpcijaFilterDatum = Value
        End Set
    End Property

    ''' <summary>
    ''' PITAJ ZA SLANJE MAIL 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SlanjeMail() As Byte
        Get
            Return _SlanjeMail
        End Get
        Set(ByVal value As Byte)
            _SlanjeMail = value
        End Set
    End Property


    ''' <summary>
    ''' KOLONE SIRINE PROZORA FAKTURE GRID
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property FaktureGridSirinaKolona() As String
        Get
            Return _FaktureGridKolonaSirine
        End Get
        Set(ByVal value As String)
            ' The text is stored unparsed; no check is made that it matches the grid's columns.
            _FaktureGridKolonaSirine = value
        End Set
    End Property

    ''' <summary>
    ''' KOLONE VIDLJIVE U ROZORU FAKTURE GRID
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property FaktureGridKolonaVidljive() As String
        Get
            Return _FaktureGridKolonaVidljive
        End Get
        Set(ByVal value As String)
            ' The text is stored unparsed; no check is made that it matches the grid's columns.
            _FaktureGridKolonaVidljive = value
        End Set
    End Property

    ''' <summary>
    ''' TIP NAZIVA GRIDA PROZORA FAKTURE
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property FaktureGrid() As String
        Get
            Return _FaktureGrid
        End Get
        Set(ByVal value As String)
            _FaktureGrid = value
        End Set
    End Property

    ''' <summary>
    ''' TIP NAZIVA GRIDA PROZORA FAKTURE PREDUJAM
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property FakturePredujamGrid() As String
        Get
            Return _FakturePredujamGrid
        End Get
        Set(ByVal value As String)
            _FakturePredujamGrid = value
        End Set
    End Property

    ''' <summary>
    ''' KOLONE SIRINE PROZORA FAKTURE PREDUJAM
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property FakturePredujamGridKolonaSirine() As String
        Get
            Return _FakturePredujamGridKolonaSirine
        End Get
        Set(ByVal value As String)
            _FakturePredujamGridKolonaSirine = value
        End Set
    End Property

    ''' <summary>
    ''' KOLONE VIDLJIVE U PROZORU FAKTURE PREDUJAM
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property FakturePredujamGridKolonaVidljive() As String
        Get
            Return _FakturePredujamGridKolonaVidljive
        End Get
        Set(ByVal value As String)
            _FakturePredujamGridKolonaVidljive = value
        End Set
    End Property

    ''' <summary>
    ''' KOLONE SIRINE PROZORA OTPREMNICE GRID
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property OtpremniceGridSirineKolona() As String
        Get
            Return _OtpremniceGridKolonaSirine
        End Get
        Set(ByVal value As String)
            _OtpremniceGridKolonaSirine = value
        End Set
    End Property

    ''' <summary>
    ''' KOLONE VIDLJIVE U ROZORU OTPREMNICE GRID
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property OtpremniceGridKolonaVidljive() As String
        Get
            Return _OtpremniceGridKolonaVidljive
        End Get
        Set(ByVal value As String)
            _OtpremniceGridKolonaVidljive = value
        End Set
    End Property

    ''' <summary>
    ''' TIP NAZIVA GRIDA OTPREMNICE GRID
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property OtpremniceGrid() As String
        Get
            Return _OtpremniceGrid
        End Get
        Set(ByVal value As String)
            _OtpremniceGrid = value
        End Set
    End Property

    ''' <summary>
    ''' KOLONE SIRINE PROZORA PONUDE GRID
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PonudeGridSirineKolona() As String
        Get
            Return _PonudeGridKolonaSirine
        End Get
        Set(ByVal value As String)
            _PonudeGridKolonaSirine = value
        End Set
    End Property

    ''' <summary>
    ''' KOLONE VIDLJIVE U ROZORU PONUDE GRID
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PonudeGridKolonaVidljive() As String
        Get
            Return _PonudeGridKolonaVidljive
        End Get
        Set(ByVal value As String)
            _PonudeGridKolonaVidljive = value
        End Set
    End Property

    ''' <summary>
    ''' TIP NAZIVA GRIDA PONUDE GRID
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PonudeGrid() As String
        Get
            Return _PonudeGrid
        End Get
        Set(ByVal value As String)
            _PonudeGrid = value
        End Set
    End Property

    ''' <summary>
    ''' SIRINA KOLONA PRIMKE DOBAVLJACA
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property UlazniRacuniGridSirineKolona() As String
        Get
            Return _UlazniRacuniGridKolonaSirine
        End Get
        Set(ByVal value As String)
            _UlazniRacuniGridKolonaSirine = value
        End Set
    End Property


    ''' <summary>
    ''' TIP NAZIVA GRIDA PRIMKE DOBAVLJACA
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property UlazniRacuniGrid() As String
        Get
            Return _UlazniRacuniGrid
        End Get
        Set(ByVal value As String)
            _UlazniRacuniGrid = value
        End Set
    End Property

    ''' <summary>
    ''' KOLONE VIDLJIVE U PROZORU PRIMKE DOBAVLJACA
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property UlazniRacuniGridKolonaVidljive() As String
        Get
            Return _UlazniRacuniGridKolonaVidljive
        End Get
        Set(ByVal value As String)
            _UlazniRacuniGridKolonaVidljive = value
        End Set
    End Property

    ''' <summary>
    ''' KOLONE SIRINE PROZORA DOSTAVNICE DOBAVLJACA GRID
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property DostavniceDobavljacaGridSirineKolona() As String
        Get
            Return _DostavniceDobavljacaGridKolonaSirine
        End Get
        Set(ByVal value As String)
            _DostavniceDobavljacaGridKolonaSirine = value
        End Set
    End Property

    ''' <summary>
    ''' TIP NAZIVA GRIDA DOSTAVNICE DOBAVLJACA
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property DostavniceDobavljacaGrid() As String
        Get
            Return _DostavniceDobavljacaGrid
        End Get
        Set(ByVal value As String)
            _DostavniceDobavljacaGrid = value
        End Set
    End Property

End Class
