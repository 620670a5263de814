' Builds barcode payloads and images for payments and invoices: a PDF417 payment slip text and an
' invoice QR text, each written as newline-separated lines in a fixed field order. BarkodGenerator
' holds the shared BarkodText and the two text builders; PDF417 fields are cut to fixed maximum
' lengths, while QR fields are copied whole with dates and amounts formatted. PDFGenerator fills
' its own PDF417Entity, builds the text, optionally passes it through NeHr, and hands it to the
' PDF417 encoder library for a bitmap. QRBarkodGenerator takes a ready string at construction and
' passes it to QRCodeGenerator. Both generators keep the text they encode in the inherited
' BarkodText.
Imports System.Drawing.Imaging
Imports System.Text
Imports Pdf417EncoderLibrary
Imports ExcelExportLib
Imports PdfSharp
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf
Imports System.Drawing.Printing
Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.Rendering
Imports MigraDoc.DocumentObjectModel.Styles
Imports MigraDoc.DocumentObjectModel.Tables
Imports MigraDoc.RtfRendering
Imports Coder

''' <summary>
''' Base class for both generators; BarkodText is its only state, and the text builders read only
''' their argument.
''' </summary>
Public Class BarkodGenerator

#Region "Properties"

    ''' <summary>Property Barkod u obliku stringa</summary>
    Public Property BarkodText() As String
        Get
            Return _BarkodText
        End Get
        Set(value As String)
            _BarkodText = value
        End Set
    End Property

    ''' <summary>
    ''' Starts empty so BarkodText is never Nothing before a set; QRBarkodGenerator fills it at
    ''' construction, PDFGenerator on each Encode.
    ''' </summary>
    Private _BarkodText As String = String.Empty

#End Region

#Region "PDF417"

    ''' <summary>
    ''' Writes fourteen lines, each ending in a line feed: header, currency, amount, three payer
    ''' lines, three payee lines, IBAN, model, reference, purpose code and description. Header and
    ''' currency are copied whole; each other text field goes through PDFString, so any of them left
    ''' as Nothing throws there.
    ''' </summary>
    Public Function GeneratePDFString(ByVal inInfo As PDF417Entity) As String
        Dim Barcode As String = String.Empty
        ' A missing entity fails at once with a plain Exception rather than deeper in the builder.
        If inInfo Is Nothing Then
            Throw New Exception("PDF417Entity IS NULL")
        End If
        Barcode = Barcode & inInfo.Zaglavlje & vbLf
        Barcode = Barcode & inInfo.Valuta & vbLf
        ' FormatNumber rounds to two decimals and returns culture-formatted text, which converts
        ' back to Decimal for PDFDecimal; e.g. 123.4 gives "123.40", then 123.40, then
        ' "000000000012340", the amount in hundredths.
        Barcode = Barcode & PDFDecimal(FormatNumber(inInfo.IznosPlacanja, 2)) & vbLf
        Barcode = Barcode & PDFString(inInfo.NazivPlatitelja, 30) & vbLf
        Barcode = Barcode & PDFString(inInfo.AdresaPlatitelja, 27) & vbLf
        Barcode = Barcode & PDFString(inInfo.PostaPlatitelja, 27) & vbLf
        Barcode = Barcode & PDFString(inInfo.NazivPrimatelja, 25) & vbLf
        Barcode = Barcode & PDFString(inInfo.AdresaPrimatelja, 25) & vbLf
        Barcode = Barcode & PDFString(inInfo.PostaPrimatelja, 27) & vbLf
        Barcode = Barcode & PDFString(inInfo.IBANPrimatelja, 21) & vbLf
        Barcode = Barcode & PDFString(inInfo.Model, 4) & vbLf
        Barcode = Barcode & PDFString(inInfo.PozivNaBroj, 22) & vbLf
        Barcode = Barcode & PDFString(inInfo.SifraNamjene, 4) & vbLf
        Barcode = Barcode & PDFString(inInfo.OpisPlacanja, 35) & vbLf
        Return Barcode
    End Function

    ''' <summary>
    ''' Dropping both '.' and ',' gives the same digits under either decimal-separator culture, then
    ''' zeros pad the left to 15 characters; PadLeft never shortens, so a longer digit string passes
    ''' through at full length.
    ''' </summary>
    Private Function PDFDecimal(ByVal inDecimal As Decimal) As String
        Return inDecimal.ToString.Replace(".", "").Replace(",", "").PadLeft(15, "0")
    End Function

    ''' <summary>
    ''' Keeps the first max_lenght characters, e.g. a 40-character payer name with limit 30 keeps
    ''' characters 0 to 29; text of that length or shorter is returned unchanged. inString must not
    ''' be Nothing, because its Length is read first.
    ''' </summary>
    Private Function PDFString(ByVal inString As String, ByVal max_lenght As Integer) As String
        Dim tmp As String = String.Empty
        If inString.Length > max_lenght Then
            tmp = inString.Remove(max_lenght)
        Else
            tmp = inString
        End If
        Return tmp
    End Function

#End Region

#Region "EURA QR-CODE"

    ''' <summary>
    ''' Writes twenty lines: header and Info joined on the first line with no separator, then ten
    ''' document, seller, buyer and invoice lines, then nine amounts. Text fields are copied without
    ''' truncation, and DatumValuta is not written.
    ''' </summary>
    Public Function GenerateQRString(ByVal inInfo As EURAEntity) As String
        Dim Barcode As String = String.Empty
        If inInfo Is Nothing Then Throw New Exception("EURAEntity IS NULL")
        Barcode = Barcode & inInfo.Zaglavlje & inInfo.Info & vbLf
        Barcode = Barcode & inInfo.VrstaDokumenta & vbLf
        Barcode = Barcode & inInfo.NazivProdavatelja & vbLf
        Barcode = Barcode & inInfo.OIBProdavatelja & vbLf
        Barcode = Barcode & inInfo.IBANProdavatelja & vbLf
        Barcode = Barcode & inInfo.PozivNaBroj & vbLf
        ' The integer is concatenated as its decimal text, so the default from EURAEntity's
        ' constructor appears as "1".
        Barcode = Barcode & inInfo.ObracunPDV & vbLf
        Barcode = Barcode & inInfo.NazivKupca & vbLf
        Barcode = Barcode & inInfo.OIBKupca & vbLf
        Barcode = Barcode & QRDatum(inInfo.DatumRacuna) & vbLf
        Barcode = Barcode & inInfo.BrojRacuna & vbLf
        Barcode = Barcode & QRDecimal(inInfo.UkupnoRacun) & vbLf
        Barcode = Barcode & QRDecimal(inInfo.PDVOsnovica5) & vbLf
        Barcode = Barcode & QRDecimal(inInfo.PDVOsnovica13) & vbLf
        Barcode = Barcode & QRDecimal(inInfo.PDVOsnovica25) & vbLf
        Barcode = Barcode & QRDecimal(inInfo.PDVIznos5) & vbLf
        Barcode = Barcode & QRDecimal(inInfo.PDVIznos13) & vbLf
        Barcode = Barcode & QRDecimal(inInfo.PDVIznos25) & vbLf
        Barcode = Barcode & QRDecimal(inInfo.PDVNePodlijeze) & vbLf
        Barcode = Barcode & QRDecimal(inInfo.PDVOslobodjeno) & vbLf
        Return Barcode
    End Function

    ''' <summary>
    ''' Two-digit day, two-digit month and four-digit year with no separators; an unset DatumRacuna
    ''' still formats, as the default Date value.
    ''' </summary>
    Private Function QRDatum(ByVal inDatum As Date) As String
        Dim Datum As String = String.Empty
        Datum = Format(inDatum, "ddMMyyyy")
        Return Datum
    End Function

    ''' <summary>
    ''' "#0.00" gives at least one integer digit, exactly two rounded decimals and no grouping; the
    ''' separator follows the current culture, so 1234.5 becomes "1234.50" or "1234,50", and zero
    ''' becomes "0.00" or "0,00".
    ''' </summary>
    Private Function QRDecimal(ByVal inDecimal As Decimal) As String
        Dim vrati As String = String.Empty
        vrati = Format(inDecimal, "#0.00")
        Return vrati
    End Function

#End Region

End Class

''' <summary>Info za Barkod u PDF417</summary>
Public Class PDF417Entity

#Region "Properties"

    ''' <summary>
    ''' Fixed header written as the first PDF417 line; with no setter, every slip from this entity
    ''' carries the same value.
    ''' </summary>
    Private _Zaglavlje As String = "HRVHUB30"

    ''' <summary>Zaglavlje naloga</summary>
    ''' <remarks>Trenutno samo jedna konsisten vrijednost - HRVHUB30</remarks>
    Public ReadOnly Property Zaglavlje As String
        Get
            Return _Zaglavlje
        End Get
    End Property

    ''' <summary>Valuta plaćanja HRK ili EUR</summary>
    ''' <remarks>
    ''' Kao što se može vidjeti u opisu, predviđeno je korištenje dvaju valuta. Kada se želi platiti u EUR,
    ''' upisuje se identifikator EUR, a kada se plaća u HRK, upisuje se HRK.</remarks>
    Public Property Valuta As String

    ''' <summary>
    ''' Only its value rounded to two decimals reaches the barcode, via FormatNumber and PDFDecimal.
    ''' </summary>
    Public Property IznosPlacanja() As Decimal

    ''' <summary>Naziv Platitelja</summary>
    Public Property NazivPlatitelja() As String

    ''' <summary>Adresa Platitelja</summary>
    Public Property AdresaPlatitelja() As String

    ''' <summary>Općina/Grad Platitelja</summary>
    Public Property PostaPlatitelja() As String

    ''' <summary>Naziv Primatelja</summary>
    Public Property NazivPrimatelja() As String

    ''' <summary>Adresa primatelja</summary>
    Public Property AdresaPrimatelja() As String

    ''' <summary>Općina/grad primatelja</summary>
    Public Property PostaPrimatelja() As String

    ''' <summary>IBAN Primatelja</summary>
    Public Property IBANPrimatelja() As String

    ''' <summary>Model</summary>
    Public Property Model() As String

    ''' <summary>Poziv na broj</summary>
    Public Property PozivNaBroj() As String

    ''' <summary>Služi za opis namjene plaćanja. Ima 4 znaka</summary>
    Private _SifraNamjene As String = "COST"

    ''' <summary>Služi za opis namjene plaćanja. Ima 4 znaka. 'COST' - Uobičajeno - automatski se dodaje po pretpostavci</summary>
    Public ReadOnly Property SifraNamjene As String
        Get
            ' Always four characters, so the four-character cut in PDFString leaves it intact.
            Return _SifraNamjene
        End Get
    End Property

    ''' <summary>
    ''' Opis plaćanja. Ovo polje nije striktno propisano kao niti prethodna. 
    ''' Ukupna veličina polja za opis namjene i šifru namjene iznosi najviše 35 ASCII znakova.
    ''' </summary>
    Public Property OpisPlacanja() As String

#End Region

#Region "Methods"
    ''' <summary>
    ''' Same fourteen-line layout and field limits as BarkodGenerator.GeneratePDFString, but read
    ''' from this instance and with no null guard. Valuta may be Nothing, since it is only
    ''' concatenated, but each other settable string must be set before PDFString reads its Length.
    ''' </summary>
    Public Function ToPDF417String() As String
        Dim output As String = String.Empty
        Dim em As New UTF8Encoding()

        output = output & Zaglavlje & vbLf
        output = output & Valuta & vbLf
        output = output & PDFDecimal(FormatNumber(IznosPlacanja, 2)) & vbLf
        output = output & PDFString(NazivPlatitelja, 30) & vbLf
        output = output & PDFString(AdresaPlatitelja, 27) & vbLf
        output = output & PDFString(PostaPlatitelja, 27) & vbLf
        output = output & PDFString(NazivPrimatelja, 25) & vbLf
        output = output & PDFString(AdresaPrimatelja, 25) & vbLf
        output = output & PDFString(PostaPrimatelja, 27) & vbLf
        output = output & PDFString(IBANPrimatelja, 21) & vbLf
        output = output & PDFString(Model, 4) & vbLf
        output = output & PDFString(PozivNaBroj, 22) & vbLf
        output = output & PDFString(SifraNamjene, 4) & vbLf
        output = output & PDFString(OpisPlacanja, 35) & vbLf
        Return output
    End Function

    ''' <summary>
    ''' Same as BarkodGenerator.PDFDecimal: separators removed, zero-padded to 15 characters.
    ''' </summary>
    Private Function PDFDecimal(ByVal inDecimal As Decimal) As String
        Return inDecimal.ToString.Replace(".", "").Replace(",", "").PadLeft(15, "0")
    End Function

    ''' <summary>
    ''' Same truncation as BarkodGenerator.PDFString, with the same need for a non-Nothing input.
    ''' </summary>
    Private Function PDFString(ByVal inString As String, ByVal max_lenght As Integer) As String
        Dim tmp As String = String.Empty
        If inString.Length > max_lenght Then
            tmp = inString.Remove(max_lenght)
        Else
            tmp = inString
        End If
        Return tmp
    End Function
#End Region
End Class

''' <summary>PDF Generator za PDF417 Generator - Instaliran preko NuGet-a</summary>
Public Class PDFGenerator
    Inherits BarkodGenerator

    ''' <summary>
    ''' Set once in the constructor; when True, Encode runs the text through NeHr before encoding.
    ''' </summary>
    Private makniHR As Boolean
    ''' <summary>
    ''' Created empty by the constructor; callers fill its properties before Encode, which reads it
    ''' through GeneratePDFString.
    ''' </summary>
    Public Property PDFInfoEntity() As PDF417Entity

    ''' <summary>
    ''' Replaced on each Encode call, so no settings or data carry over between calls.
    ''' </summary>
    Private Encoder As Pdf417EncoderLibrary.Pdf417BarcodeEncoder

    ''' <summary>
    ''' InitializeOptions runs first, so PDFInfoEntity is never Nothing after construction.
    ''' </summary>
    Sub New(ByVal _makniHR As Boolean)
        InitializeOptions()
        Me.makniHR = _makniHR

    End Sub

    Private Function InitializeOptions() As Byte
        PDFInfoEntity = New PDF417Entity

    End Function

    ''' <summary>
    ''' The steps must stay in this order: build the text, optionally pass it through NeHr, call
    ''' Encoder.Encode, then create the bitmap from the encoded data. BarkodText keeps the final
    ''' text that was encoded, and an unset field in PDFInfoEntity makes GeneratePDFString throw
    ''' before any encoder is made.
    ''' </summary>
    Public Function Encode() As Bitmap
        BarkodText = GeneratePDFString(PDFInfoEntity)
        ' Byte-only encoding, error correction level 4, bar width 1, row height 3, quiet zone 2
        ' and 9 data columns go to the library as set here; changing them alters the bitmap's
        ' geometry.
        Encoder = New Pdf417EncoderLibrary.Pdf417BarcodeEncoder With {
            .EncodingControl = EncodingControl.ByteOnly,
            .ErrorCorrection = ErrorCorrectionLevel.Level_4,
            .NarrowBarWidth = 1,
            .RowHeight = 3,
            .QuietZone = 2,
            .DefaultDataColumns = 9
        }
        If makniHR = True Then BarkodText = NeHr(BarkodText)    'Ovo se treba učiniti jer neće generirati barkod ako je nešto HR
        Encoder.Encode(BarkodText)

        Return Encoder.CreateBarcodeBitmap()
    End Function

End Class

''' <summary>Info za Barkod u QR kod po Eura propisu</summary>
Public Class EURAEntity

    ''' <summary>
    ''' Empty strings for the text fields and ObracunPDV = 1 are the defaults; the date and amount
    ''' fields keep their type defaults, so zero amounts format as "0.00".
    ''' </summary>
    Public Sub New()
        NazivProdavatelja = String.Empty
        OIBProdavatelja = String.Empty
        IBANProdavatelja = String.Empty
        PozivNaBroj = String.Empty
        ObracunPDV = 1
        NazivKupca = String.Empty
        OIBKupca = String.Empty
        BrojRacuna = String.Empty
    End Sub

    ''' <summary>Zaglavlje naloga (#EF+#BB+#BF)</summary>
    ''' <remarks>Trenutno samo jedna konsisten vrijednost (#EF+#BB+#BF)</remarks>
    Private _Zaglavlje As String = "#$EF+#$BB+#$BF"
    ''' <summary>
    ''' Read-only value that GenerateQRString writes at the start of the first line, followed
    ''' directly by Info.
    ''' </summary>
    Public ReadOnly Property Zaglavlje() As String
        Get
            Return _Zaglavlje
        End Get
    End Property

    ''' <summary>Info web eura</summary>
    Private _Info As String = "www.e-ura.hr"
    ''' <summary>
    ''' Joined to Zaglavlje with nothing in between on the first QR line.
    ''' </summary>
    Public ReadOnly Property Info() As String
        Get
            Return _Info
        End Get
    End Property

    ''' <summary>Vrsta dokumenta (01)</summary>
    ''' <remarks>Trenutno samo jedna konsisten vrijednost (01)</remarks>
    Private _VrstaDokumenta As String = "01"
    ''' <summary>
    ''' Fixed value, written as the second QR line.
    ''' </summary>
    Public ReadOnly Property VrstaDokumenta() As String
        Get
            Return _VrstaDokumenta
        End Get
    End Property

    Private _NazivProdavatelja As String

    ''' <summary>Naziv prodavatelja</summary>
    Public Property NazivProdavatelja() As String
        Get
            Return _NazivProdavatelja
        End Get
        Set(ByVal value As String)
            _NazivProdavatelja = value
        End Set
    End Property

    Private _OIBProdavatelja As String
    ''' <summary>OIB prodavatelja</summary>
    Public Property OIBProdavatelja() As String
        Get
            Return _OIBProdavatelja
        End Get
        Set(ByVal value As String)
            _OIBProdavatelja = value
        End Set
    End Property

    Private _IBANProdavatelja As String
    ''' <summary>IBAN prodavatelja</summary>
    Public Property IBANProdavatelja() As String
        Get
            Return _IBANProdavatelja
        End Get
        Set(ByVal value As String)
            _IBANProdavatelja = value
        End Set
    End Property

    Private _PozivNaBroj As String
    ''' <summary>Poziv na broj primatelja</summary>
    Public Property PozivNaBroj() As String
        Get
            Return _PozivNaBroj
        End Get
        Set(ByVal value As String)
            _PozivNaBroj = value
        End Set
    End Property

    ''' <summary>Da li se primjenjuje sustav PDV (1 - da, 0 - ne)</summary>
    Private _ObracunPDV As Integer
    ''' <summary>
    ''' Written as a plain integer line; nothing limits it to 0 or 1.
    ''' </summary>
    Public Property ObracunPDV() As Integer
        Get
            Return _ObracunPDV
        End Get
        Set(ByVal value As Integer)
            _ObracunPDV = value
        End Set
    End Property


    Private _NazivKupca As String
    ''' <summary>Naziv kupca</summary>
    Public Property NazivKupca() As String
        Get
            Return _NazivKupca
        End Get
        Set(ByVal value As String)
            _NazivKupca = value
        End Set
    End Property

    Private _OIBKupca As String
    ''' <summary>OIB kupca</summary>
    Public Property OIBKupca() As String
        Get
            Return _OIBKupca
        End Get
        Set(ByVal value As String)
            _OIBKupca = value
        End Set
    End Property

    ''' <summary>
    ''' Written through QRDatum as day, month and four-digit year with no separators.
    ''' </summary>
    Private _DatumRacuna As Date
    ''' <summary>Datum prometa</summary>
    Public Property DatumRacuna() As Date
        Get
            Return _DatumRacuna
        End Get
        Set(ByVal value As Date)
            _DatumRacuna = value
        End Set
    End Property

    Private _BrojRacuna As String
    ''' <summary>Broj računa</summary>
    Public Property BrojRacuna() As String
        Get
            Return _BrojRacuna
        End Get
        Set(ByVal value As String)
            _BrojRacuna = value
        End Set
    End Property

    ''' <summary>
    ''' Nullable and not read by GenerateQRString, so it has no effect on the QR text.
    ''' </summary>
    Private _DatumValuta As Date?
    ''' <summary>Datum dospijeća</summary>
    Public Property DatumValuta() As Date?
        Get
            Return _DatumValuta
        End Get
        Set(ByVal value As Date?)
            _DatumValuta = value
        End Set
    End Property

    ''' <summary>
    ''' This and each following amount go through QRDecimal, written as UkupnoRacun, the three
    ''' PDVOsnovica values, the three PDVIznos values, then PDVNePodlijeze and PDVOslobodjeno.
    ''' </summary>
    Private _UkupnoRacun As Decimal
    ''' <summary>Ukupni iznos računa</summary>
    Public Property UkupnoRacun() As Decimal
        Get
            Return _UkupnoRacun
        End Get
        Set(ByVal value As Decimal)
            _UkupnoRacun = value
        End Set
    End Property

    Private _PDVOsnovica5 As Decimal
    ''' <summary>Obračunato PDV (5%)</summary>
    Public Property PDVOsnovica5() As Decimal
        Get
            Return _PDVOsnovica5
        End Get
        Set(ByVal value As Decimal)
            _PDVOsnovica5 = value
        End Set
    End Property

    Private _PDVOsnovica13 As Decimal
    ''' <summary>Obračunato PDV (13%)</summary>
    Public Property PDVOsnovica13() As Decimal
        Get
            Return _PDVOsnovica13
        End Get
        Set(ByVal value As Decimal)
            _PDVOsnovica13 = value
        End Set
    End Property

    Private _PDVOsnovica25 As Decimal
    ''' <summary>Obračunato PDV (25%)</summary>
    Public Property PDVOsnovica25() As Decimal
        Get
            Return _PDVOsnovica25
        End Get
        Set(ByVal value As Decimal)
            _PDVOsnovica25 = value
        End Set
    End Property

    Private _PDVIznos5 As Decimal
    ''' <summary>Iznos poreza na dodanu vrijednost - Stopa PDV-a (5%)</summary>
    Public Property PDVIznos5() As Decimal
        Get
            Return _PDVIznos5
        End Get
        Set(ByVal value As Decimal)
            _PDVIznos5 = value
        End Set
    End Property

    Private _PDVIznos13 As Decimal
    ''' <summary>Iznos poreza na dodanu vrijednost - Stopa PDV-a (13%)</summary>
    Public Property PDVIznos13() As Decimal
        Get
            Return _PDVIznos13
        End Get
        Set(ByVal value As Decimal)
            _PDVIznos13 = value
        End Set
    End Property

    Private _PDVIznos25 As Decimal
    ''' <summary>Iznos poreza na dodanu vrijednost - Stopa PDV-a (25%)</summary>
    Public Property PDVIznos25() As Decimal
        Get
            Return _PDVIznos25
        End Get
        Set(ByVal value As Decimal)
            _PDVIznos25 = value
        End Set
    End Property

    Private _PDVNePodlijeze As Decimal
    ''' <summary>Iznos PDV-a NA koji se ne obračunava i ne plaća porez na dodanu vrijednost</summary>
    Public Property PDVNePodlijeze() As Decimal
        Get
            Return _PDVNePodlijeze
        End Get
        Set(ByVal value As Decimal)
            _PDVNePodlijeze = value
        End Set
    End Property

    Private _PDVOslobodjeno As Decimal
    ''' <summary>Iznos PDV-a OD kojeg se obračunava i plaća porez na dodanu vrijednost, a oslobođen je poreza na dodanu vrijednost</summary>
    Public Property PDVOslobodjeno() As Decimal
        Get
            Return _PDVOslobodjeno
        End Get
        Set(ByVal value As Decimal)
            _PDVOslobodjeno = value
        End Set
    End Property

End Class

''' <summary>Generator Quick Respose Code za Barkod</summary>
Public Class QRBarkodGenerator
    Inherits BarkodGenerator

    ''' <summary>
    ''' Recreated on each Encode call.
    ''' </summary>
    Private generator As QRCodeGenerator

    ''' <summary>
    ''' Stores info unchanged as the text to encode; the inherited GenerateQRString can build such
    ''' text from an EURAEntity, but any string is accepted.
    ''' </summary>
    Sub New(ByVal info As String, ByVal isFiskal As Boolean)
        BarkodText = info
    End Sub

    ''' <summary>
    ''' Builds a new QRCodeGenerator with pxSize, which is 120 when omitted, and returns the bitmap
    ''' it makes from BarkodText; unlike PDFGenerator, there is no NeHr step.
    ''' </summary>
    Public Function Encode(Optional ByVal pxSize As Integer = 120) As Bitmap
        generator = New QRCodeGenerator(pxSize)
        Return generator.Encode(BarkodText)
    End Function

End Class
