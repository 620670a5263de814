Imports System.Xml
Imports System.ComponentModel

Partial Public Class OpcijeOperater
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Opcije keeps its settings in private fields, and each field holds its type's default until
    ''' assigned. That means 0 for numbers, False for Boolean, Nothing for String, Font and
    ''' XmlDocument, and Color.Empty for Color. A Date field starts at Date.MinValue, which compares
    ''' earlier than every other date.
    ''' </summary>
    Private _DatumZaOdrzavanje As Date
    ''' <summary>
    ''' Starts at 0 beside the Date above, so a stored count of 0 and a count never assigned look
    ''' the same. As a signed 32-bit Integer it can also go below zero, which none of the Byte
    ''' fields below can.
    ''' </summary>
    Private _OdrzavanjeCount As Integer

    ''' <summary>
    ''' Every Byte field in this class holds 0 to 255 and cannot be negative. In VB, CByte(256) and
    ''' CByte(-1) throw OverflowException, so a value loaded from storage must fall in that range
    ''' before it is assigned to any of these fields.
    ''' </summary>
    Private _DirektSlanjeMail As Byte
    ''' <summary>
    ''' In VB, Byte + Byte yields a Byte. Adding two of these fields, say 200 and 100, therefore
    ''' throws OverflowException under default overflow checking instead of wrapping to 44. Widen to
    ''' Integer before any arithmetic that can pass 255.
    ''' </summary>
    Private _ProvjeraUnosKolicina As Byte
    Private _ProvjeraUnosCijena As Byte
    ''' <summary>
    ''' Starts False. In VB, CInt(True) is -1, not 1, and CBool turns any nonzero number into True.
    ''' Converting this flag to a number and back keeps its truth, but the number itself may not be
    ''' the one expected.
    ''' </summary>
    Private ucitavam As Boolean

    ''' <summary>
    ''' These are Byte, not Boolean. Used directly in an If condition, a Byte is converted with
    ''' CBool, so 1, 2 and 255 all count as True and only 0 counts as False.
    ''' </summary>
    Private _SlanjeMail_SSL As Byte
    Private _SlanjeMail_AutoBcc As Byte
    ''' <summary>
    ''' With VB's = operator a Nothing String equals "", so _SlanjeMail_Host = "" is True before any
    ''' assignment. Is Nothing or String.Equals is needed to tell an unassigned string from an empty
    ''' one.
    ''' </summary>
    Private _SlanjeMail_From As String
    Private _SlanjeMail_Host As String
    ''' <summary>
    ''' The port is stored as text, so any numeric use has to parse it. Integer.TryParse returns
    ''' False for Nothing or for text with non-digits, and the result is left at 0.
    ''' </summary>
    Private _SlanjeMail_Port As String
    ''' <summary>
    ''' Len returns 0 for a Nothing String and &amp; treats Nothing as "". So
    ''' Len(_SlanjeMail_Adresa) and "x" &amp; _SlanjeMail_Adresa work before assignment, while
    ''' _SlanjeMail_Adresa.Length throws NullReferenceException.
    ''' </summary>
    Private _SlanjeMail_Adresa As String
    Private _SlanjeMail_Lozinka As String

    ''' <summary>
    ''' CInt converts text such as "12" to 12 but throws InvalidCastException for "" and for text
    ''' like "abc". A value read as text should therefore be checked before it reaches one of these
    ''' Integer fields.
    ''' </summary>
    Private _UnosViseProzora As Integer
    Private _ProvjeraZaNadogranje As Integer
    Private _ViseTvrtkiSinkro As Integer
    Private _PartneriNazivUnique As Integer

    ''' <summary>
    ''' An Integer field is a value type. Reading it into a local copies the number, and changing
    ''' that local leaves the field unchanged until the local is assigned back.
    ''' </summary>
    Private _SifreProizvodaOdabraniLink As Integer
    Private _SifreProizvodaOdabranaGrupa As Integer
    ''' <summary>
    ''' This String sits among Integer fields. Under VB's default Option Compare Binary, comparing
    ''' it with = against a one-character literal is case-sensitive, so "a" and "A" differ.
    ''' </summary>
    Private _SifreProizvodaOdabranoSlovo As String
    Private _SifreProizvodaNazivCheckiran As Integer
    Private _SastavniceIspisDodatno As Integer
    Private _SastavniceIspisDodatnoKolicina As Integer

    ''' <summary>
    ''' With these Integers, VB's / operator returns a Double, so 7 / 2 gives 3.5 while \ gives the
    ''' Integer 3. Dividing by a field still at 0 gives Infinity with / but throws
    ''' DivideByZeroException with \.
    ''' </summary>
    Private _FaktureBrojOdobrenje As Integer
    Private _PonudeBrojOdobrenje As Integer
    Private _PonudaVrijediDo As Integer
    Private _RacunRokPlacanja As Integer

    Private _UslugeNazivUnique As Integer
    Private _ArtikliNazivUnique As Integer


    ''' <summary>
    ''' System.Drawing.Size takes Integer Width and Height, so this width and the height below can
    ''' build a Size without conversion. Both start at 0, which gives a Size equal to Size.Empty
    ''' until they are assigned.
    ''' </summary>
    Private _SifrePartneriView As Integer
    Private _SifrePartneriWidth As Integer
    Private _SifrePartneriHeight As Integer
    Private _SifreArtikliView As Integer

    ''' <summary>
    ''' A Color field starts as Color.Empty, which has IsEmpty True and alpha 0; it is not black.
    ''' Color equality also compares how the color was named. For example, Color.Black and
    ''' Color.FromArgb(255, 0, 0, 0) are not equal, even though both return ToArgb() = -16777216.
    ''' Compare stored colors by ToArgb() when only the channel values matter.
    ''' </summary>
    Private _pnlBojaTop As Color
    ''' <summary>
    ''' Color is a structure, so assigning one of these fields to another copies the value. Changing
    ''' either field afterwards leaves the other as it was.
    ''' </summary>
    Private _pnlBojaPnl As Color
    ''' <summary>
    ''' Color.Empty.ToArgb() returns 0, the same as Color.FromArgb(0, 0, 0, 0).ToArgb(). An ARGB
    ''' test therefore cannot tell an unassigned color from transparent black, but IsEmpty can.
    ''' </summary>
    Private _BojaProdaja As Color
    Private _BojaNabava As Color

    ''' <summary>
    ''' Both start as Nothing. The String.Trim method called on either throws
    ''' NullReferenceException, while VB's Trim function returns "" when given Nothing.
    ''' </summary>
    Private _GUserName As String
    Private _PIme As String

    ''' <summary>
    ''' Under Option Strict Off, an Integer assigned here is narrowed implicitly. Under Option
    ''' Strict On, the assignment does not compile without an explicit CByte.
    ''' </summary>
    Private _PocetniProzorPrikazan As Byte
    Private _OtpremniceTekstIznadDatuma As Byte
    ''' <summary>
    ''' Strings are immutable. Replace, Trim or ToUpper called on _OtpremniceTekstIznadDatumaTekst
    ''' returns a new String and leaves the field unchanged unless the result is assigned back.
    ''' </summary>
    Private _OtpremniceTekstIznadDatumaTekst As String

    Private _PonudeTekstIznadDatuma As Byte
    Private _PonudeTekstIznadDatumaTekst As String

    Private _FaktureTekstIznadDatuma As Byte
    Private _FaktureTekstIznadDatumaTekst As String

    Private _NarudzbeniceTekstIznadDatuma As Byte
    Private _NarudzbeniceTekstIznadDatumaTekst As String

    Private _OtpremniceIspisBrojKopija As Integer
    Private _OtpremniceIzradio As Byte
    Private _OtpremniceIzradioTekst As String

    Private _PonudeIspisBrojKopija As Integer
    ''' <summary>
    ''' Byte.Parse("256") throws OverflowException, while Byte.TryParse("256", x) returns False and
    ''' sets x to 0. The TryParse form lets a load continue past an out-of-range value.
    ''' </summary>
    Private _DokumentiIspisBrojKopijaPovezi As Byte
    Private _DokumentiIspisBrojKopijaProgram As Byte
    Private _DokumentiPDFIspisBrojStranice As Byte
    Private _PonudeIzradio As Byte

    Private _FaktureIspisBrojKopija As Integer
    Private _FaktureIzradio As Byte
    Private _FakturePoslovnaJedinica As Byte
    Private _FakturePoslovnaJedinicaTekst As String

    Private _NarudzbeniceIspisBrojKopija As Integer
    Private _NarudzbeniceIzradio As Byte
    Private _NarudzbeniceIzradioTekst As String
    Private _DostavniceDostavljac As Byte

    ''' <summary>
    ''' VB's CByte(True) gives 255, but Convert.ToByte(True) gives 1. A Boolean written into one of
    ''' these Byte fields therefore ends up as a different number depending on which conversion is
    ''' used.
    ''' </summary>
    Private _UracunajOvisneUNabavnuCijenu As Byte
    Private _InozemniPitajJezik As Byte
    Private _SkladisteManipulacijaVidljiva As Byte
    Private _UslugeManipulacijaVidljiva As Byte

    Private _SkladisteKomboSlova As Integer
    Private _UslugeKomboSlova As Integer

    ''' <summary>
    ''' If either Integer is used as an index into a zero-based collection, its default 0 already
    ''' selects the first entry. That default cannot also stand for no selection.
    ''' </summary>
    Private _SkladisteAktivniArtikli As Integer
    Private _SkladisteOdabranoSkladiste As Integer

    Private _ProzorFaktureStatistika As Byte
    Private _ProzorPonudeStatistika As Byte
    Private _ProzorOtpremniceStatistika As Byte
    Private _ProzorUlazneFaktureStatistika As Byte

    Private _ProzorFaktureArtikliVisina As Integer
    Private _ProzorPonudeArtikliVisina As Integer
    Private _ProzorOtpremniceArtikliVisina As Integer
    Private _ProzorUlazneFaktureArtikliVisina As Integer

    ''' <summary>
    ''' Select Case on a Byte compares by value. Case 1 matches only 1, and Case Else catches 0 and
    ''' every other unlisted value up to 255.
    ''' </summary>
    Private _GlavnaLayoutOsnovno As Byte
    Private _GlavnaLayoutNabava As Byte
    Private _GlavnaLayoutProdaja As Byte

    Private _StriktnoRacunanje As Byte

    Private _NacinZaokruzivanje As Byte
    ''' <summary>
    ''' While both are Nothing, _AutoSifraArtikliPrefiks &amp; "12" &amp; _AutoSifraArtikliSufiks
    ''' gives "12", because &amp; treats a Nothing String as empty. The same holds for the Usluge
    ''' pair.
    ''' </summary>
    Private _AutoSifraArtikliPrefiks As String
    Private _AutoSifraUslugePrefiks As String
    Private _AutoSifraArtikliSufiks As String
    Private _AutoSifraUslugeSufiks As String
    Private _AutoSifreNacin As Byte

    Private _PeriodicniOpcijaFilterDatum As Byte

    ''' <summary>
    ''' String.Format inserts "" for a Nothing argument, so these fields can be formatted into text
    ''' before they are assigned. A Nothing format string, however, makes String.Format throw
    ''' ArgumentNullException.
    ''' </summary>
    Private _OpomenaTekstPrije As String
    Private _OpomenaTekstPoslije As String
    Private _OpomenaTekstPotpis As String
    Private _OpomenaNaslov As String
    Private _OpomenaPotpis As Byte
    Private _OpomenaMailNaslov As String
    Private _OpomenaMailPoruka As String


    ''' <summary>
    ''' At class level, Dim declares a Private field, the same as the Private lines around it. VB
    ''' keywords are case-insensitive, so "decimal" and "byte" written in lower case are the same
    ''' System.Decimal and System.Byte.
    ''' </summary>
    Dim _FakturaMargineLijevo As decimal
    ''' <summary>
    ''' Decimal stores base-10 digits exactly, so 0.1D + 0.2D equals 0.3D, which is not true for
    ''' Double. Math.Round on a Decimal rounds half to even by default: Math.Round(2.5D) is 2 unless
    ''' MidpointRounding.AwayFromZero is passed.
    ''' </summary>
    Dim _FakturaMargineDesno As Decimal

    Private _FakturaRedosljedNazivSifra As Byte
    Private _FakturaIspisSlovima As Byte
    Private _FakturaInozemniTecaj As Byte
    Private _FakturaInozemniSWIFT As Byte
    Private _FakturaInozemniIBAN As Byte
    Private _FakturaInozemniDevizniRacun As Byte
    Private _FakturaInozemniIspisSlovima As Byte
    Private _FakturaMargine As Byte
    Private _FakturaPECAT As Byte
    ''' <summary>
    ''' Decimal keeps trailing zeros in its scale. 1.50D equals 1.5D, but ToString gives "1.50" for
    ''' one and "1.5" for the other.
    ''' </summary>
    Private _FakturaPecatSirina As decimal
    Private _FakturaPecatVisina As Decimal
    ''' <summary>
    ''' Converting an Integer to an Enum with CType never checks the value, so a number outside the
    ''' enum's members converts without error. [Enum].IsDefined tells whether it names a member.
    ''' </summary>
    Private _FakturaAutoPecatSize As Integer
    Private _FakturaPecatPozicija As Integer
    Private _FakturaDatumOtprema As Byte

    Private _FakturaTekstPrijeArtikala As String
    Private _FakturaMaloprodajniNacin As Byte
    ''' <summary>
    ''' If one of these Bytes is passed as the digit count to Math.Round on a Decimal, only 0 to 28
    ''' are accepted. A value of 29 or more throws ArgumentOutOfRangeException.
    ''' </summary>
    Private _FakturaKolicinaDecimala As Byte
    Private _FakturaCijenaDecimala As Byte
    Private _FakturaTesktIspredDatumaBool As Byte
    Private _FakturaTesktIspredDatuma As String
    Private _FakturaNacinPlacanja As Byte
    Private _FakturaNacinPlacanjaPozicija As Integer

    Private _FakturaArtikliDodatnoCrta As Byte
    ''' <summary>
    ''' Color.FromArgb(a, r, g, b) throws ArgumentException when any channel is outside 0 to 255.
    ''' Channel values rebuilt from storage for this field have to be range-checked first.
    ''' </summary>
    Private _FakturaArtikliDodatnoCrtaBoja As Color
    ''' <summary>
    ''' Decimal to Single is a widening conversion in VB, so a Decimal width passes to a GDI+ call
    ''' taking Single without a cast. Single keeps only about 7 significant digits, though.
    ''' </summary>
    Private _FakturaArtikliDodatnoCrtaSirina As Decimal

    Private _FakturaUkupnoBold As Byte

    Private _IspisRekapitulacijaPoreza As Byte
    Private _IspisRekapitulacijaPorezaPonude As Byte
    Private _ToolStripDockDdesno As Byte

    Private _FakturaNabCijenaExcel As Byte
    Private _FakturaFooterMBS As Byte
    Private _FakturaFooterOIB As Byte
    Private _FakturaFooterTemeljniKapital As Byte
    Private _FakturaFooterOdgovornaOsoba As Byte
    Private _FakturaHeaderOIB As Byte
    Private _FakturaHeaderPDV_ID As Byte
    Private _FakturaHeaderIBAN As Byte
    Private _FakturaFooterIBAN As Byte
    Private _PonudaHeaderIBAN As Byte
    Private _PonudaFooterIBAN As Byte
    Private _OtpremnicaHeaderIBAN As Byte
    Private _OtpremnicaFooterIBAN As Byte
    Private _FakturaNabCijenaExcelMetoda As Byte
    Private _FakturaNaslovValutaPlacanja As Byte
    Private _NaslovFaktura As String
    Private _NaslovFakturaMalo As String
    Private _FakturaPrimateljAlajn As Integer
    Private _FakturaR1Alajn As Integer
    Private _FakturaOIBPartnerLijevo As Byte
    Private _NarudzbenicaOIBPartnerLijevo As Byte
    Private _PonudaOIBPartnerLijevo As Byte
    Private _OtpremnicaOIBPartnerLijevo As Byte
    ''' <summary>
    ''' Decimal.Parse and CDec read text using the current culture. Under a culture with comma
    ''' decimals, "1,5" gives 1.5, but under en-US the comma is a group separator and the result is
    ''' 15. Passing CultureInfo.InvariantCulture makes the result independent of the machine.
    ''' </summary>
    Private _FakturaRazmakZaglavljePrimatelj As Decimal
    Private _FakturaRazmakNaslov As Decimal
    Private _FakturaRazmakNakonContent As Decimal
    Private _RacunTXTDodatni As String
    Private _FakturaAutoLogoSize As Integer
    Private _RacunR1 As Byte
    Private _FakturaZaglavljeTekst As Integer
    Private _FakturaIspisNazivTvrtka As Byte
    Private _FakturaIspisAdresaTvrtka As Byte
    Private _FakturaIspisSjedisteTvrtka As Byte
    Private _FakturaIspisSjedisteDrzava As Byte
    Private _FakturaIspisMBTvrtke As Byte
    Private _FakturaIspisZiroTvrtka As Byte
    Private _FakturaIspisKontaktTvrtka As Byte
    Private _FakturaIspisMail As Byte
    Private _FakturaIspisTelefon As Byte
    Private _FakturaIspisFax As Byte
    Private _FakturaIspisMobitel As Byte

    ''' <summary>
    ''' _FakturaZaglavljeLogo is an Integer while _FakturaLOGO is a Byte, and the same split is used
    ''' for the other document types. A value copied from an Integer setting into a Byte setting
    ''' must fit between 0 and 255.
    ''' </summary>
    Private _FakturaZaglavljeLogo As Integer
    Private _FakturaGraniceGore As Byte
    Private _FakturaGraniceTop As Byte
    Private _FakturaGraniceRubovi As Byte
    Private _FakturaGraniceDole As Byte
    Private _FakturaGraniceArtikli As Byte
    Private _FakturaIspisBanka As Byte

    ''' <summary>
    ''' Decimal holds up to about 7.9 × 10^28 in either direction. Multiplying two very large
    ''' Decimals throws OverflowException rather than producing Infinity as Double would.
    ''' </summary>
    Private _FakturaDonjaSirina As Decimal
    Private _FakturaGornjaSirina As Decimal
    Private _FakturaArtikliRazmak As Decimal
    Private _FakturaVrhSirina As Decimal
    Private _FakturaArtikliSirina As Decimal
    Private _FakturaRuboviSirina As Decimal
    ''' <summary>
    ''' Color.FromName with a name that is not a known color throws no error. The result has
    ''' IsKnownColor False and ToArgb 0.
    ''' </summary>
    Private _IspisFakturaBojaVrh As Color
    Private _FakturaBojaGore As Color
    Private _IspisFakturaBojaArtikli As Color
    Private _IspisFakturaBojaDole As Color
    Private _IspisFakturaBojaRubovi As Color


    Private _FakturaArtikliSifra As Byte
    Private _FakturaArtikliDodatno As Byte
    Private _FakturaArtikliRUC As Byte
    Private _FakturaArtikliMjera As Byte
    Private _FakturaArtikliKataloski As Byte
    Private _FakturaArtikliRabatKN As Byte
    Private _FakturaArtikliRabatPosto As Byte
    Private _FakturaArtikliPopust As Byte
    Private _FakturaArtikliPopustPosto As Byte
    Private _FakturaArtikliPoreznaStopa As Byte

    Private _FakturaPrikazValuta As byte
    Private _PonudaPrikazValuta As byte

    Private _FakturaArtikliCijena As Byte
    Private _FakturaArtikliIznos As Byte
    Private _PonudaArtikliCijena As Byte
    Private _PonudaArtikliIznos As Byte

    Private _DokumentUnosRabat As Byte
    Private _DokumentUnosRbr As Byte
    Private _DokumentUnosPopust As Byte

    Private _FakturaArtikliCijenaRabat As Byte

    Private _FakturaArtikliSlika As Byte
    Private _FakturaArtikliSlikaVisina As Decimal
    Private _FakturaArtikliSlikaPozicija As Integer
    Private _FakturaArtikliSlikaAutoSize As Integer

    Private _FakturaFooterLogo As Integer
    Private _FakturaLOGO_DOLE As Byte

    Private _FakturaLogoDoleSirina As Decimal
    Private _FakturaLogoDoleVisina As Decimal

    Private _FakturaDoleAutoLogoSize As Integer

    Private _FakturaPotpisDirektora As Byte
    ''' <summary>
    ''' A System.Drawing.Font is immutable and disposable. Changing the size or style means creating
    ''' a new Font, and each instance holds a GDI+ handle that Dispose releases. These Font fields
    ''' start as Nothing, and Graphics.DrawString throws ArgumentNullException when given a Nothing
    ''' font.
    ''' </summary>
    Private _FakturaFontV As System.Drawing.Font
    ''' <summary>
    ''' Font is a class, so assigning one of these fields from another makes both refer to one
    ''' instance. Disposing it through either field leaves both holding a disposed Font.
    ''' </summary>
    Private _FakturaFontVNaziv As System.Drawing.Font
    Private _FakturaFontM As System.Drawing.Font
    ''' <summary>
    ''' New Font(existing, FontStyle.Bold) builds a separate Font with the same family and size.
    ''' Font.Size is a Single, measured in points unless another GraphicsUnit is given.
    ''' </summary>
    Private _FakturaFontDodatno As System.Drawing.Font
    Private _FakturaFontF As System.Drawing.Font
    Private _FakturaFontNaslov As System.Drawing.Font

    Private _FakturaFontDodatnoBoja As Color
    Private _FakturaBojaNaslov As Color
    Private _FakturaBojaContent As Color
    Private _FakturaBojaHeader As Color
    Private _FakturaBojaFooter As Color

    Private _FakturaLOGO As Byte
    Private _FakturaLogoSirina As Decimal
    Private _FakturaLogoVisina As Decimal


    Private _FakturaIspisSatMinuta As Byte
    Private _FakturaIspisFiskal As Byte

    Private _FakturaNazivPoslovneVeleprodaja As String
    Private _FakturaNazivPoslovneMaloprodaja As String
    Private _FakturaNazivPoslovnePredujmovi As String
    Private _FakturaBrojUredjajaVeleprodaja As String
    Private _FakturaBrojUredjajaMaloprodaja As String
    Private _FakturaBrojUredjajaPredujmovi As String

    Private _FakturaFooterImeTvrtke As Integer
    Private _FakturaFooterAdresa As Integer

    Private _FakturaFooterSjediste As Integer
    Private _FakturaFooterTelefon As Integer
    Private _FakturaFooterMobitel As Integer
    Private _FakturaFooterEmail As Integer
    Private _FakturaFooterDrzava As Integer
    Private _FakturaFooterWeb As Integer
    Private _FakturaFooterFax As Integer
    Private _FakturaFooterZiro As Integer
    Private _FakturaFooterBanka As Integer


    Private _FakturaHeaderLinijaIspod As Byte
    Private _FakturaHeaderLinijaIspodBoja As Color
    ''' <summary>
    ''' Line widths for the header and footer rules are Integer, but the other widths in this class
    ''' are Decimal. An implicit Decimal-to-Integer conversion in VB rounds half to even, so 1.5
    ''' becomes 2 and 2.5 also becomes 2.
    ''' </summary>
    Private _FakturaHeaderLinijaIspodWidth As Integer

    Private _FakturaRobuPreuzeo As Byte

    Private _RedniBrojeviArtikliFaktura As Byte

    Private _SjedisteDatumRacun As Byte

    Private _FakturaFooterDodatniTekst As String

    ''' <summary>
    ''' If cast to System.Drawing.StringAlignment, 0 is Near, 1 Center and 2 Far. If cast to
    ''' HorizontalAlignment, 0 is Left, 1 Right and 2 Center. The same Integer therefore maps to
    ''' different positions depending on the enum.
    ''' </summary>
    Private _FakturaFooterAlign As Integer
    Private _FakturaFooterDodatniRazmak As Decimal
    Private _FakturaFooterDodatniTekstAlign As Integer

    Private _FakturaFooterLinijaIznad As Byte
    Private _FakturaFooterLinijaIznadBoja As Color
    Private _FakturaFooterLinijaIznadWidth As Integer

    Private _FakturaPredujamTekstPrijeArtikala As String
    Private _FakturaPredujamTekstPoslijeArtikala As String
    Private _FakturaPredujamMaloprodajniNacin As Byte

    Private _NaslovFakturaPredujam As String
    Private _NaslovFakturaPredujamStorno As String

    '##############################################################
    Private _OtpremnicaIspisSlovima As Byte
    ''' <summary>
    ''' Many fields from here to the Narudzbenica group have Faktura counterparts of the same shape,
    ''' for example _OtpremnicaIspisSlovima and _FakturaIspisSlovima. Each is separate storage, and
    ''' assigning one does not change the other.
    ''' </summary>
    Private _OtpremnicaDvostrukiIspis As Byte
    Private _OtpremnicaDvostrukiIspisCrta As Byte
    Private _OtpremnicaDvostrukiIspisHeader As Byte
    Private _OtpremnicaDvostrukiIspisFooter As Byte
    Private _OtpremnicaIspisDostavljac As Byte
    Private _OtpremnicaIspisDostavljacLinija As Byte
    Private _OtpremnicaIspisDostavljacBold As Byte

    Private _OtpremnicaIspisVozilo As Byte
    Private _OtpremnicaIspisVoziloLinija As Byte
    Private _OtpremnicaIspisVoziloBold As Byte
    Private _OtpremnicaRedosljedNazivSifra As Byte
    Private _OtpremnicaMargine As Byte
    Private _OtpremnicaTekstPrijeArtikala As String
    Private _OtpremnicaFooterMBS As Byte
    Private _OtpremnicaFooterOIB As Byte
    Private _OtpremnicaFooterTemeljniKapital As Byte
    Private _OtpremnicaFooterOdgovornaOsoba As Byte
    Private _OtpremnicaHeaderOIB As Byte
    Private _OtpremnicaKolicinaDecimala As Byte
    Private _OtpremnicaCijenaDecimala As Byte
    Private _OtpremnicaArtikliDodatno As Byte
    Private _OtpremnicaArtikliDodatnoCrta As Byte

    Private _OtpremnicaArtikliRUC As Byte

    Private _OtpremnicaArtikliDodatnoCrtaBoja As Color
    Private _OtpremnicaArtikliDodatnoCrtaSirina As Decimal
    Private _OtpremnicaTesktIspredDatumaBool As Byte
    Private _OtpremnicaTesktIspredDatuma As String
    Private _OtpremnicaUkupnoBold As Byte
    Private _NaslovOtpremnicaMalo As String

    Private _OtpremnicaPrimateljAlajn As Integer
    Private _OtpremnicaRazmakZaglavljePrimatelj As Decimal
    Private _OtpremnicaRazmakNaslov As Decimal
    Private _OtpremnicaRazmakNakonContent As Decimal
    Private _OtpremnicaTXTDodatni As String
    Private _OtpremnicaAutoLogoSize As Integer
    Private _OtpremnicaZaglavljeTekst As Integer
    Private _OtpremnicaIspisNazivTvrtka As Byte
    Private _OtpremnicaIspisAdresaTvrtka As Byte
    Private _OtpremnicaIspisSjedisteTvrtka As Byte
    Private _OtpremnicaIspisSjedisteDrzava As Byte
    Private _OtpremnicaIspisMBTvrtke As Byte
    Private _OtpremnicaIspisZiroTvrtka As Byte
    ''' <summary>
    ''' _OtpremnicaPartnerIspisKontakt and the two fields after it have no counterparts with
    ''' Faktura, Narudzbenica or Ponuda prefixes.
    ''' </summary>
    Private _OtpremnicaPartnerIspisKontakt As Byte
    Private _OtpremnicaPartnerIspisMail As Byte
    Private _OtpremnicaPartnerIspisTelefon As Byte

    Private _OtpremnicaIspisKontaktTvrtka As Byte
    Private _OtpremnicaIspisMail As Byte
    Private _OtpremnicaIspisTelefon As Byte
    Private _OtpremnicaIspisFax As Byte
    Private _OtpremnicaIspisMobitel As Byte
    Private _OtpremnicaZaglavljeLogo As Integer
    Private _OtpremnicaGraniceGore As Byte
    Private _OtpremnicaGraniceTop As Byte
    Private _OtpremnicaGraniceRubovi As Byte
    Private _OtpremnicaGraniceDole As Byte
    Private _OtpremnicaGraniceArtikli As Byte
    Private _OtpremnicaIspisBanka As Byte
    Private _OtpremnicaDonjaSirina As Decimal
    Private _OtpremnicaGornjaSirina As Decimal
    Private _OtpremnicaArtikliRazmak As Decimal
    Private _OtpremnicaVrhSirina As Decimal
    Private _OtpremnicaArtikliSirina As Decimal
    Private _OtpremnicaRuboviSirina As Decimal
    Private _IspisOtpremnicaBojaVrh As Color
    Private _OtpremnicaBojaGore As Color
    Private _IspisOtpremnicaBojaArtikli As Color
    Private _IspisOtpremnicaBojaDole As Color
    Private _IspisOtpremnicaBojaRubovi As Color
    Private _OtpremnicaArtikliSifra As Byte
    Private _OtpremnicaArtikliMjera As Byte
    Private _OtpremnicaArtikliKataloski As Byte
    Private _OtpremnicaArtikliRabatKN As Byte
    Private _OtpremnicaArtikliRabatPosto As Byte
    Private _OtpremnicaArtikliCijenaRabat As Byte
    Private _OtpremnicaArtikliPopust As Byte
    Private _OtpremnicaArtikliPopustPosto As Byte
    Private _OtpremnicaArtikliPoreznaStopa As Byte
    Private _OtpremnicaPotpisDirektora As Byte
    Private _OtpremnicaArtikliSlika As Byte
    Private _OtpremnicaArtikliSlikaVisina As Decimal
    ''' <summary>
    ''' This field and _OtpremnicaArtikliSlikaAutoSize further down are two separate fields whose
    ''' names differ by one letter. Writing to one leaves the other unchanged. The same is true of
    ''' _OtpremicaArtikliSlikaPozicija and _OtpremnicaArtikliSlikaPozicija.
    ''' </summary>
    Private _OtpremicaArtikliSlikaAutoSize As Integer
    Private _OtpremicaArtikliSlikaPozicija As Integer
    Private _OtpremnicaFontV As System.Drawing.Font
    Private _OtpremnicaFontVNaziv As System.Drawing.Font
    Private _OtpremnicaFontM As System.Drawing.Font
    Private _OtpremnicaFontF As System.Drawing.Font
    Private _OtpremnicaFontDodatno As System.Drawing.Font
    Private _OtpremnicaFontNaslov As System.Drawing.Font
    Private _OtpremnicaFontDodatnoBoja As Color
    Private _OtpremnicaBojaNaslov As Color
    Private _OtpremnicaBojaContent As Color
    Private _OtpremnicaBojaHeader As Color
    Private _OtpremnicaBojaFooter As Color
    Private _OtpremnicaLOGO As Byte
    Private _OtpremnicaLogoSirina As Decimal
    Private _OtpremnicaMargineLijevo As Decimal
    Private _OtpremnicaMargineDesno As Decimal
    Private _OtpremnicaLogoVisina As Decimal
    Private _OtpremnicaFooterLogo As Integer
    ''' <summary>
    ''' This field and _OtpremnicaArtikliSlikaAutoSize are declared in addition to
    ''' _OtpremicaArtikliSlikaPozicija and _OtpremicaArtikliSlikaAutoSize above. Code that reads one
    ''' spelling sees nothing written through the other.
    ''' </summary>
    Private _OtpremnicaArtikliSlikaPozicija As Integer
    Private _OtpremnicaArtikliSlikaAutoSize As Integer
    Private _OtpremnicaLOGO_DOLE As Byte
    Private _OtpremnicaLogoDoleSirina As Decimal
    Private _OtpremnicaLogoDoleVisina As Decimal
    Private _OtpremnicaDoleAutoLogoSize As Integer

    Private _OtpremnicaFooterImeTvrtke As Integer
    Private _OtpremnicaFooterAdresa As Integer

    Private _OtpremnicaFooterSjediste As Integer
    Private _OtpremnicaFooterTelefon As Integer
    Private _OtpremnicaFooterMobitel As Integer
    Private _OtpremnicaFooterEmail As Integer
    Private _OtpremnicaFooterDrzava As Integer
    Private _OtpremnicaFooterWeb As Integer
    Private _OtpremnicaFooterFax As Integer
    Private _OtpremnicaFooterZiro As Integer
    Private _OtpremnicaFooterBanka As Integer


    Private _OtpremnicaHeaderLinijaIspod As Byte
    Private _OtpremnicaHeaderLinijaIspodBoja As Color
    Private _OtpremnicaHeaderLinijaIspodWidth As Integer


    Private _OtpremnicaFooterLinijaIznad As Byte
    Private _OtpremnicaFooterLinijaIznadBoja As Color
    Private _OtpremnicaFooterLinijaIznadWidth As Integer

    Private _OtpremnicaRobuPreuzeo As Byte

    ''' <summary>
    ''' The matching Faktura field is named _FakturaIspisSatMinuta, not _FakturaDatumSatMinuta. Code
    ''' that builds field names from a shared pattern will not match both.
    ''' </summary>
    Private _OtpremnicaDatumSatMinuta As Byte
    Private _RedniBrojeviArtikliOtpremnica As Byte

    Private _SjedisteDatumOtpremnica As Byte
    Private _OtpremnicaFooterDodatniTekst As String
    Private _OtpremnicaFooterDodatniRazmak As Decimal

    Private _OtpremnicaFooterAlign As Integer
    Private _OtpremnicaFooterDodatniTekstAlign As Integer

    Private _OtpremnicaPECAT As Byte
    Private _OtpremnicaPecatSirina As decimal
    Private _OtpremnicaPecatVisina As Decimal
    Private _OtpremnicaAutoPecatSize As Integer
    Private _OtpremnicaPecatPozicija As Integer

    'NARUDZBENICE
    Private _NarudzbenicaMargineLijevo As decimal
    ''' <summary>
    ''' The Narudzbenica group declares no CijenaDecimala, IspisSlovima or Inozemni fields, while
    ''' the Faktura and Ponuda groups do. Code written for every document type cannot assume the
    ''' same set of fields.
    ''' </summary>
    Private _NarudzbenicaMargineDesno As Decimal
    Private _NarudzbenicaRedosljedNazivSifra As Byte
    Private _NarudzbenicaMargine As Byte
    Private _NarudzbenicaPECAT As Byte
    Private _NarudzbenicaPecatSirina As decimal
    Private _NarudzbenicaPecatVisina As Decimal
    Private _NarudzbenicaAutoPecatSize As Integer
    Private _NarudzbenicaPecatPozicija As Integer

    Private _NarudzbenicaFooterMBS As Byte
    Private _NarudzbenicaFooterOIB As Byte
    Private _NarudzbenicaFooterTemeljniKapital As Byte
    Private _NarudzbenicaFooterOdgovornaOsoba As Byte
    Private _NarudzbenicaHeaderOIB As Byte
    Private _NarudzbenicaHeaderIBAN As Byte
    Private _NarudzbenicaKolicinaDecimala As Byte

    Private _NarudzbenicaArtikliDodatnoCrta As Byte

    Private _NarudzbenicaArtikliDodatnoCrtaBoja As Color
    Private _NarudzbenicaArtikliDodatnoCrtaSirina As Decimal
    Private _NarudzbenicaTesktIspredDatumaBool As Byte
    Private _NarudzbenicaTesktIspredDatuma As String
    Private _NarudzbenicaUkupnoBold As Byte

    Private _NaslovNarudzbenica As String
    Private _NarudzbenicaPrimateljAlajn As Integer
    Private _NarudzbenicaRazmakZaglavljePrimatelj As Decimal
    Private _NarudzbenicaRazmakNaslov As Decimal
    Private _NarudzbenicaRazmakNakonContent As Decimal

    Private _NarudzbenicaAutoLogoSize As Integer

    Private _NarudzbenicaZaglavljeTekst As Integer

    Private _NarudzbenicaIspisNazivTvrtka As Byte
    Private _NarudzbenicaIspisAdresaTvrtka As Byte
    Private _NarudzbenicaIspisSjedisteTvrtka As Byte
    Private _NarudzbenicaIspisSjedisteDrzava As Byte
    Private _NarudzbenicaIspisMBTvrtke As Byte
    Private _NarudzbenicaIspisZiroTvrtka As Byte

    Private _NarudzbenicaIspisKontaktTvrtka As Byte
    Private _NarudzbenicaIspisMail As Byte
    Private _NarudzbenicaIspisTelefon As Byte
    Private _NarudzbenicaIspisFax As Byte
    Private _NarudzbenicaIspisMobitel As Byte
    ''' <summary>
    ''' _SlanjeMailVertikalno sits among the Narudzbenica fields but has no Narudzbenica prefix. Its
    ''' position in the list has no effect on behaviour.
    ''' </summary>
    Private _SlanjeMailVertikalno As Byte

    Private _NarudzbenicaZaglavljeLogo As Integer
    Private _NarudzbenicaGraniceGore As Byte
    Private _NarudzbenicaGraniceTop As Byte
    Private _NarudzbenicaGraniceRubovi As Byte
    Private _NarudzbenicaGraniceDole As Byte
    Private _NarudzbenicaGraniceArtikli As Byte
    Private _NarudzbenicaIspisBanka As Byte
    Private _NarudzbenicaDonjaSirina As decimal
    Private _NarudzbenicaGornjaSirina As Decimal
    Private _NarudzbenicaArtikliRazmak As Decimal
    Private _NarudzbenicaVrhSirina As Decimal
    Private _NarudzbenicaArtikliSirina As Decimal
    Private _NarudzbenicaRuboviSirina As Decimal
    Private _IspisNarudzbenicaBojaVrh As Color

    ''' <summary>
    ''' _NarudzbenicaBojaGore and _IspisNarudzbenicaBojaGore below are two independent Color fields.
    ''' The other document types declare only one of each pair: _FakturaBojaGore,
    ''' _OtpremnicaBojaGore and _IspisPonudaBojaGore.
    ''' </summary>
    Private _NarudzbenicaBojaGore As Color

    Private _IspisNarudzbenicaBojaGore As Color
    Private _IspisNarudzbenicaBojaArtikli As Color
    Private _IspisNarudzbenicaBojaDole As Color
    Private _IspisNarudzbenicaBojaRubovi As Color

    Private _NarudzbenicaArtikliDodatno As Byte
    Private _NarudzbenicaArtikliSifra As Byte
    Private _NarudzbenicaArtikliNabavnaCijena As Byte
    Private _NarudzbenicaArtikliIznos As Byte
    Private _NarudzbenicaArtikliRbr As Byte
    Private _NarudzbenicaArtikliMjera As Byte
    Private _NarudzbenicaArtikliKataloski As Byte
    ''' <summary>
    ''' These two are Strings, unlike the Byte fields around them. They start as Nothing, not as
    ''' empty text.
    ''' </summary>
    Private _NarudzbenicaArtikliKolonaNaziv As String
    Private _NarudzbenicaArtikliKolonaNabavnaCijena As String
    Private _NarudzbenicaPotpisDirektora As Byte

    Private _NarudzbenicaFontV As System.Drawing.Font
    Private _NarudzbenicaFontVNaziv As System.Drawing.Font

    Private _NarudzbenicaFontM As System.Drawing.Font
    Private _NarudzbenicaFontF As System.Drawing.Font
    Private _NarudzbenicaFontDodatno As System.Drawing.Font
    Private _NarudzbenicaFontNaslov As System.Drawing.Font
    Private _NarudzbenicaFontDodatnoBoja As Color
    Private _NarudzbenicaBojaNaslov As Color
    Private _NarudzbenicaBojaContent As Color
    Private _NarudzbenicaBojaHeader As Color
    Private _NarudzbenicaBojaFooter As Color

    Private _NarudzbenicaFooterLogo As Integer

    Private _NarudzbenicaArtikliSlika As Byte
    Private _NarudzbenicaArtikliSlikaVisina As Decimal
    Private _NarudzbenicaArtikliSlikaPozicija As Integer
    Private _NarudzbenicaArtikliSlikaAutoSize As Integer

    Private _NarudzbenicaLOGO As Byte
    Private _NarudzbenicaLogoSirina As Decimal
    Private _NarudzbenicaLogoVisina As Decimal

    Private _NarudzbenicaLOGO_DOLE As Byte
    Private _NarudzbenicaLogoDoleSirina As Decimal
    Private _NarudzbenicaLogoDoleVisina As Decimal

    Private _NarudzbenicaDoleAutoLogoSize As Integer
    Private _NarudzbenicaFooterImeTvrtke As Integer
    Private _NarudzbenicaFooterAdresa As Integer

    Private _NarudzbenicaFooterSjediste As Integer
    Private _NarudzbenicaFooterDrzava As Integer
    Private _NarudzbenicaFooterTelefon As Integer
    Private _NarudzbenicaFooterMobitel As Integer
    Private _NarudzbenicaFooterEmail As Integer
    Private _NarudzbenicaFooterWeb As Integer
    Private _NarudzbenicaFooterFax As Integer
    Private _NarudzbenicaFooterZiro As Integer
    Private _NarudzbenicaFooterBanka As Integer

    Private _NarudzbenicaHeaderLinijaIspod As Byte
    Private _NarudzbenicaHeaderLinijaIspodBoja As Color
    Private _NarudzbenicaHeaderLinijaIspodWidth As Integer

    Private _NarudzbenicaFooterLinijaIznad As Byte
    Private _NarudzbenicaFooterLinijaIznadBoja As Color
    Private _NarudzbenicaFooterLinijaIznadWidth As Integer

    Private _NarudzbenicaRobuPreuzeo As Byte
    Private _SjedisteDatumNarudzbenica As Byte
    Private _NarudzbenicaNaslovValutaPlacanja As Byte
    Private _NarudzbenicaFooterDodatniTekst As String
    Private _NarudzbenicaFooterAlign As Integer

    Private _NarudzbenicaFooterDodatniTekstAlign As Integer
    Private _NarudzbenicaFooterDodatniRazmak As Decimal

    '#####################################################


    'PONUDE START
    Dim _PonudaMargineLijevo As decimal
    ''' <summary>
    ''' Like the Dim line before it, this is a Private field. It starts at 0D until it is assigned.
    ''' </summary>
    Dim _PonudaMargineDesno As Decimal

    Private _PonudeIspisMaloprodaja As Byte
    Private _PonudeCijeneMaloprodaja As Byte
    Private _PonudaRedosljedNazivSifra As Byte
    Private _PonudaIspisSlovima As Byte
    Private _PonudaInozemniTecaj As Byte
    Private _PonudaInozemniSWIFT As Byte
    Private _PonudaInozemniIBAN As Byte
    Private _PonudaInozemniDevizniRacun As Byte
    Private _PonudaInozemniIspisSlovima As Byte
    Private _PonudaMargine As Byte
    Private _PonudaTekstPrijeArtikala As String
    Private _PonudaPECAT As Byte
    Private _PonudaPecatSirina As decimal
    Private _PonudaPecatVisina As Decimal
    Private _PonudaAutoPecatSize As Integer
    Private _PonudaPecatPozicija As Integer

    Private _PonudaFooterMBS As Byte
    Private _PonudaFooterOIB As Byte
    Private _PonudaFooterTemeljniKapital As Byte
    Private _PonudaFooterOdgovornaOsoba As Byte
    Private _PonudaHeaderOIB As Byte
    Private _PonudaKolicinaDecimala As Byte
    Private _PonudaCijenaDecimala As Byte
    Private _PonudaArtikliDodatnoCrta As Byte

    Private _PonudaArtikliDodatnoCrtaBoja As Color
    Private _PonudaArtikliDodatnoCrtaSirina As Decimal
    Private _PonudaTesktIspredDatumaBool As Byte
    Private _PonudaTesktIspredDatuma As String
    Private _PonudaUkupnoBold As Byte
    Private _PonudaNaslovValutaPlacanja As Byte
    Private _NaslovPonuda As String
    Private _PonudaPrimateljAlajn As Integer
    Private _PonudaRazmakZaglavljePrimatelj As Decimal
    Private _PonudaRazmakNaslov As Decimal
    Private _PonudaRazmakNakonContent As Decimal

    Private _PonudaFooterLogo As Integer

    Private _PonudaArtikliSlikaPozicija As Integer
    Private _PonudaArtikliSlikaAutoSize As Integer
    Private _PonudaLOGO As Byte
    Private _PonudaLOGO_DOLE As Byte
    Private _PonudaLogoDoleSirina As Decimal
    Private _PonudaLogoDoleVisina As Decimal
    Private _PonudaDoleAutoLogoSize As Integer
    Private _PonudaTXTDodatni As String
    Private _PonudaZaglavljeTekst As Integer
    Private _PonudaAutoLogoSize As Integer
    Private _PonudaIspisNazivTvrtka As Byte
    Private _PonudaIspisAdresaTvrtka As Byte
    Private _PonudaIspisSjedisteTvrtka As Byte
    Private _PonudaIspisSjedisteDrzava As Byte
    Private _PonudaIspisKontaktTvrtka As Byte

    Private _PonudaIspisMBTvrtke As Byte
    Private _PonudaIspisZiroTvrtka As Byte
    Private _PonudaIspisMail As Byte
    Private _PonudaIspisMobitel As Byte
    Private _PonudaIspisTelefon As Byte

    Private _PonudaIspisFax As Byte
    Private _PonudaZaglavljeLogo As Integer

    Private _PonudaGraniceGore As Byte
    Private _PonudaGraniceTop As Byte
    Private _PonudaGraniceRubovi As Byte

    Private _PonudaGraniceDole As Byte
    Private _PonudaGraniceArtikli As Byte
    Private _PonudaIspisBanka As Byte
    Private _PonudaArtikliSirina As decimal

    Private _PonudaDonjaSirina As Decimal
    Private _PonudaRuboviSirina As Decimal
    Private _PonudaVrhSirina As Decimal
    Private _PonudaArtikliRazmak As Decimal
    Private _PonudaGornjaSirina As Decimal
    Private _PonudaLogoSirina As Decimal
    Private _PonudaLogoVisina As Decimal

    Private _IspisPonudaBojaRubovi As Color
    Private _IspisPonudaBojaArtikli As Color
    Private _IspisPonudaBojaDole As Color
    Private _IspisPonudaBojaGore As Color
    Private _IspisPonudaBojaVrh As Color

    Private _PonudaArtikliDodatno As Byte
    Private _PonudaArtikliRUC As Byte

    Private _PonudaArtikliSifra As Byte
    Private _PonudaArtikliMjera As Byte
    Private _PonudaArtikliKataloski As Byte
    Private _PonudaArtikliRabatKN As Byte
    Private _PonudaArtikliRabatPosto As Byte

    Private _PonudaArtikliPopust As Byte
    Private _PonudaArtikliPopustPosto As Byte
    Private _PonudaArtikliPoreznaStopa As Byte
    Private _PonudaArtikliCijenaRabat As Byte

    Private _PonudaPotpisDirektora As Byte
    Private _PonudaArtikliSlika As Byte
    Private _PonudaFooterDodatniRazmak As Decimal
    Private _PonudaArtikliSlikaVisina As Decimal
    Private _PonudaFontV As System.Drawing.Font
    Private _PonudaFontVNaziv As System.Drawing.Font
    Private _PonudaFontM As System.Drawing.Font
    Private _PonudaFontF As System.Drawing.Font
    Private _PonudaFontDodatno As System.Drawing.Font
    Private _PonudaFontNaslov As System.Drawing.Font
    Private _PonudaFontDodatnoBoja As Color
    Private _PonudaBojaNaslov As Color
    Private _PonudaBojaHeader As Color
    Private _PonudaBojaFooter As Color
    Private _PonudaBojaContent As Color

    Private _PonudaFooterImeTvrtke As Integer
    Private _PonudaFooterAdresa As Integer

    Private _PonudaFooterSjediste As Integer
    Private _PonudaFooterTelefon As Integer
    Private _PonudaFooterMobitel As Integer
    Private _PonudaFooterEmail As Integer
    Private _PonudaFooterDrzava As Integer
    Private _PonudaFooterWeb As Integer

    Private _PonudaFooterFax As Integer
    Private _PonudaFooterZiro As Integer
    Private _PonudaFooterBanka As Integer

    Private _PonudaHeaderLinijaIspod As Byte
    Private _PonudaHeaderLinijaIspodBoja As Color
    Private _PonudaHeaderLinijaIspodWidth As Integer

    Private _PonudaFooterLinijaIznad As Byte
    Private _PonudaFooterLinijaIznadBoja As Color
    Private _PonudaFooterLinijaIznadWidth As Integer

    Private _RedniBrojeviArtikliPonuda As Byte

    Private _SjedisteDatumPonuda As Byte
    Private _PonudaFooterDodatniTekst As String
    Private _PonudaFooterAlign As Integer

    Private _PonudaFooterDodatniTekstAlign As Integer

    'PONUDE END

    Private _FaktureKolonaRazlika As Integer
    Private _FaktureKolonaPlaceno As Integer

    Private _UlazneFaktureKolonaRazlika As Integer
    Private _UlazneFaktureKolonaPlaceno As Integer
    Private _UlazneFaktureKolonaProdaja As Integer

    Private _PartnerIspisDodatno As Integer
    Private _PartnerIspisPDV_ID As Integer
    Private _PartnerIspisMBOIB As Integer

    Private _SlanjeMail As Byte
    ''' <summary>
    ''' Cast to System.ComponentModel.ListSortDirection, 0 is Ascending and 1 Descending. Cast to
    ''' the Windows Forms SortOrder, 0 is None, 1 Ascending and 2 Descending. The same stored Byte
    ''' therefore means different things under the two enums.
    ''' </summary>
    Private _FaktureSortDirection As Byte
    Private _FaktureSortKolona As Byte
    Private _PonudeSortDirection As Byte
    Private _PonudeSortKolona As Byte
    Private _OtpremniceSortDirection As Byte
    Private _OtpremniceSortKolona As Byte
    Private _NarudzbeniceSortDirection As Byte
    Private _NarudzbeniceSortKolona As Byte
    Private _UlazniRacuniSortDirection As Byte
    Private _UlazniRacuniSortKolona As Byte
    Private _PartneriSortDirection As Byte
    Private _PartneriSortKolona As Byte
    Private _DostavniceDobavljacaSortDirection As Byte
    Private _DostavniceDobavljacaSortKolona As Byte
    Private _ArtikliSortKolona As Byte
    Private _ArtikliSortDirection As Byte
    Private _UslugeSortKolona As Byte
    Private _UslugeSortDirection As Byte
    Private _InventuraKoloneAuto As Byte

    Private _SWIFT As String
    Private _IBAN As String
    Private _IBAN1 As String
    Private _DevizniRacun As String
    Private _AutoZatvaranjePanela As Byte
    Private _PartneriDetailView As Byte
    ''' <summary>
    ''' A SolidBrush built from a Color still at Color.Empty has alpha 0 and paints nothing visible.
    ''' Drawing with an unassigned Color field gives no error and no visible result.
    ''' </summary>
    Private _BojaRate As Color
    Private _BojaInozemni As Color
    Private _BojaInozemniF As Color
    Private _BojaPeriodicni As Color
    Private _BojaRateF As Color
    Private _BojaPeriodicniF As Color
    Private _BojaStorno As Color
    Private _BojaStornoF As Color
    Private _BojaDostavnice As Color
    Private _BojaDostavniceF As Color

    Private _PlacanjeDetaljno As Integer
    Private _PlacanjeUlazneDetaljno As Integer
    Private _IDFirme As Integer
    Private _NaslovDostavnica As String
    Private _UlazneFakturePrintajLogo As Byte

    Private _FarbanjeMode As Byte

    ''' <summary>
    ''' _Banka and _Banka1, _Ziro and _Ziro1, and _IBAN and _IBAN1 above are independent fields.
    ''' Assigning one of a pair leaves the other at Nothing until it is set too.
    ''' </summary>
    Private _Banka As String
    Private _Ziro As String
    Private _Banka1 As String
    Private _Ziro1 As String
    Private _Posta As String
    Private _Kontakt As String
    Private _Telefon As String
    Private _Mobitel As String
    Private _Fax As String
    Private _Mail As String
    Private _Web As String
    Private _OIB As String
    Private _MBS As String
    Private _TemeljniKapital As String
    Private _OdgovornaOsoba As String
    Private _MB As String
    Private _Dodatno As String
    Private _Dodatno1 As String
    Private _Sjediste As String
    Private _Drzava As String
    Private _Adresa As String
    Private _PDV_ID As String

    Private _NumeriranjeRacuna As Byte
    Private _NumeriranjeCustomString As String
    ''' <summary>
    ''' The start number is an Integer, so it can go up to 2,147,483,647. The interval just below it
    ''' is a Byte and is capped at 255.
    ''' </summary>
    Private _NumeriranjeStart As Integer
    Private _NumeriranjeInterval As Byte


    Private _UslugeAutoVer As Byte
    Private _UslugeAutoHor As Byte
    Private _ArtikliAutoVer As Byte
    Private _ArtikliAutoHor As Byte
    Private _ArtikliBojanje As Byte
    Private _PartneriAutoHor As Byte
    ''' <summary>
    ''' _PartneriAktivanFilter is an Integer, while its Partneri neighbours here are Byte. It alone
    ''' in this group can hold a negative value or one above 255.
    ''' </summary>
    Private _PartneriAktivanFilter As Integer
    Private _PartneriAutoVer As Byte


    Private _BACK As Byte
    Private _Boja1 As Color
    Private _Boja2 As Color
    ''' <summary>
    ''' IO.Directory.Exists(Nothing) returns False rather than throwing. A check on _BazaBackPath
    ''' before it is assigned therefore reports a missing folder instead of failing.
    ''' </summary>
    Private _BazaBackPath As String
    Private _BazaBackFormat As Integer
    Private _PotpisDirektor As String
    Private _DodajUArtikalNazivTekst As String


    ''' <summary>
    ''' _IzvjestaFontM and _IzvjestajFontV differ in spelling after Izvjesta. They are two separate
    ''' Font fields and both start as Nothing.
    ''' </summary>
    Private _IzvjestaFontM As System.Drawing.Font
    Private _IzvjestajFontV As System.Drawing.Font

    Private _ArtikliGridLock As Integer
    Private _PartneriGridLock As Integer
    Private _UslugeGridLock As Integer


    Private _BackupPath As String
    Private _BackupIndex As Integer
    Private _AutoBackupIndex As Integer


    ''' <summary>
    ''' Path.Combine inserts a separator only when needed, so folder "C:\a" or "C:\a\" with "b.pdf"
    ''' both give C:\a\b.pdf. Joining "C:\a" and "b.pdf" with &amp; gives C:\ab.pdf.
    ''' </summary>
    Private _SpremanjePdfPath As String

    Private _PartneriLogoPath As String

    Private _IzvodiPath As String

    Private _SkladistePanelUkupno As Byte
    Private _FaktureSustav As Integer
    Private _DostavniceSustav As Integer
    Private _DostavnicaIspisSamoKolicina As Byte
    Private _DostavnicaIspisSamoKolicinaPitaj As Byte

    ''' <summary>
    ''' Until assigned, these String fields are Nothing, not empty. Calling a method such as Split
    ''' on them then throws NullReferenceException. String.IsNullOrEmpty treats Nothing and empty
    ''' the same way.
    ''' </summary>
    Private _PartneriGridKolonaSirine As String
    ''' <summary>
    ''' String.Split keeps empty entries, so "10;;20".Split(";"c) gives three items with "" in the
    ''' middle, and "".Split(";"c) gives one empty item, not zero. Converting such an empty item
    ''' with CInt throws InvalidCastException.
    ''' </summary>
    Private _PartneriGridKolonaVidljive As String
    Private _ArtikliGridKolonaSirine As String
    Private _ArtikliGridKolonaVidljive As String
    Private _UslugeGridKolonaSirine As String
    Private _UslugeGridKolonaVidljive As String
    Private _PovratniceDobavljacuGridKolonaSirine As String
    Private _PovratniceDobavljacuGridKolonaVidljive As String
    Private _PovratniceKupcaGridKolonaSirine As String
    Private _PovratniceKupcaGridKolonaVidljive As String

    Private _NarudzbeniceGridKolonaSirine As String
    Private _NarudzbeniceGridKolonaVidljive As String

    Private _UlazniRacuniGridKolonaSirine As String
    Private _UlazniRacuniGridKolonaVidljive As String

    Private _PonudeGridKolonaSirine As String
    Private _PonudeGridKolonaVidljive As String

    Private _OtpremniceGridKolonaSirine As String
    Private _OtpremniceGridKolonaVidljive As String

    Private _FaktureGridKolonaSirine As String
    Private _FaktureGridKolonaVidljive As String

    Private _FakturePredujamGridKolonaSirine As String
    Private _FakturePredujamGridKolonaVidljive As String

    Private _NarudzbenicaTekstPrijeArtikala As String
    Private _NarudzbenicaTekstPoslijeArtikala As String

    Private _DostavniceDobavljacaGridKolonaSirine As String
    Private _DostavniceDobavljacaGridKolonaVidljive As String
    Private _SifreProizvodaKolonaVidljive As String
    Private _SifreProizvodaKolonaSirine As String

    ''' <summary>
    ''' A line break written as vbCrLf is two characters. Length of a multi-line text therefore
    ''' counts 2 for each break, and Environment.NewLine is the same pair on Windows.
    ''' </summary>
    Private _OdobrenjeNaslov As String
    Private _OdobrenjeBrojRacun As String
    Private _OdobrenjeTekstPrije As String
    Private _OdobrenjeTekstPoslije As String
    Private _OdobrenjeTekstKupac As String
    Private _OdobrenjeTekstOdgovornaOsoba As String

    'grids
    Private _FaktureGrid As String
    Private _FakturePredujamGrid As String
    Private _OtpremniceGrid As String
    Private _PonudeGrid As String
    Private _UlazniRacuniGrid As String
    Private _DostavniceDobavljacaGrid As String
    Private _NarudzbeniceGrid As String
    Private _PovratniceKupcaGrid As String
    Private _PovratniceDobavljacuGrid As String
    Private _UslugeGrid As String
    Private _ArtikliGrid As String
    Private _PartneriGrid As String

    'POS fiskalni pisac
    Private _IspisPOSPrinter As String
    ''' <summary>
    ''' VB identifiers are case-insensitive, so _IspisPosSirinaSlova and _IspisPOSSirinaSlova name
    ''' the same field. Renaming only the case of Pos or POS changes nothing, while declaring both
    ''' spellings is a duplicate.
    ''' </summary>
    Private _IspisPOSVrsta As Integer
    Private _IspisPOS As Byte
    Private _IspisPosSirinaSlova As Integer
    Private _IspisPosHrvatskaSlova As Byte

    'POSTAVKE ISPISA
    Private _FakturaIspisNakonUnosa As Byte

    Private _FakturaMaloprodajnaRekapitulacijaPitaj As Integer

    'FISKALIZACIJA
    Private _FiskalizacijaPocetakNumeracijaDatum As Date
    ''' <summary>
    ''' These Boolean fields start as False. _FiskalizacijaPocetakNumeracijaDatum above starts at
    ''' Date.MinValue until it is assigned.
    ''' </summary>
    Private _FiskalizacijaPocetakNumeracijaOdJedan As Boolean
    Private _FiskalizacijaNumeracijaMaloprodaja As Boolean
    Private _FiskalizacijaNumeracijaVeleprodaja As Boolean
    Private _FiskalizacijaNumeracijaAvans As Boolean

    Private _BlagajnickiZajednickoNumeriranje As Integer

    ''' <summary>
    ''' IO.Path.Combine throws ArgumentNullException when an argument is Nothing. Combining mAppPath
    ''' with a file name fails until mAppPath has been assigned.
    ''' </summary>
    Private mAppPath As String
    ''' <summary>
    ''' XmlDocument is an in-memory tree. Changes made through it reach disk only when the document
    ''' is saved.
    ''' </summary>
    Private XMLDOK As XmlDocument

    ''' <summary>
    ''' Because it is declared with Implements, this event is the one INotifyPropertyChanged
    ''' exposes, so data-bound controls subscribe here. RaiseEvent does nothing when no handler is
    ''' attached, so no null check is needed before raising it. Handlers run on the thread that
    ''' raises the event, and a Windows Forms control bound to a property must be updated on its own
    ''' UI thread. While a handler is attached, this object keeps a strong reference to the
    ''' subscriber. A form handling this event therefore stays reachable from this object until it
    ''' removes its handler.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
