' Turns one invoice held in ADO.NET rows into a UBL Invoice object and writes it as indented XML,
' either to a string or to a file. ExportERacun and ExportERacunXML keep the header, item and tax
' rows in fields and run ValidateMandatoryFields. Only when nothing is missing do they call
' CreateHRUBLInvoice, which fills the shared invoice field in a fixed order: references, parties,
' delivery, payment, lines, document discounts, tax total, monetary total, VAT identifier removal,
' HR extension, then attachments. Validation also sets the flag that decides whether party VAT
' schemes are written, so it must run before the parties are built. Failures come back as False or
' an empty string, with the text in ErrorMessage.
Imports System.ComponentModel.DataAnnotations
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization

Public Class Exporter

    ''' <summary>
    ''' Header row of the invoice being exported. Each public export call replaces it, and every
    ''' Create helper reads its columns directly, so a missing column throws inside the callers' Try
    ''' blocks.
    ''' </summary>
    Private mRedakRacun As DataRow
    ''' <summary>
    ''' Item rows, one per InvoiceLine. They are read in array order by validation, by
    ''' CreateInvoiceLines and by ShouldOmitVatIdentifiers.
    ''' </summary>
    Private mRedoviArtikli() As DataRow
    ''' <summary>
    ''' Tax summary rows, one TaxSubtotal each. They may be Nothing or empty, which gives a tax
    ''' total without subtotals.
    ''' </summary>
    Private mRedoviPorezi() As DataRow
    ''' <summary>
    ''' Each row stores a cloned TaxCategory object in a column typed TaxCategory, so the category
    ''' travels with the summed amount to the document-level allowance.
    ''' </summary>
    Private mTablicaInvoicePopusti As DataTable
    ''' <summary>
    ''' Document being built. CreateHRUBLInvoice replaces it on every call, and the helpers write
    ''' into it instead of returning parts, so they are meaningful only during that call.
    ''' </summary>
    Private invoice As EURacun
    ''' <summary>
    ''' Passed to the ERacunEkstenzija lookup. Validation uses the per-call document kind parameter
    ''' instead, so the two can differ.
    ''' </summary>
    Private mVrstaDokument As Integer
    ''' <summary>
    ''' True only when every item's CategoryID is O. When True, the supplier and customer
    ''' PartyTaxScheme are not created. It is set only when validation reaches the item loop, so
    ''' otherwise it keeps its last value.
    ''' </summary>
    Private jeOslobodjenPDV As Boolean = False

    Public Sub New(_vrstaDokumenta As Integer, _opcijeLokalno As Tipovi.OpcijeLokalno)
        ' Later read by CreateInvoiceReference for its ConnectionString.
        kOpcijeLokalno = _opcijeLokalno
        mVrstaDokument = _vrstaDokumenta
        ' Discount accumulator filled by CreateInvoiceLines and read by CreateAllowanceCharge.
        ' CreateInvoiceLines empties it for each export, and readers filter its rows by IDDokument.
        ' Column order matters because rows are added positionally.
        mTablicaInvoicePopusti = New DataTable("Popusti")
        Dim dcPopusti As DataColumnCollection = mTablicaInvoicePopusti.Columns
        dcPopusti.Add("IDDokument", GetType(Integer))
        dcPopusti.Add("IDPorez", GetType(Integer))
        dcPopusti.Add("TaxCategory", GetType(TaxCategory))
        dcPopusti.Add("Iznos", GetType(Decimal))
        dcPopusti.Add("RBR", GetType(Integer))
        ' RBR is the last column and is auto-incremented, so the four-value Rows.Add in
        ' CreateInvoiceLines leaves it to the table, which numbers rows 0, 1, 2 and so on.
        dcPopusti("RBR").AutoIncrement = True
        dcPopusti("RBR").AllowDBNull = False
    End Sub

    Private _ErrorMessage As String

    ''' <summary>
    ''' Holds the text of the last failure. A successful export does not clear it, so read it only
    ''' after a False or empty result.
    ''' </summary>
    Public Property ErrorMessage() As String
        Get
            Return _ErrorMessage
        End Get
        Set(ByVal value As String)
            _ErrorMessage = value
        End Set
    End Property

    ''' <summary>
    ''' Serializes any object with XmlSerializer and returns the XML as text. The XmlWriter is
    ''' disposed before the text is read, so buffered output is flushed into the Utf8StringWriter.
    ''' </summary>
    Public Shared Function ExportToXml(Of T)(obj As T) As String
        Dim serializer As New Xml.Serialization.XmlSerializer(GetType(T))
        Dim namespaces As New XmlSerializerNamespaces()
        ' The empty prefix makes the Invoice-2 namespace the default, so the root and its direct
        ' elements are written without a prefix. Every other namespace gets the short prefix given
        ' here, declared on the root element.
        namespaces.Add("", "urn:oasis:names:specification:ubl:schema:xsd:Invoice-2")
        namespaces.Add("cac", "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")
        namespaces.Add("cbc", "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")
        namespaces.Add("cct", "urn:un:unece:uncefact:data:specification:CoreComponentTypeSchemaModule:2")
        namespaces.Add("ext", "urn:oasis:names:specification:ubl:schema:xsd:CommonExtensionComponents-2")
        ' The hrextac prefix points at a different URN here than in SerializeMojERacunToXml, so
        ' the two outputs are not interchangeable.
        namespaces.Add("hrextac", "urn:mfin.gov.hr:schema:xsd:HRExtensionAggregateComponents-1")
        namespaces.Add("p3", "urn:oasis:names:specification:ubl:schema:xsd:UnqualifiedDataTypes-2")
        namespaces.Add("sac", "urn:oasis:names:specification:ubl:schema:xsd:SignatureAggregateComponents-2")
        namespaces.Add("sig", "urn:oasis:names:specification:ubl:schema:xsd:CommonSignatureComponents-2")

        Dim settings As New XmlWriterSettings()
        settings.Indent = True
        settings.IndentChars = "  "
        ' No byte order mark is requested while the text is produced. ExportToFile adds one only
        ' when it writes the file.
        settings.Encoding = New UTF8Encoding(False)

        Using utf8Writer As New Utf8StringWriter()
            Using writer = XmlWriter.Create(utf8Writer, settings)
                serializer.Serialize(writer, obj, namespaces)
            End Using
            Return utf8Writer.ToString()
        End Using
    End Function

    ''' <summary>
    ''' Writes the XML text with a UTF-8 byte order mark and overwrites any existing file. It
    ''' reports failure only by throwing, so the False branch of a caller is never reached from
    ''' here.
    ''' </summary>
    Public Shared Function ExportToFile(Of T)(obj As T, filePath As String) As Boolean
        Dim xml As String = ExportToXml(obj)
        Dim utf8 As New UTF8Encoding(True)
        IO.File.WriteAllText(filePath, xml, utf8)
        Return True
    End Function

    ''' <summary>
    ''' File-writing entry point. The header, item and tax rows go into fields because the Create
    ''' helpers read those fields rather than parameters. The document kind argument is used only by
    ''' validation.
    ''' </summary>
    Public Function ExportERacun(ByVal _redakRacun As DataRow, ByVal _redoviArtikli() As DataRow, ByVal _redoviPorezi() As DataRow, ByVal filePath As String, ByVal pdfFileName As String, vrstaDokumenta As Integer) As Boolean
        mRedakRacun = _redakRacun
        mRedoviArtikli = _redoviArtikli
        mRedoviPorezi = _redoviPorezi

        Try
            ' This must precede CreateHRUBLInvoice. It can write a looked-up operator OIB into the
            ' header row and it sets jeOslobodjenPDV, and both are read while the invoice is
            ' built.
            Dim missingFields = ValidateMandatoryFields(mRedakRacun, mRedoviArtikli, mRedoviPorezi, vrstaDokumenta)

            If missingFields.Count > 0 Then
                ' One heading line, then one "- ..." entry per missing item, joined by CRLF. For
                ' example, two missing fields give a three-line message.
                ErrorMessage = "Nedostaju obavezni podaci za eRačun:" & vbCrLf & String.Join(vbCrLf, missingFields)
                Return False
            End If

            ' A failed extension lookup gives no invoice, with ErrorMessage already set.
            ' ExportToFile returns True or throws. An exception from building or writing the
            ' file ends in the catch below.
            Dim racun As EURacun = CreateHRUBLInvoice(mRedakRacun)
            If racun Is Nothing Then Return False
            ExportToFile(racun, filePath)

            Return True
        Catch ex As Exception
            ErrorMessage = $"Greška pri serijalizaciji računa : {ex.Message}"
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same path as ExportERacun, but it returns the XML text. It returns an empty string on
    ''' missing fields, on a failed extension lookup (ErrorMessage already set) or on any exception.
    ''' </summary>
    Public Function ExportERacunXML(ByVal _redakRacun As DataRow, ByVal _redoviArtikli() As DataRow, ByVal _redoviPorezi() As DataRow, VrstaDokumenta As Integer) As String
        Dim strXML As String = String.Empty

        mRedakRacun = _redakRacun
        mRedoviArtikli = _redoviArtikli
        mRedoviPorezi = _redoviPorezi

        Try
            Dim missingFields = ValidateMandatoryFields(mRedakRacun, mRedoviArtikli, mRedoviPorezi, VrstaDokumenta)

            If missingFields.Count > 0 Then
                ErrorMessage = "Nedostaju obavezni podaci za eRačun:" & vbCrLf & String.Join(vbCrLf, missingFields)
                Return String.Empty
            End If

            Dim racun As EURacun = CreateHRUBLInvoice(mRedakRacun)
            ' When CreateHRUBLInvoice returns Nothing, strXML stays empty, and that is the only
            ' sign of the lookup failure besides ErrorMessage.
            If racun IsNot Nothing Then strXML = ExportToXml(racun)

        Catch ex As Exception
            ErrorMessage = $"Greška pri serijalizaciji računa : {ex.Message}"
            strXML = String.Empty
        End Try
        Return strXML
    End Function

    ''' <summary>
    ''' Collects every problem instead of stopping at the first, so the user sees the full list at
    ''' once. An empty list means the export may proceed. Besides reading, it may write OperaterOIB
    ''' into the header row, and it sets jeOslobodjenPDV from the item categories.
    ''' </summary>
    Private Function ValidateMandatoryFields(
redakRacun As DataRow,
redoviArtikli As DataRow(),
redoviPorezi As DataRow(),
VrstaDokumenta As Integer) As List(Of String)

        Dim errors As New List(Of String)

        ' Provjere iz zaglavlja računa
        Dim brojRacuna As String = If(redakRacun.Table.Columns.Contains("BROJ_RACUNA"), redakRacun("BROJ_RACUNA").ToString().Trim(), String.Empty)
        If String.IsNullOrWhiteSpace(brojRacuna) Then errors.Add("- Broj računa (cbc:ID)")
        ' FormatDate returns Nothing for DBNull and for text that does not parse under the current
        ' culture, so an unparseable date counts as missing.
        If String.IsNullOrWhiteSpace(FormatDate(redakRacun("DATUM_RACUNA"))) Then errors.Add("- Datum izdavanja (cbc:IssueDate)")
        ' The time may be in any format FormatTime accepts; a value it cannot parse is reported as
        ' missing.
        If String.IsNullOrWhiteSpace(FormatTime(redakRacun("VRIJEME_RACUNA"))) Then errors.Add("- Vrijeme izdavanja (cbc:IssueTime)")
        If String.IsNullOrWhiteSpace(FormatDate(redakRacun("DATUM_PLACANJA"))) Then errors.Add("- Datum dospijeća (cbc:DueDate)")
        If String.IsNullOrWhiteSpace(redakRacun("VALUTA").ToString()) Then errors.Add("- Valuta dokumenta (cbc:DocumentCurrencyCode)")

        ' Pošiljatelj / izdavatelj
        If String.IsNullOrWhiteSpace(kOpcijeTvrtka.OIB) Then errors.Add("- OIB izdavatelja (cbc:PartyIdentification/ID)")
        If String.IsNullOrWhiteSpace(kOpcijeTvrtka.NazivTvrtke) Then errors.Add("- Naziv izdavatelja (cbc:RegistrationName)")
        If String.IsNullOrWhiteSpace(kOpcijeTvrtka.Adresa) Then errors.Add("- Adresa izdavatelja (cbc:StreetName)")

        ' Posebna provjera kućnog broja
        Dim kucniBrojPosiljatelja As String = String.Empty
        ' The house number comes from the separate field when it is filled, otherwise from the
        ' address. CreateSupplierParty makes the same choice, so what passes here is what gets
        ' written.
        If kOpcijeTvrtka.AdresaKBR.Length > 0 Then
            kucniBrojPosiljatelja = kOpcijeTvrtka.AdresaKBR
        Else
            kucniBrojPosiljatelja = DajAdresaSubstring(kOpcijeTvrtka.Adresa, False)
        End If
        If String.IsNullOrWhiteSpace(kucniBrojPosiljatelja) Then errors.Add("- Kućni broj pošiljatelja (cbc:BuildingNumber)")

        If String.IsNullOrWhiteSpace(kOpcijeTvrtka.Sjediste) Then errors.Add("- Grad izdavatelja (cbc:CityName)")
        If String.IsNullOrWhiteSpace(kOpcijeTvrtka.Posta) Then errors.Add("- Poštanski broj izdavatelja (cbc:PostalZone)")
        If String.IsNullOrWhiteSpace(kOpcijeTvrtka.eRacuniCountryCode) Then errors.Add("- Država izdavatelja (cac:Country/cbc:IdentificationCode)")

        If String.IsNullOrWhiteSpace(kOpcijeTvrtka.eRacuniTaxSchemeId) Then errors.Add("- TaxScheme ID izdavatelja (cac:PartyTaxScheme/cbc:ID)")
        If String.IsNullOrWhiteSpace(kOpcijeTvrtka.OdgovornaOsoba) Then errors.Add("- Kontakt ime izdavatelja (cac:Contact/cbc:Name)")
        If String.IsNullOrWhiteSpace(kOpcijeTvrtka.Mail) Then errors.Add("- Kontakt e-mail izdavatelja (cac:Contact/cbc:ElectronicMail)")

        ' Primatelj
        If String.IsNullOrWhiteSpace(redakRacun("OIB_PRIMATELJ").ToString()) Then errors.Add("- OIB primatelja (cac:AccountingCustomerParty/cbc:EndpointID)")
        If String.IsNullOrWhiteSpace(redakRacun("NAZIV_PRIMATELJ").ToString()) Then errors.Add("- Naziv primatelja (cbc:RegistrationName)")
        If String.IsNullOrWhiteSpace(redakRacun("ADRESA_PRIMATELJ").ToString()) Then errors.Add("- Adresa primatelja (cbc:StreetName)")
        ' The house number is checked only for a non-empty address, so an empty address yields the
        ' street error alone, not both.
        If redakRacun("ADRESA_PRIMATELJ").ToString().Length > 0 Then
            Dim kucniBrojPrimatelja As String = DajAdresaSubstring(redakRacun("ADRESA_PRIMATELJ").ToString(), False)
            If String.IsNullOrWhiteSpace(kucniBrojPrimatelja) Then errors.Add("- Kućni broj primatelja (cbc:BuildingNumber)")
        End If
        If String.IsNullOrWhiteSpace(redakRacun("SJEDISTE_PRIMATELJ").ToString()) Then errors.Add("- Grad primatelja (cbc:CityName)")
        If String.IsNullOrWhiteSpace(redakRacun("POSTA_PRIMATELJ").ToString()) Then errors.Add("- Poštanski broj primatelja (cbc:PostalZone)")

        ' Operater
        If String.IsNullOrWhiteSpace(redakRacun("OperaterOIB").ToString()) And redakRacun("OperaterOIB").ToString().Length = 0 Then
            Dim strOperaterOIB As String = kGlavna.Operater_DajOIB(CInt(redakRacun("IDOperater")))
            If strOperaterOIB.Length = 0 Then
                errors.Add("- Operater OIB (cac:SellerContact/cbc:ID)")
            Else
                ' The row belongs to the caller's table, so the filled OIB stays there after the
                ' export. CreateHRUBLInvoice reads it to add the SellerContact.
                redakRacun("OperaterOIB") = strOperaterOIB
            End If
        End If
        If String.IsNullOrWhiteSpace(redakRacun("OperaterNaziv").ToString()) Then errors.Add("- Operater naziv (cac:SellerContact/cbc:Name)")

        ' IBAN za plaćanje
        If String.IsNullOrWhiteSpace(kOpcijeTvrtka.IBAN) Then errors.Add("- IBAN izdavatelja (cac:PayeeFinancialAccount/cbc:ID)")

        ' Identifikacijska oznaka modela za plaćanje
        Dim identifikacijske_oznake As String = String.Empty

        ' Opis plaćanja
        If String.IsNullOrWhiteSpace(kOpcijeTvrtka.eRacuniInvoiceOpisPlacanja) Then errors.Add("- Opis plaćanja (cbc:InstructionNote)")

        ' Provjera stavki
        Dim ima_nulta_posto_porez As Boolean = False
        Dim ima_ostale_poreze As Boolean = False
        ' With no items, one error is added and the category flags are not evaluated, so
        ' jeOslobodjenPDV is left as it was.
        If redoviArtikli Is Nothing OrElse redoviArtikli.Length = 0 Then
            errors.Add("- Nema stavki (cac:InvoiceLine)")
        Else
            For Each stavka In redoviArtikli
                ' Messages are labelled with the line number, or "?" when the item table has no
                ' RBR column.
                Dim rbr As String = If(stavka.Table.Columns.Contains("RBR"), stavka("RBR").ToString(), "?")

                If String.IsNullOrWhiteSpace(stavka("Naziv").ToString()) Then errors.Add("- Stavka " & rbr & ": Naziv (cbc:Name)")
                If String.IsNullOrWhiteSpace(stavka("unitCode").ToString()) Then errors.Add("- Stavka " & rbr & ": Jedinica mjere (cbc:InvoicedQuantity/@unitCode)")
                ' KPD2025 is required only for document kinds below 3. For example, kind 2
                ' requires it and kind 3 does not.
                If VrstaDokumenta < 3 AndAlso String.IsNullOrWhiteSpace(stavka("KPD2025").ToString()) Then errors.Add("- Stavka " & rbr & ": KPD2025 (cbc:ItemClassificationCode)")
                ' These three checks run only when the column exists, and only DBNull counts as
                ' missing. CreateInvoiceLines converts the same columns with CDec.
                If stavka.Table.Columns.Contains("InvoicedQuantity") AndAlso IsDBNull(stavka("InvoicedQuantity")) Then errors.Add("- Stavka " & rbr & ": Količina (cbc:InvoicedQuantity)")
                If stavka.Table.Columns.Contains("LineExtensionAmount") AndAlso IsDBNull(stavka("LineExtensionAmount")) Then errors.Add("- Stavka " & rbr & ": Iznos bez poreza (cbc:LineExtensionAmount)")
                If stavka.Table.Columns.Contains("Cijena") AndAlso IsDBNull(stavka("Cijena")) Then errors.Add("- Stavka " & rbr & ": Cijena (cbc:PriceAmount)")

                Dim taxID As String = stavka("CategoryID").ToString().Trim()
                If String.IsNullOrWhiteSpace(taxID) Then errors.Add("- Stavka " & rbr & ": TaxCategory ID (cbc:ID)")

                Dim isPorezStopaMissing As Boolean = False
                ' Unlike the checks above, a missing POREZ_STOPA column also counts as missing. It
                ' is required even for category O, whose rate CreateInvoiceLines never reads.
                If stavka.Table.Columns.Contains("POREZ_STOPA") Then
                    If IsDBNull(stavka("POREZ_STOPA")) Then isPorezStopaMissing = True
                Else
                    isPorezStopaMissing = True
                End If

                If isPorezStopaMissing Then errors.Add("- Stavka " & rbr & ": Porezna stopa (cbc:Percent)")

                ' Categories E and AE, in any letter case, must carry an exemption reason. It ends
                ' up as TaxExemptionReason on the line's tax category.
                If taxID.Equals("E", StringComparison.OrdinalIgnoreCase) OrElse taxID.Equals("AE", StringComparison.OrdinalIgnoreCase) Then
                    If String.IsNullOrWhiteSpace(stavka("XMLReason").ToString()) Then errors.Add("- Stavka " & rbr & ": Razlog oslobođenja (cbc:TaxExemptionReason)")
                End If

                ' Every non-O category counts as "other", including an empty CategoryID, which was
                ' reported above.
                If String.Equals(taxID, "O", StringComparison.OrdinalIgnoreCase) Then
                    ima_nulta_posto_porez = True
                Else
                    ima_ostale_poreze = True
                End If
            Next

            ' Comparison binds tighter than And, so this reads as "has O and has no other". For
            ' example, items O,O give True, O,S give False plus the error below, and S,S give
            ' False.
            jeOslobodjenPDV = ima_nulta_posto_porez And ima_ostale_poreze = False

            If ima_nulta_posto_porez Then
                If ima_ostale_poreze Then
                    errors.Add(
        "- Račun sadrži porez koji je označen kao ""Ne podliježe PDV-u"" i neki od ostalih poreza koji nije tako označen !" & vbCrLf &
        "To krši poslovno pravilo ""Račun koji sadrži stavku računa (BG-25) gdje je kod kategorije PDV-a obračunate stavke (BT-151) ""Not subject to VAT"" " &
        "ne smije sadržavati PDV identifikacijski broj Prodavatelja (BT-31), PDV identifikacijski broj poreznog zastupnika Prodavatelja (BT-63) ili identifikacijski broj PDV-a Kupca (BT-48).""")
                End If
            End If

        End If

        Return errors
    End Function


    ''' <summary>
    ''' The parameter shares the field's name and hides it here. Both callers pass the field's
    ''' value, so it is the same row the helpers read through the field.
    ''' </summary>
    Private Function CreateHRUBLInvoice(mRedakRacun As DataRow) As EURacun
        ' A fresh document on every call. Only the discount table and jeOslobodjenPDV carry state
        ' between exports, and the table is emptied when the lines are built.
        invoice = New EURacun()

        Dim HRObracunPDVPoNaplati As String = Nothing
        ' ByRef out value. It is consumed at the end by CopyTaxTotalToHrExtension. A failed
        ' lookup has set ErrorMessage and gives no invoice.
        If Not CreateInvoiceReference(HRObracunPDVPoNaplati) Then Return Nothing

        ' Obavezna polja
        With invoice
            .ID = mRedakRacun("BROJ_RACUNA").ToString()
            ' Set only when the value is exactly "1". Anything else leaves CopyIndicator at its
            ' default.
            If mRedakRacun("CopyIndicator").ToString.Trim.Length > 0 AndAlso mRedakRacun("CopyIndicator").ToString = "1" Then .CopyIndicator = True
            ' CDate uses the current culture, like Date.TryParse in FormatDate, so any date that
            ' passed validation converts here as well.
            .IssueDate = CDate(mRedakRacun("DATUM_RACUNA").ToString())
            .IssueTime = ParseTime(mRedakRacun("VRIJEME_RACUNA"))
            ' Validation has already required a parseable due date. The Nothing branch therefore
            ' matters only if the two parsers disagree.
            .DueDate = If(Not String.IsNullOrWhiteSpace(FormatDate(mRedakRacun("DATUM_PLACANJA"))), CType(CDate(mRedakRacun("DATUM_PLACANJA")), Date?), New Date?())
            .DocumentCurrencyCode = mRedakRacun("VALUTA").ToString()

            .AccountingSupplierParty = CreateSupplierParty()
            ' SellerContact needs both values. OperaterOIB may have been filled by the lookup
            ' during validation.
            If mRedakRacun("OperaterOIB").ToString.Length > 0 AndAlso mRedakRacun("OperaterNaziv").ToString.Length > 0 Then
                .AccountingSupplierParty.SellerContact = New SellerContact With {.ID = mRedakRacun("OperaterOIB").ToString, .Name = mRedakRacun("OperaterNaziv").ToString}
            End If

            .AccountingCustomerParty = CreateCustomerParty()
            .Delivery = CreateInvoiceDelivery()

            ' Način plaćanja
            Dim nacinPlacanja = CreatePaymentMeans(mRedakRacun)
            If nacinPlacanja IsNot Nothing Then .PaymentMeans = nacinPlacanja

            ' Opis plaćanja
            Dim strOpisPlacanja As String = mRedakRacun("KOMENTAR").ToString.Trim
            If strOpisPlacanja.Length > 0 Then
                .PaymentTerms = New PaymentTerms() With {.Note = strOpisPlacanja}
            End If

            ' CreateInvoiceLines refills the discount table that CreateAllowanceCharge reads next.
            ' Swapping the two calls would read the previous export's discounts, or none.
            .InvoiceLine = CreateInvoiceLines()

            CreateAllowanceCharge()

            .TaxTotal = CreateTaxTotal()

            ' Both of the following calls depend on parts built above. The VAT rule edits the
            ' party tax schemes, and the HR extension copies TaxTotal, so they must stay after
            ' these assignments.
            .LegalMonetaryTotal = CreateLegalMonetaryTotal()
            ApplyVatIdentifierRuleIfNeeded()
            CopyTaxTotalToHrExtension(HRObracunPDVPoNaplati)

        End With

        ' Dodavanje privitaka u eRačun

        If kOpcijeTvrtka.eRacuniPDF Then
            Dim privitakPDF As String = String.Empty
            If Not IsDBNull(mRedakRacun("FULL_FILE_NAME")) Then privitakPDF = mRedakRacun("FULL_FILE_NAME").ToString.Trim

            AddAttachmentFromFile(privitakPDF)
        End If

        If mRedakRacun("Privitci").ToString.Length > 0 Then
            ' Paths are separated by the cedilla character. Empty segments are skipped, so
            ' "a.pdf¸¸b.pdf" attaches two files.
            Dim arrPrivitci() As String = mRedakRacun("Privitci").ToString.Split("¸")
            If arrPrivitci.Length > 0 Then
                For i = 0 To arrPrivitci.Length - 1
                    If arrPrivitci(i).Length > 0 Then
                        AddAttachmentFromFile(arrPrivitci(i))
                    End If
                Next
            End If
        End If

        Return invoice
    End Function

    ''' <summary>
    ''' Embeds one file as Base64 with a MIME code from its extension. An empty path, a missing file
    ''' or any read error is silently ignored, so the invoice is still produced without that
    ''' attachment.
    ''' </summary>
    Private Sub AddAttachmentFromFile(attachmentPath As String)
        If String.IsNullOrEmpty(attachmentPath) Then Exit Sub
        If Not IO.File.Exists(attachmentPath) Then Exit Sub


        Try
            Dim fileBytes As Byte() = IO.File.ReadAllBytes(attachmentPath)
            Dim base64 As String = Convert.ToBase64String(fileBytes)

            ' Kreiraj prilog
            Dim additionalDoc As New AdditionalDocumentReference()
            ' The file name without its directory serves as both ID and Filename. Two attachments
            ' with the same name therefore get the same ID.
            additionalDoc.ID = Path.GetFileName(attachmentPath)


            Dim binaryObj As New EmbeddedDocumentBinaryObject()
            binaryObj.Value = base64
            binaryObj.MimeCode = DajMimeType(IO.Path.GetExtension(attachmentPath))
            binaryObj.Filename = additionalDoc.ID
            Dim prilog As New Attachment()
            prilog.EmbeddedDocumentBinaryObject = binaryObj
            additionalDoc.Attachment = prilog

            ' Dodaj ga u fakturu
            If invoice.AdditionalDocumentReference Is Nothing Then
                invoice.AdditionalDocumentReference = New List(Of AdditionalDocumentReference)
            End If
            invoice.AdditionalDocumentReference.Add(additionalDoc)

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Makes sure extensions exist with a signature placeholder in the first one. It then adds a
    ''' second extension when either the cash-basis VAT value is present or any tax subtotal has
    ''' category E. For example, with neither condition only the first extension remains; with both,
    ''' a single added extension carries both pieces.
    ''' </summary>
    Private Sub CopyTaxTotalToHrExtension(strHRObracunPDVPoNaplati As String)
        Dim extensions As UBLExtensions = EnsureInvoiceExtensions()
        Dim extension As UBLExtension = Nothing

        ' A value of spaces alone counts as absent, and the stored value is trimmed.
        If Not String.IsNullOrEmpty(strHRObracunPDVPoNaplati) AndAlso strHRObracunPDVPoNaplati.Trim.Length > 0 Then
            extension = New UBLExtension()
            ' EnsureInvoiceExtensions has already put one extension in the list, so the HR data
            ' always goes into a later entry, not the signature one.
            extensions.UBLExtension.Add(extension)

            If extension.ExtensionContent Is Nothing Then
                extension.ExtensionContent = New ExtensionContent()
            End If

            If extension.ExtensionContent.HRFISK20Data Is Nothing Then
                extension.ExtensionContent.HRFISK20Data = New HRFISK20DataType()
            End If

            extension.ExtensionContent.HRFISK20Data.HRObracunPDVPoNaplati = strHRObracunPDVPoNaplati.Trim
        End If

        Dim invoiceTaxTotal = invoice?.TaxTotal
        ' Without tax subtotals the method stops here, after handling only the cash-basis value.
        If invoiceTaxTotal Is Nothing OrElse invoiceTaxTotal.TaxSubtotal Is Nothing OrElse invoiceTaxTotal.TaxSubtotal.Count = 0 Then Exit Sub

        Dim hasExemptCategory As Boolean = False

        For Each subtotal In invoiceTaxTotal.TaxSubtotal
            ' Only E, in any letter case, triggers the copy; AE and other categories do not.
            If subtotal?.TaxCategory IsNot Nothing AndAlso String.Equals(subtotal.TaxCategory.ID, "E", StringComparison.OrdinalIgnoreCase) Then
                hasExemptCategory = True
                Exit For
            End If
        Next

        If hasExemptCategory Then
            If extension Is Nothing Then
                extension = New UBLExtension()
                extensions.UBLExtension.Add(extension)

                If extension.ExtensionContent Is Nothing Then
                    extension.ExtensionContent = New ExtensionContent()
                End If

                If extension.ExtensionContent.HRFISK20Data Is Nothing Then
                    extension.ExtensionContent.HRFISK20Data = New HRFISK20DataType()
                End If
            End If

            ' The whole tax total is mapped, including subtotals of categories other than E.
            extension.ExtensionContent.HRFISK20Data.HRTaxTotal = MapHRTaxTotal(invoiceTaxTotal)
        End If
    End Sub

    ''' <summary>
    ''' Creates the container and a first extension when none exist. It then always gives that first
    ''' extension a new, empty UBLDocumentSignatures, replacing any signature content already there.
    ''' </summary>
    Private Function EnsureInvoiceExtensions() As UBLExtensions
        If invoice.UBLExtensions Is Nothing Then invoice.UBLExtensions = New UBLExtensions

        If invoice.UBLExtensions.UBLExtension Is Nothing OrElse invoice.UBLExtensions.UBLExtension.Count = 0 Then
            invoice.UBLExtensions.UBLExtension = New List(Of UBLExtension) From {New UBLExtension()}
        End If

        invoice.UBLExtensions.UBLExtension.Item(0).ExtensionContent.UBLDocumentSignatures = New UBLDocumentSignatures
        Return invoice.UBLExtensions
    End Function

    ''' <summary>
    ''' Builds the HR copy of a tax total from new Amount objects, so it shares no amounts with the
    ''' standard TaxTotal. Nothing subtotals are dropped, and HRTaxSubtotal stays unset when none
    ''' remain.
    ''' </summary>
    Private Shared Function MapHRTaxTotal(source As TaxTotal) As HRTaxTotalType
        Dim hrTaxTotal As New HRTaxTotalType With {
            .TaxAmount = CloneAmount(source.TaxAmount)
        }

        If source.TaxSubtotal IsNot Nothing AndAlso source.TaxSubtotal.Count > 0 Then
            Dim subtotals As New List(Of HRTaxSubtotalType)
            For Each subtotal In source.TaxSubtotal
                Dim hrSubtotal = MapHRTaxSubtotal(subtotal)
                If hrSubtotal IsNot Nothing Then
                    subtotals.Add(hrSubtotal)
                End If
            Next

            If subtotals.Count > 0 Then
                hrTaxTotal.HRTaxSubtotal = subtotals.ToArray()
            End If
        End If

        Return hrTaxTotal
    End Function

    Private Shared Function MapHRTaxSubtotal(source As TaxSubtotal) As HRTaxSubtotalType
        If source Is Nothing Then Return Nothing

        Return New HRTaxSubtotalType With {
            .TaxableAmount = CloneAmount(source.TaxableAmount),
            .TaxAmount = CloneAmount(source.TaxAmount),
            .HRTaxCategory = MapHRTaxCategory(source.TaxCategory)
        }
    End Function

    ''' <summary>
    ''' A category without a Percent maps to 0. For example, an O category written without a rate
    ''' appears with 0 in the HR copy. Unlike CloneTaxCategory, this mapping keeps Name.
    ''' </summary>
    Private Shared Function MapHRTaxCategory(source As TaxCategory) As HRTaxCategoryType
        If source Is Nothing Then Return Nothing

        Return New HRTaxCategoryType With {
            .ID = source.ID,
            .Name = source.Name,
            .Percent = If(source.Percent.HasValue, source.Percent.Value, 0D),
            .TaxExemptionReasonCode = source.TaxExemptionReasonCode,
            .TaxExemptionReason = source.TaxExemptionReason,
            .HRTaxScheme = MapHRTaxScheme(source.TaxScheme)
        }
    End Function

    Private Shared Function MapHRTaxScheme(source As TaxScheme) As HRTaxSchemeType
        If source Is Nothing Then Return Nothing

        Return New HRTaxSchemeType With {
            .ID = source.ID
        }
    End Function

    ''' <summary>
    ''' Copies the currency and value into a new Amount, so the copy and the source can be changed
    ''' independently.
    ''' </summary>
    Private Shared Function CloneAmount(source As Amount) As Amount
        If source Is Nothing Then Return Nothing

        Return New Amount With {
            .currencyID = source.currencyID,
            .Value = source.Value
        }
    End Function

    ''' <summary>
    ''' When any O category is present, both parties lose their VAT CompanyID while the
    ''' PartyTaxScheme itself stays. If a party was built without a tax scheme, as happens when
    ''' jeOslobodjenPDV is True, the NullReferenceException is caught and that party is left as it
    ''' is.
    ''' </summary>
    Private Sub ApplyVatIdentifierRuleIfNeeded()
        If ShouldOmitVatIdentifiers() Then
            Try
                invoice.AccountingSupplierParty.Party.PartyTaxScheme.CompanyID = Nothing
            Catch ex As NullReferenceException
                ' Ignore - party has no tax scheme
            End Try

            Try
                invoice.AccountingCustomerParty.Party.PartyTaxScheme.CompanyID = Nothing
            Catch ex As NullReferenceException
                ' Ignore - party has no tax scheme
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The header row is checked first, then each item. A single O item is enough, which is broader
    ''' than jeOslobodjenPDV requiring all items to be O. Validation, however, rejects item sets
    ''' that mix O with other categories.
    ''' </summary>
    Private Function ShouldOmitVatIdentifiers() As Boolean
        If HasNotSubjectCategory(mRedakRacun) Then
            Return True
        End If

        If mRedoviArtikli Is Nothing Then
            Return False
        End If

        For Each row In mRedoviArtikli
            If HasNotSubjectCategory(row) Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' CategoryName takes priority, and CategoryID is used only when the name is absent, DBNull or
    ''' empty. A row whose CategoryName holds any other non-empty text therefore returns False even
    ''' when its CategoryID is O. The comparison trims and ignores letter case.
    ''' </summary>
    Private Shared Function HasNotSubjectCategory(row As DataRow) As Boolean
        If row Is Nothing OrElse row.Table Is Nothing Then Return False

        Dim categoryValue As String = Nothing

        If row.Table.Columns.Contains("CategoryName") Then
            Dim rawValue = row("CategoryName")
            If rawValue IsNot Nothing AndAlso rawValue IsNot DBNull.Value Then
                categoryValue = rawValue.ToString().Trim()
            End If
        End If

        If String.IsNullOrEmpty(categoryValue) AndAlso row.Table.Columns.Contains("CategoryID") Then
            Dim rawValue = row("CategoryID")
            If rawValue IsNot Nothing AndAlso rawValue IsNot DBNull.Value Then
                categoryValue = rawValue.ToString().Trim()
            End If
        End If

        If String.IsNullOrEmpty(categoryValue) Then
            Return False
        End If

        Return String.Equals(categoryValue, "O", StringComparison.OrdinalIgnoreCase)
    End Function

    ' Alternativa serijalizaciji za Mojeracune platformu
    Private Sub SerializeMojERacunToXml(OutgoingInvoicesData As OutgoingInvoicesData, filePath As String)
        Dim serializer As New XmlSerializer(GetType(OutgoingInvoicesData))
        Dim namespaces As New XmlSerializerNamespaces()

        namespaces.Add("cac", "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")
        namespaces.Add("cbc", "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")
        namespaces.Add("", "urn:oasis:names:specification:ubl:schema:xsd:Invoice-2")
        namespaces.Add("cct", "urn:un:unece:uncefact:data:specification:CoreComponentTypeSchemaModule:2")
        namespaces.Add("ext", "urn:oasis:names:specification:ubl:schema:xsd:CommonExtensionComponents-2")
        namespaces.Add("hrextac", "urn:hzn.hr:schema:xsd:HRExtensionAggregateComponents-1")
        namespaces.Add("p3", "urn:oasis:names:specification:ubl:schema:xsd:UnqualifiedDataTypes-2")
        namespaces.Add("sac", "urn:oasis:names:specification:ubl:schema:xsd:SignatureAggregateComponents-2")
        namespaces.Add("sig", "urn:oasis:names:specification:ubl:schema:xsd:CommonSignatureComponents-2")

        Dim settings As New XmlWriterSettings With {
                .Indent = True,
                .IndentChars = "  ",
                .Encoding = Encoding.UTF8
        }

        Using writer = XmlWriter.Create(filePath, settings)
            serializer.Serialize(writer, OutgoingInvoicesData, namespaces)
        End Using
    End Sub

    ''' <summary>
    ''' Loads the extra data for the current document kind and IDDokument, then copies each
    ''' non-empty reference into the invoice. It needs the invoice field to exist already. The
    ''' cash-basis VAT value is returned through the ByRef parameter, and any exception sets
    ''' ErrorMessage and returns False.
    ''' </summary>
    Private Function CreateInvoiceReference(ByRef HRObracunPDVPoNaplati As String) As Boolean

        Dim Success As Boolean = True

        Try
            ' CInt on IDDokument throws for DBNull or non-numeric text. That exception lands in
            ' the Catch below.
            Dim mEkstenzija As New ERacunEkstenzija(kOpcijeLokalno.ConnectionString, mVrstaDokument, CInt(mRedakRacun("IDDokument")), Nothing)

            If Not String.IsNullOrEmpty(mEkstenzija.ReferencaProjekt) Then
                invoice.ProjectReference = New ProjectReference With {.ID = mEkstenzija.ReferencaProjekt}
            End If

            If Not String.IsNullOrEmpty(mEkstenzija.ReferencaNarudzbenica) Then
                invoice.OrderReference = New OrderReference With {.ID = mEkstenzija.ReferencaNarudzbenica}
            End If

            If Not String.IsNullOrEmpty(mEkstenzija.ReferencaKupac) Then
                invoice.BuyerReference = mEkstenzija.ReferencaKupac
            End If

            If Not String.IsNullOrEmpty(mEkstenzija.ReferencaOtpremnica) Then
                invoice.DespatchDocumentReference = New DespatchDocumentReference With {.ID = mEkstenzija.ReferencaOtpremnica}
            End If

            If Not String.IsNullOrEmpty(mEkstenzija.ReferencaUgovor) Then
                invoice.ContractDocumentReference = New ContractDocumentReference With {.ID = mEkstenzija.ReferencaUgovor}
            End If

            If Not String.IsNullOrEmpty(mEkstenzija.ReferencaPonuda) Then
                invoice.OriginatorDocumentReference = New OriginatorDocumentReference With {.ID = mEkstenzija.ReferencaPonuda}
            End If

            If Not String.IsNullOrEmpty(mEkstenzija.ReferencaPrimka) Then
                invoice.ReceiptDocumentReference = New ReceiptDocumentReference With {.ID = mEkstenzija.ReferencaPrimka}
            End If

            If String.IsNullOrEmpty(mEkstenzija.ProfileID) Then
                ' An empty ProfileID falls back to the default value "P1".
                invoice.ProfileID = "P1"
            Else
                invoice.ProfileID = mEkstenzija.ProfileID
            End If

            If mEkstenzija.InvoiceTypeCode = 0 Then
                ' A zero InvoiceTypeCode falls back to the default code; any other value is
                ' written as its decimal text.
                invoice.InvoiceTypeCode = "380"
            Else
                invoice.InvoiceTypeCode = mEkstenzija.InvoiceTypeCode.ToString
            End If

            ' The null-conditional call leaves the ByRef value Nothing when the property is
            ' Nothing, and the HR extension then skips that value.
            HRObracunPDVPoNaplati = mEkstenzija.HRObracunPDVPoNaplati?.ToString()
        Catch ex As Exception
            ErrorMessage = $"Greška pri dohvaćanju dodatnih podataka: {ex.Message}"
            Success = False
        End Try
        Return Success
    End Function

    ''' <summary>
    ''' A GLN, when configured, becomes the EndpointID; otherwise the OIB does. The street and house
    ''' number come either from the separate number field or from splitting the address. VAT data is
    ''' added unless jeOslobodjenPDV is set.
    ''' </summary>
    Private Function CreateSupplierParty() As AccountingSupplierParty
        Dim AccountingSupplierParty As New AccountingSupplierParty

        ' BT-34 : ProdavateljevAtribut identifikator prostornog podatka (Preporučljivo)
        If kOpcijeTvrtka.GLN.Length > 0 Then
            AccountingSupplierParty.Party.EndpointID = New EndpointID With {.SchemeID = "GLN", .Value = kOpcijeTvrtka.GLN}
        Else
            AccountingSupplierParty.Party.EndpointID = New EndpointID With {.SchemeID = "9934", .Value = kOpcijeTvrtka.OIB}
        End If


        Dim kucni_broj_posiljatelj As String = String.Empty
        Dim ulica_posiljatelj As String = String.Empty

        ' **Dodavanje adrese pošiljatelja**
        If kOpcijeTvrtka.AdresaKBR.Length > 0 Then
            kucni_broj_posiljatelj = kOpcijeTvrtka.AdresaKBR
            ulica_posiljatelj = kOpcijeTvrtka.Adresa
        Else
            ulica_posiljatelj = DajAdresaSubstring(kOpcijeTvrtka.Adresa, True)
            kucni_broj_posiljatelj = DajAdresaSubstring(kOpcijeTvrtka.Adresa, False)

            ' Removes a trailing house number from the street only when it stands on a boundary.
            ' For example, street "Glavna 12" with number "12" gives trimmedLength 7 and a space
            ' before it, so the street becomes "Glavna". With number "2" the preceding character
            ' is "1", so the street is kept unchanged.
            If kucni_broj_posiljatelj.Length > 0 Then
                Dim rawStreet = ulica_posiljatelj.TrimEnd()
                If rawStreet.EndsWith(kucni_broj_posiljatelj, StringComparison.OrdinalIgnoreCase) Then
                    Dim trimmedLength = rawStreet.Length - kucni_broj_posiljatelj.Length
                    Dim boundaryOk = (trimmedLength = 0)
                    If Not boundaryOk Then
                        Dim previousChar = rawStreet(trimmedLength - 1)
                        boundaryOk = Char.IsWhiteSpace(previousChar) OrElse previousChar = ","c OrElse previousChar = "-"c
                    End If
                    If boundaryOk Then
                        ulica_posiljatelj = rawStreet.Substring(0, trimmedLength).TrimEnd(" "c, ","c, "-"c)
                    End If
                End If
            End If

        End If
        AccountingSupplierParty.Party.PartyName = New PartyName With {.Name = kOpcijeTvrtka.NazivTvrtke}
        ' The identifier is the OIB prefixed with "9934:" and trimmed, while EndpointID above uses
        ' the untrimmed OIB.
        AccountingSupplierParty.Party.PartyIdentification = New PartyIdentification With {.ID = "9934:" & kOpcijeTvrtka.OIB.Trim}

        ' **Porezni broj pošiljatelja (VAT broj)** - OPTION : u nekim slucajevima moze ga biti
        If Not jeOslobodjenPDV Then
            ' The CompanyID gets "HR" prepended unless it already starts with it in any case, so
            ' "123" becomes "HR123" and "hr123" stays as it is. The scheme ID comes from
            ' configuration.
            AccountingSupplierParty.Party.PartyTaxScheme = New PartyTaxScheme With {.CompanyID = If(kOpcijeTvrtka.OIB.Trim().ToUpper().StartsWith("HR"), kOpcijeTvrtka.OIB.Trim(), "HR" & kOpcijeTvrtka.OIB.Trim) _
                                                                                    , .TaxScheme = New TaxScheme With {.ID = kOpcijeTvrtka.eRacuniTaxSchemeId}}
        End If

        'Zakonski pravni podaci pošiljatelja
        AccountingSupplierParty.Party.PartyLegalEntity = New PartyLegalEntity With {.RegistrationName = kOpcijeTvrtka.NazivTvrtke}
        If kOpcijeTvrtka.eRacuniCompanyLegalForm.Length > 0 Then
            AccountingSupplierParty.Party.PartyLegalEntity.CompanyLegalForm = kOpcijeTvrtka.eRacuniCompanyLegalForm
        End If


        ' **Adresa pošiljatelja**
        AccountingSupplierParty.Party.PostalAddress = New PostalAddress With {
        .StreetName = ulica_posiljatelj,
        .BuildingNumber = kucni_broj_posiljatelj,
        .CityName = kOpcijeTvrtka.Sjediste,
        .PostalZone = kOpcijeTvrtka.Posta,
        .Country = New Country With {.IdentificationCode = kOpcijeTvrtka.eRacuniCountryCode},
        .AddressLine = New AddressLine With {.Line = kOpcijeTvrtka.DajPunuAdresu() & ", " & kOpcijeTvrtka.Posta & " " & kOpcijeTvrtka.Sjediste}}

        ' Contact is created only if a name or an e-mail exists, and each part is set only when
        ' filled.
        If kOpcijeTvrtka.Mail.Length > 0 Or kOpcijeTvrtka.OdgovornaOsoba.Length > 0 Then
            AccountingSupplierParty.Party.Contact = New Contact()
            If kOpcijeTvrtka.OdgovornaOsoba.Length > 0 Then
                AccountingSupplierParty.Party.Contact.Name = kOpcijeTvrtka.OdgovornaOsoba
            End If
            If kOpcijeTvrtka.Mail.Length > 0 Then
                AccountingSupplierParty.Party.Contact.ElectronicMail = kOpcijeTvrtka.Mail
            End If
        End If

        Return AccountingSupplierParty
    End Function

    ''' <summary>
    ''' Always splits the customer address, since the header has no separate house-number column. It
    ''' uses the same boundary-checked trimming as the supplier.
    ''' </summary>
    Private Function CreateCustomerParty() As AccountingCustomerParty
        Dim AccountingCustomerParty As New AccountingCustomerParty

        Dim kucni_broj_primatelj As String = String.Empty
        Dim ulica_primatelj As String = String.Empty

        ' **Dodavanje adrese primatelja**
        ulica_primatelj = DajAdresaSubstring(mRedakRacun("ADRESA_PRIMATELJ").ToString, True)
        kucni_broj_primatelj = DajAdresaSubstring(mRedakRacun("ADRESA_PRIMATELJ").ToString, False)

        If kucni_broj_primatelj.Length > 0 Then
            Dim rawStreet = ulica_primatelj.TrimEnd()
            If rawStreet.EndsWith(kucni_broj_primatelj, StringComparison.OrdinalIgnoreCase) Then
                Dim trimmedLength = rawStreet.Length - kucni_broj_primatelj.Length
                Dim boundaryOk = (trimmedLength = 0)
                If Not boundaryOk Then
                    Dim previousChar = rawStreet(trimmedLength - 1)
                    boundaryOk = Char.IsWhiteSpace(previousChar) OrElse previousChar = ","c OrElse previousChar = "-"c
                End If
                If boundaryOk Then
                    ulica_primatelj = rawStreet.Substring(0, trimmedLength).TrimEnd(" "c, ","c, "-"c)
                End If
            End If
        End If


        AccountingCustomerParty.Party.PartyName = New PartyName With {.Name = mRedakRacun("NAZIV_PRIMATELJ").ToString}
        AccountingCustomerParty.Party.EndpointID = New EndpointID With {.SchemeID = "9934", .Value = mRedakRacun("OIB_PRIMATELJ").ToString}
        AccountingCustomerParty.Party.PartyIdentification = New PartyIdentification()

        ' Dodavanje GLN (Global Location Number), ako postoji
        If mRedakRacun("GLN_PRIMATELJ").ToString.Length > 0 Then
            AccountingCustomerParty.Party.PartyIdentification.SchemeID = "GLN"
            AccountingCustomerParty.Party.PartyIdentification.ID = mRedakRacun("GLN_PRIMATELJ").ToString
        ElseIf mRedakRacun("SifraFina").ToString.Length > 0 AndAlso IsNumeric(mRedakRacun("SifraFina").ToString) Then
            AccountingCustomerParty.Party.PartyIdentification.ID = "9934:" & mRedakRacun("OIB_PRIMATELJ").ToString & "::HR99:" & mRedakRacun("SifraFina").ToString
        Else
            AccountingCustomerParty.Party.PartyIdentification.ID = "9934:" & mRedakRacun("OIB_PRIMATELJ").ToString
        End If

        ' Dodavanje zakonskih podataka o primatelju
        AccountingCustomerParty.Party.PartyLegalEntity = New PartyLegalEntity() With {
        .RegistrationName = mRedakRacun("NAZIV_PRIMATELJ").ToString
    }

        ' Dodavanje zakonskih podataka o primatelju
        If Not jeOslobodjenPDV Then
            AccountingCustomerParty.Party.PartyTaxScheme = New PartyTaxScheme() With {
                .CompanyID = If(mRedakRacun("OIB_PRIMATELJ").ToString().ToUpper().StartsWith("HR"), mRedakRacun("OIB_PRIMATELJ").ToString(), "HR" & mRedakRacun("OIB_PRIMATELJ").ToString()),
                        .TaxScheme = New TaxScheme() With {
                                .ID = "VAT"
                }
                }
        End If

        AccountingCustomerParty.Party.PostalAddress = New PostalAddress With {
        .StreetName = ulica_primatelj,
        .BuildingNumber = kucni_broj_primatelj,
        .CityName = mRedakRacun("SJEDISTE_PRIMATELJ").ToString,
        .PostalZone = mRedakRacun("POSTA_PRIMATELJ").ToString,
        .Country = New Country With {.IdentificationCode = kOpcijeTvrtka.eRacuniCountryCode},
        .AddressLine = New AddressLine With {.Line = mRedakRacun("ADRESA_PRIMATELJ").ToString & ", " & mRedakRacun("POSTA_PRIMATELJ").ToString & ", " & mRedakRacun("SJEDISTE_PRIMATELJ").ToString}}


        ' A contact is always written, and its name falls back to the customer name when no
        ' contact person is given.
        AccountingCustomerParty.Party.Contact = New Contact With {.Name = If(mRedakRacun("KONTAKT_PRIMATELJ").ToString.Length > 0, mRedakRacun("KONTAKT_PRIMATELJ").ToString, mRedakRacun("NAZIV_PRIMATELJ").ToString)}
        ' A DBNull mail converts to empty text and fails the length test, so CStr is reached only
        ' for real values.
        If mRedakRacun("MAIL_PRIMATELJ").ToString.Length > 0 Then AccountingCustomerParty.Party.Contact.ElectronicMail = CStr(mRedakRacun("MAIL_PRIMATELJ"))

        Return AccountingCustomerParty
    End Function

    ''' <summary>
    ''' Builds the delivery part. The date comes from DATUM_OTPREME, while the time is taken from
    ''' the invoice time column. The delivery party name is always the customer name.
    ''' </summary>
    Private Function CreateInvoiceDelivery() As Delivery
        Dim Delivery As New Delivery()

        Dim actualDeliveryDate As String = FormatDate(mRedakRacun("DATUM_OTPREME"))
        Dim actualDeliveryTime As String = FormatTime(mRedakRacun("VRIJEME_RACUNA"))

        If Not String.IsNullOrEmpty(actualDeliveryDate) Then Delivery.ActualDeliveryDate = actualDeliveryDate
        If Not String.IsNullOrEmpty(actualDeliveryTime) Then Delivery.ActualDeliveryTime = actualDeliveryTime

        Dim DeliveryParty As New DeliveryParty With {
                .PartyName = New PartyName() With {.Name = mRedakRacun("NAZIV_PRIMATELJ").ToString}}

        Dim deliveryId As String = mRedakRacun("DeliveryID").ToString.Trim
        If deliveryId.Length > 0 Then
            Delivery.DeliveryLocation = New DeliveryLocation With {.ID = deliveryId}
        End If

        Delivery.DeliveryParty = DeliveryParty

        Return Delivery
    End Function

    '   ***** Sekcija računa (mojeracuni) 'payment_detail' 
    '		iban *:    Obavezan podatak, IBAN prodavatelja (Napomena: Ukoliko je u postavkama Postavke>IBAN računa organizacije definiran IBAN s pozivom na broj, provjerava se sadrži li IBAN fakture istu vrijednost kao što je definirana u postavkama. Ukoliko se vrijednosti ne poklapa, račun se neće poslati u sustav.)
    '		model: Obavezan podatak.Poziv na broj primatelja.Sastoji se od dva broja.Prvi broj (od 2 do 22 znamenke) predstavlja identifikacijsku oznaku modela(https://hr.wikipedia.org/wiki/Poziv_na_broj_primatelja) koji je definiran od strane Hrvatske udruge banaka.
    '		poziv_na_broj *: 	Obavezan podatak.Poziv na broj primatelja.Sastoji se od dva broja.Drugi broj (maksimalne duljine do 6 + 11 ($THIS_OIB) + 13 ($ID_PP_YEAR) = 30 znamenki) predstavlja dodatnu referencu s kojom primatelj može lakše identificirati račun.
    '		&- Iznimka <EE> Hrvatska, model *:  Ako je ovo primljeni račun, onda mora biti "HR99"
    Private Function CreatePaymentMeans(mRedakRacun As DataRow) As PaymentMeans
        ' Without an IBAN no payment means are produced at all. The code defaults to "30" when the
        ' column is absent, DBNull or blank.
        If String.IsNullOrWhiteSpace(kOpcijeTvrtka.IBAN) Then Return Nothing

        Dim PaymentMeans As New PaymentMeans()
        Dim paymentMeansCode As String = String.Empty
        If mRedakRacun.Table.Columns.Contains("PaymentMeansCode") Then
            If Not IsDBNull(mRedakRacun("PaymentMeansCode")) Then paymentMeansCode = mRedakRacun("PaymentMeansCode").ToString
        End If
        If String.IsNullOrWhiteSpace(paymentMeansCode) Then paymentMeansCode = "30"
        PaymentMeans.PaymentMeansCode = paymentMeansCode

        Dim dueDate As String = FormatDate(mRedakRacun("DATUM_PLACANJA"))

        Dim strPozivNaBroj As String = mRedakRacun("POZIV_NA_BROJ").ToString.Trim
        Dim strModel As String = mRedakRacun("MODEL").ToString.Trim

        ' Any "hr" or "HR" is stripped and a single "HR" is put in front. For example, MODEL
        ' "hr01" with POZIV_NA_BROJ "123-45" gives "HR01 123-45", and an empty MODEL gives "HR99"
        ' followed by the reference if there is one.
        If strModel.Length > 0 Then strModel = "HR" & strModel.Replace("hr", String.Empty).Replace("HR", String.Empty).Trim Else strModel = "HR99"
        If strPozivNaBroj.Length > 0 Then
            strModel += " " & strPozivNaBroj
        End If

        ' strModel is never empty at this point, so PaymentID is always set.
        If strModel.Length > 0 Then PaymentMeans.PaymentID = strModel
        If Not String.IsNullOrEmpty(kOpcijeTvrtka.eRacuniInvoiceOpisPlacanja) Then PaymentMeans.InstructionNote = kOpcijeTvrtka.eRacuniInvoiceOpisPlacanja
        ' Spaces are removed from the IBAN, so a grouped form like "HR12 3456" is written as
        ' "HR123456".
        PaymentMeans.PayeeFinancialAccount = New PayeeFinancialAccount With {.ID = kOpcijeTvrtka.IBAN.Replace(" ", String.Empty)}

        Return PaymentMeans

    End Function


    ''' <summary>
    ''' Adds one document-level allowance per discount row of this IDDokument, that is one per tax
    ''' identifier, each with its summed amount. It always returns True, and adds nothing when no
    ''' line had a discount.
    ''' </summary>
    Private Function CreateAllowanceCharge() As Boolean

        Dim Success As Boolean = True

        '**** OVDJE JE DAN PREGLED SVIH RACUNA *********
        ' obzirom da se stavke grupiraju patrebno je da napravim VIŠE Allowance ovisno o iznosu i tome na koji se iznos odnosi
        'Dakle! ako je pojedinačni iznos za SVAKI POREZ , moram napraviti onoliko Allowance koliko imam poreza
        'ChargeIndicator = Identifikator naboja (Obvezno). false je za popust
        'AllowanceChargeReason =  Razlog (Preporučljivo). Npr. "Popust"
        'Amount =  Iznos popusta (Obavezno). To UKUPNI iznos popusta bez porez.
        'TaxCategory =  Identifikator kategorije PDV-a (Obavezno).

        'Sumarizacija popusta po poreznoj stopi - TabelaPopusti
        ' Dohvati popuste iz cache mTablicaInvoicePopusti prema IDDokument
        Dim redoviPopusti() As DataRow = mTablicaInvoicePopusti.Select("IDDokument = " + mRedakRacun("IDDokument").ToString)

        If redoviPopusti.Length = 0 Then Return Success
        If invoice.AllowanceCharge Is Nothing Then invoice.AllowanceCharge = New List(Of AllowanceCharge)

        For i = 0 To redoviPopusti.Length - 1
            ' TryCast gives Nothing for a DBNull cell, and CloneTaxCategory then returns Nothing,
            ' leaving the allowance without a category.
            Dim kategorija As TaxCategory = TryCast(redoviPopusti(i)("TaxCategory"), TaxCategory)
            Dim popust As New AllowanceCharge()

            popust.ChargeIndicator = "false"
            popust.AllowanceChargeReason = "Popust"
            popust.Amount = New Amount With {.currencyID = mRedakRacun("VALUTA").ToString, .Value = CDec(redoviPopusti(i)("Iznos"))}
            ' The category is cloned again, so the document-level allowance shares no TaxCategory
            ' object with the line or the table.
            popust.TaxCategory = CloneTaxCategory(kategorija)


            invoice.AllowanceCharge.Add(popust)

        Next

        Return Success

    End Function


    ''' <summary>
    ''' Builds one InvoiceLine per item row in array order and records each line discount in the
    ''' discount table, keyed by document and tax identifier. BaseQuantity is always 1 in the line's
    ''' own unit, so PriceAmount is a unit price.
    ''' </summary>
    Private Function CreateInvoiceLines() As List(Of InvoiceLine)
        Dim InvoiceLines As New List(Of InvoiceLine)()
        ' A repeated export of the same invoice sums its discounts afresh.
        mTablicaInvoicePopusti.Clear()

        Dim globalCurrency As String = mRedakRacun("VALUTA").ToString

        For Each redak As DataRow In mRedoviArtikli

            Dim line As New InvoiceLine() With {
                    .ID = redak("RBR").ToString(),
                    .InvoicedQuantity = New InvoicedQuantity With {.UnitCode = redak("unitCode").ToString(), .Value = CDec(redak("InvoicedQuantity"))},
                    .LineExtensionAmount = New Amount With {.currencyID = globalCurrency, .Value = CDec(redak("LineExtensionAmount"))},
                    .Item = New Item() With {.Name = redak("Naziv").ToString()},
                    .Price = New Price() With {
                    .PriceAmount = New Amount With {.currencyID = globalCurrency, .Value = CDec(redak("Cijena"))},
                    .BaseQuantity = New InvoicedQuantity With {.UnitCode = redak("unitCode").ToString(), .Value = 1}}
            }

            ' CommodityClassification - NPR. ZA KPD kategorije

            If Not String.IsNullOrEmpty(redak("KPD2025").ToString()) Then
                Dim itemCode As String = redak("KPD2025").ToString().Trim()
                ' Leading letters are stripped from the KPD code. For example, "AB12.34" becomes
                ' "12.34", while "ABC" becomes empty and no classification is written.
                If itemCode.Length > 0 AndAlso Char.IsLetter(itemCode(0)) Then
                    Dim trimIndex As Integer = 0
                    While trimIndex < itemCode.Length AndAlso Char.IsLetter(itemCode(trimIndex))
                        trimIndex += 1
                    End While
                    itemCode = If(trimIndex < itemCode.Length, itemCode.Substring(trimIndex), String.Empty)
                End If
                If itemCode.Length > 0 Then
                    line.Item.CommodityClassification = New CommodityClassification With {
                        .ItemClassificationCode = New ItemClassificationCode With {
                            .ListID = "CG",
                            .Value = itemCode
                            }}
                End If
            End If
            ' Podaci za porez

            Dim CategoryID As String = redak("CategoryID").ToString()
            Dim TaxCategory As New TaxCategory() With {.TaxScheme = New TaxScheme()}

            TaxCategory = New TaxCategory With {.ID = CategoryID,
                                                .Name = redak("CategoryName").ToString,
                                                .TaxScheme = New TaxScheme() With {.ID = redak("SchemeName").ToString}
            }
            ' This comparison is case-sensitive, unlike the checks in validation, so only an exact
            ' "O" skips the rate.
            If CategoryID <> "O" Then TaxCategory.Percent = CDec(redak("POREZ_STOPA"))
            If redak("XMLReason").ToString.Length > 0 Then TaxCategory.TaxExemptionReason = redak("XMLReason").ToString

            ' The same TaxCategory object is used here and in the line's tax subtotal, so a change
            ' to one shows in both places.
            line.Item.ClassifiedTaxCategory = TaxCategory

            line.TaxTotal = New TaxTotal() With {
                    .TaxAmount = New Amount With {.currencyID = globalCurrency, .Value = CDec(redak("TaxAmount"))},
                    .TaxSubtotal = New List(Of TaxSubtotal)() From {New TaxSubtotal() With {
                            .TaxAmount = New Amount With {.currencyID = globalCurrency, .Value = CDec(redak("TaxAmount"))},
                            .TaxCategory = TaxCategory}
                    }
            }

            ' Category B lines get no TaxableAmount in their subtotal; all others take it from the
            ' TaxableAmount column.
            If redak("CategoryID").ToString() <> "B" Then
                line.TaxTotal.TaxSubtotal(0).TaxableAmount = New Amount With {.currencyID = globalCurrency, .Value = CDec(redak("TaxableAmount"))}
            End If

            ' AllowanceCharge - ako postoji
            If redak("AllowanceChargeAmount").ToString.Length > 0 Then
                Dim Allowance = New AllowanceCharge() With {
                    .ChargeIndicator = "false",
                    .AllowanceChargeReason = "Popust",
                    .Amount = New Amount With {.currencyID = globalCurrency, .Value = CDec(redak("AllowanceChargeAmount"))},
                    .BaseAmount = New Amount With {.currencyID = globalCurrency, .Value = CDec(redak("LineExtensionAmount"))}}

                line.AllowanceCharge = Allowance
                ' Discounts are summed per IDDokument and TBP. For example, lines with TBP 1, 1, 2
                ' and discounts 2, 3, 4 give two rows: 5 for TBP 1 and 4 for TBP 2. The first
                ' line's category is kept for TBP 1.
                Dim existingRows() As DataRow = mTablicaInvoicePopusti.Select("IDDokument = " & redak("IDDokument").ToString() & " AND IDPorez = " & redak("TBP").ToString())
                If existingRows.Length = 0 Then
                    ' Ako nema zapisa, dodajemo novi
                    mTablicaInvoicePopusti.Rows.Add(redak("IDDokument"), redak("TBP"), CloneTaxCategory(TaxCategory), CDec(redak("AllowanceChargeAmount")))
                Else
                    ' Ako već postoji zapis, sumiramo postojeći iznos s novim
                    existingRows(0)("Iznos") = CDec(existingRows(0)("Iznos")) + CDec(redak("AllowanceChargeAmount"))
                End If
            End If
            InvoiceLines.Add(line)

        Next

        Return InvoiceLines

    End Function

    ''' <summary>
    ''' The total tax is taken from the header as stored (0 if absent or DBNull), not summed from
    ''' the subtotals. Each tax row adds one subtotal, with missing amounts defaulting to 0.
    ''' </summary>
    Private Function CreateTaxTotal() As TaxTotal
        Dim strValutaRacuna As String = mRedakRacun("VALUTA").ToString

        Dim decIznosPoreza As Decimal = 0
        If mRedakRacun.Table.Columns.Contains("IZNOS_POREZA") AndAlso Not IsDBNull(mRedakRacun("IZNOS_POREZA")) Then
            decIznosPoreza = CDec(mRedakRacun("IZNOS_POREZA"))
        End If

        Dim ukupniPorez As New TaxTotal() With {
            .TaxAmount = New Amount With {
                .currencyID = strValutaRacuna,
                .Value = decIznosPoreza
            },
            .TaxSubtotal = New List(Of TaxSubtotal)()
        }

        ' With no tax rows the subtotal list stays empty, and CopyTaxTotalToHrExtension then skips
        ' the HR tax copy.
        If mRedoviPorezi Is Nothing OrElse mRedoviPorezi.Length = 0 Then
            Return ukupniPorez
        End If

        For Each tax As DataRow In mRedoviPorezi

            Dim oporezivPromet As Decimal = 0
            If tax.Table.Columns.Contains("OPOREZIV_PROMET") AndAlso Not IsDBNull(tax("OPOREZIV_PROMET")) Then
                oporezivPromet = CDec(tax("OPOREZIV_PROMET"))
            End If

            Dim porezUkupno As Decimal = 0
            If tax.Table.Columns.Contains("POREZ_UKUPNO") AndAlso Not IsDBNull(tax("POREZ_UKUPNO")) Then
                porezUkupno = CDec(tax("POREZ_UKUPNO"))
            End If

            Dim subtotal As New TaxSubtotal() With {
                .TaxableAmount = New Amount With {
                    .currencyID = strValutaRacuna,
                    .Value = oporezivPromet
                },
                .TaxAmount = New Amount With {
                    .currencyID = strValutaRacuna,
                    .Value = porezUkupno
                },
                .TaxCategory = CreateTaxCategory(tax)
                }

            ukupniPorez.TaxSubtotal.Add(subtotal)
        Next

        Return ukupniPorez
    End Function

    ' Pomoćna funkcija
    Private Function CreateTaxCategory(redPorez As DataRow) As TaxCategory
        Dim taxID = redPorez("CategoryID").ToString
        Dim kategorija As New TaxCategory() With {.TaxScheme = New TaxScheme()}

        kategorija.ID = taxID
        kategorija.Name = redPorez("CategoryName").ToString
        If taxID <> "O" AndAlso redPorez.Table.Columns.Contains("POREZ_STOPA") AndAlso Not IsDBNull(redPorez("POREZ_STOPA")) Then
            kategorija.Percent = CDec(redPorez("POREZ_STOPA"))
        End If
        If redPorez.Table.Columns.Contains("XMLReason") Then
            Dim reasonValue As String = redPorez("XMLReason").ToString
            If reasonValue.Length > 0 Then
                kategorija.TaxExemptionReason = reasonValue
            End If
        End If

        Dim schemeName As String = Nothing
        If redPorez.Table.Columns.Contains("SchemeName") Then
            schemeName = redPorez("SchemeName").ToString
        End If
        If String.IsNullOrWhiteSpace(schemeName) Then
            schemeName = taxID
        End If
        kategorija.TaxScheme.ID = schemeName

        Return kategorija
    End Function


    ''' <summary>
    ''' Every amount comes straight from the header row, and PayableAmount repeats the tax-inclusive
    ''' total. A DBNull in any of these columns makes CDec throw, which the export methods report
    ''' through ErrorMessage.
    ''' </summary>
    Private Function CreateLegalMonetaryTotal() As LegalMonetaryTotal
        Dim LegalMonetaryTotal As New LegalMonetaryTotal()
        Dim globalCurrency As String = mRedakRacun("VALUTA").ToString

        LegalMonetaryTotal.LineExtensionAmount = New Amount With {.currencyID = globalCurrency, .Value = CDec(mRedakRacun("IZNOS_BEZ_POREZA_I_POPUSTA"))}

        LegalMonetaryTotal.AllowanceTotalAmount = New Amount With {.currencyID = globalCurrency, .Value = CDec(mRedakRacun("POPUST"))}
        LegalMonetaryTotal.TaxExclusiveAmount = New Amount With {.currencyID = globalCurrency, .Value = CDec(mRedakRacun("IZNOS_BEZ_POREZA"))}
        LegalMonetaryTotal.TaxInclusiveAmount = New Amount With {.currencyID = globalCurrency, .Value = CDec(mRedakRacun("IZNOS_UKUPNO"))}
        LegalMonetaryTotal.PayableAmount = New Amount With {.currencyID = globalCurrency, .Value = CDec(mRedakRacun("IZNOS_UKUPNO"))}

        Return LegalMonetaryTotal
    End Function

    ' Helper method for formatting dates
    Private Shared Function FormatDate(value As Object) As String
        If value Is Nothing OrElse value Is DBNull.Value Then Return Nothing
        Dim dateValue As Date
        If Date.TryParse(value.ToString(), dateValue) Then
            Return dateValue.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Tries the exact invariant formats first, then a general current-culture parse, which also
    ''' accepts full date-time text. The result is normalized to HH:mm:ss, so "9:05" becomes
    ''' "09:05:00". Empty text, DBNull and unparseable values give Nothing.
    ''' </summary>
    Private Shared Function FormatTime(value As Object) As String
        If value Is Nothing OrElse value Is DBNull.Value Then Return Nothing

        Dim rawTime As String = value.ToString().Trim()
        If rawTime.Length = 0 Then Return Nothing

        Dim timeValue As Date
        Dim formats As String() = {"HH:mm:ss", "H:mm:ss", "HH:mm", "H:mm"}

        If Date.TryParseExact(rawTime, formats, CultureInfo.InvariantCulture, DateTimeStyles.None, timeValue) Then
            Return timeValue.ToString("HH:mm:ss", CultureInfo.InvariantCulture)
        End If

        If Date.TryParse(rawTime, timeValue) Then
            Return timeValue.ToString("HH:mm:ss", CultureInfo.InvariantCulture)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Round-trips the value through FormatTime. Because the parsed text has no date, TryParseExact
    ''' fills in the current date, so only the time part of the result is meaningful.
    ''' </summary>
    Private Shared Function ParseTime(value As Object) As Date?
        Dim formattedTime As String = FormatTime(value)
        If String.IsNullOrEmpty(formattedTime) Then Return Nothing

        Dim timeValue As Date
        If Date.TryParseExact(formattedTime, "HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, timeValue) Then
            Return timeValue
        End If

        Return Nothing
    End Function


    ' Helper method for cloning TaxCategory
    Private Shared Function CloneTaxCategory(source As TaxCategory) As TaxCategory
        If source Is Nothing Then Return Nothing

        Dim clone As New TaxCategory() With {
                .ID = source.ID,
                .Percent = source.Percent,
                .TaxExemptionReason = source.TaxExemptionReason,
                .TaxExemptionReasonCode = source.TaxExemptionReasonCode
        }

        If source.TaxScheme IsNot Nothing Then
            clone.TaxScheme = New TaxScheme() With {
                    .ID = source.TaxScheme.ID
            }
        End If

        Return clone
    End Function
End Class
