Imports System.IO
Imports System.Text
Imports System.Xml.Serialization

''' <summary>The XML namespaces of the UBL 2.1 Invoice and of its Croatian extension.</summary>
Friend NotInheritable Class UblNamespaces
    ''' <summary>
    ''' Each constant is passed to XmlRoot or XmlElement below, so changing one moves every element
    ''' that uses it into another namespace.
    ''' </summary>
    Public Const Invoice As String = "urn:oasis:names:specification:ubl:schema:xsd:Invoice-2"
    Public Const Cac As String = "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2"
    Public Const Cbc As String = "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"
    Public Const Ext As String = "urn:oasis:names:specification:ubl:schema:xsd:CommonExtensionComponents-2"
    Public Const Sig As String = "urn:oasis:names:specification:ubl:schema:xsd:CommonSignatureComponents-2"
    ''' <summary>
    ''' Used only by the HRFISK20Data branch of ExtensionContent and the types beneath it.
    ''' </summary>
    Public Const HrExtAc As String = "urn:mfin.gov.hr:schema:xsd:HRExtensionAggregateComponents-1"
End Class

''' <summary>
''' The UBL 2.1 Invoice document that Exporter builds and XmlSerializer writes: the root in the
''' Invoice-2 namespace, basic values in cbc, aggregates in cac, the extensions in ext and the
''' Croatian extension (HRFISK20Data) in hrextac. Members follow the schema's element order.
''' </summary>
<XmlRoot("Invoice", Namespace:=UblNamespaces.Invoice)>
Public Class EURacun
    ''' <summary>
    ''' XmlSerializer skips reference-typed properties that are Nothing, so any optional aggregate
    ''' left unset writes no element at all.
    ''' </summary>
    <XmlElement(Namespace:=UblNamespaces.Ext)> Public Property UBLExtensions As UBLExtensions
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property ProfileID As String
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property ID As String
    ''' <summary>
    ''' As a Boolean with no Specified companion it is always written, as true or false.
    ''' </summary>
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property CopyIndicator As Boolean
    ''' <summary>
    ''' DataType date writes only the calendar part, so any time of day held in IssueDate is
    ''' dropped.
    ''' </summary>
    <XmlElement(Namespace:=UblNamespaces.Cbc, DataType:="date")> Public Property IssueDate As Date
    ''' <summary>
    ''' These two nullable values carry no XML of their own; IssueTimeText and DueDateText serialize
    ''' them.
    ''' </summary>
    <XmlIgnore> Public Property IssueTime As Date?
    <XmlIgnore> Public Property DueDate As Date?
    ' xs:time and xs:date are written as text, without a zone or fraction, and left out when empty.
    <XmlElement("IssueTime", Namespace:=UblNamespaces.Cbc)> Public Property IssueTimeText As String
        Get
            ' The HH format is 24-hour, so 2 p.m. gives 14:00:00; InvariantCulture keeps the
            ' separators as colons whatever the machine's culture.
            Return If(IssueTime.HasValue, IssueTime.Value.ToString("HH:mm:ss", Globalization.CultureInfo.InvariantCulture), Nothing)
        End Get
        Set(value As String)
            ' Date.Parse of a bare time such as 14:05:09 fills in the current date, which the
            ' getter ignores on the way back out.
            IssueTime = If(value Is Nothing, New Date?(), Date.Parse(value, Globalization.CultureInfo.InvariantCulture))
        End Set
    End Property
    <XmlElement("DueDate", Namespace:=UblNamespaces.Cbc)> Public Property DueDateText As String
        Get
            ' yyyy-MM-dd gives a zero-padded calendar date; the time part of DueDate is not
            ' written.
            Return If(DueDate.HasValue, DueDate.Value.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture), Nothing)
        End Get
        Set(value As String)
            ' An empty DueDate element arrives as an empty string, not Nothing, and Date.Parse
            ' throws FormatException on it.
            DueDate = If(value Is Nothing, New Date?(), Date.Parse(value, Globalization.CultureInfo.InvariantCulture))
        End Set
    End Property
    ''' <summary>
    ''' Text values such as InvoiceTypeCode and DocumentCurrencyCode are written verbatim; no code
    ''' list is checked here.
    ''' </summary>
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property InvoiceTypeCode As String
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property DocumentCurrencyCode As String
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property BuyerReference As String
    <XmlElement(Namespace:=UblNamespaces.Cac)> Public Property OrderReference As OrderReference
    <XmlElement(Namespace:=UblNamespaces.Cac)> Public Property DespatchDocumentReference As DespatchDocumentReference
    <XmlElement(Namespace:=UblNamespaces.Cac)> Public Property ReceiptDocumentReference As ReceiptDocumentReference
    <XmlElement(Namespace:=UblNamespaces.Cac)> Public Property OriginatorDocumentReference As OriginatorDocumentReference
    <XmlElement(Namespace:=UblNamespaces.Cac)> Public Property ContractDocumentReference As ContractDocumentReference
    ''' <summary>
    ''' A list property with XmlElement writes one sibling AdditionalDocumentReference per item,
    ''' with no wrapping element; Nothing or an empty list writes none.
    ''' </summary>
    <XmlElement(Namespace:=UblNamespaces.Cac)> Public Property AdditionalDocumentReference As List(Of AdditionalDocumentReference)
    <XmlElement(Namespace:=UblNamespaces.Cac)> Public Property ProjectReference As ProjectReference
    <XmlElement(Namespace:=UblNamespaces.Cac)> Public Property AccountingSupplierParty As AccountingSupplierParty
    <XmlElement(Namespace:=UblNamespaces.Cac)> Public Property AccountingCustomerParty As AccountingCustomerParty
    <XmlElement(Namespace:=UblNamespaces.Cac)> Public Property Delivery As Delivery
    <XmlElement(Namespace:=UblNamespaces.Cac)> Public Property PaymentMeans As PaymentMeans
    <XmlElement(Namespace:=UblNamespaces.Cac)> Public Property PaymentTerms As PaymentTerms
    ''' <summary>
    ''' Document-level allowances and charges follow the same list rule, one cac:AllowanceCharge per
    ''' entry.
    ''' </summary>
    <XmlElement(Namespace:=UblNamespaces.Cac)> Public Property AllowanceCharge As List(Of AllowanceCharge)
    <XmlElement(Namespace:=UblNamespaces.Cac)> Public Property TaxTotal As TaxTotal
    <XmlElement(Namespace:=UblNamespaces.Cac)> Public Property LegalMonetaryTotal As LegalMonetaryTotal
    ''' <summary>
    ''' Each line becomes its own cac:InvoiceLine element, after all the totals.
    ''' </summary>
    <XmlElement(Namespace:=UblNamespaces.Cac)> Public Property InvoiceLine As List(Of InvoiceLine)
End Class

#Region "Vrijednosti s atributima"
''' <summary>An amount with its currency (cbc AmountType).</summary>
Public Class Amount
    ''' <summary>
    ''' With currencyID Nothing the attribute is left out; the value itself is always written.
    ''' </summary>
    <XmlAttribute("currencyID")> Public Property currencyID As String
    ''' <summary>
    ''' Decimals are written in invariant form keeping their scale, so 32.5D gives 32.5 and 130.00D
    ''' gives 130.00.
    ''' </summary>
    <XmlText> Public Property Value As Decimal
End Class

''' <summary>A quantity with its unit (cbc QuantityType), also used for the price's BaseQuantity.</summary>
Public Class InvoicedQuantity
    ''' <summary>
    ''' The same type serves line quantities and Price.BaseQuantity; the element name comes from the
    ''' property that holds it.
    ''' </summary>
    <XmlAttribute("unitCode")> Public Property UnitCode As String
    <XmlText> Public Property Value As Decimal
End Class

''' <summary>An identifier with its scheme (cbc IdentifierType).</summary>
Public Class EndpointID
    ''' <summary>
    ''' SchemeID is left out when Nothing, leaving a bare identifier.
    ''' </summary>
    <XmlAttribute("schemeID")> Public Property SchemeID As String
    <XmlText> Public Property Value As String
End Class

Public Class ItemClassificationCode
    ''' <summary>
    ''' listID names the code list the classification value belongs to.
    ''' </summary>
    <XmlAttribute("listID")> Public Property ListID As String
    <XmlText> Public Property Value As String
End Class

''' <summary>
''' UBL types this content as base64Binary, and Value is written verbatim, so the caller supplies
''' text already encoded.
''' </summary>
Public Class EmbeddedDocumentBinaryObject
    <XmlAttribute("mimeCode")> Public Property MimeCode As String
    <XmlAttribute("filename")> Public Property Filename As String
    <XmlText> Public Property Value As String
End Class
#End Region

#Region "Reference na dokumente"
''' <summary>
''' Each reference type below wraps just a cbc:ID, giving each reference its own element name.
''' </summary>
Public Class OrderReference
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property ID As String
End Class

Public Class DespatchDocumentReference
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property ID As String
End Class

Public Class ReceiptDocumentReference
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property ID As String
End Class

Public Class OriginatorDocumentReference
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property ID As String
End Class

Public Class ContractDocumentReference
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property ID As String
End Class

Public Class ProjectReference
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property ID As String
End Class

Public Class AdditionalDocumentReference
    ''' <summary>
    ''' Pairs the reference's ID with the embedded file in its Attachment.
    ''' </summary>
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property ID As String
    <XmlElement(Namespace:=UblNamespaces.Cac)> Public Property Attachment As Attachment
End Class

Public Class Attachment
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property EmbeddedDocumentBinaryObject As EmbeddedDocumentBinaryObject
End Class
#End Region

#Region "Stranke"
Public Class AccountingSupplierParty
    ''' <summary>
    ''' Party is created with the object, so a supplier party always writes a cac:Party element even
    ''' when none of its members are set; SellerContact is written only when assigned.
    ''' </summary>
    <XmlElement(Namespace:=UblNamespaces.Cac)> Public Property Party As New Party
    <XmlElement(Namespace:=UblNamespaces.Cac)> Public Property SellerContact As SellerContact
End Class

Public Class AccountingCustomerParty
    ''' <summary>
    ''' Also created with the object, so cac:Party is always present here.
    ''' </summary>
    <XmlElement(Namespace:=UblNamespaces.Cac)> Public Property Party As New Party
End Class

Public Class Party
    ''' <summary>
    ''' Party members are all optional references, each written only when set.
    ''' </summary>
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property EndpointID As EndpointID
    <XmlElement(Namespace:=UblNamespaces.Cac)> Public Property PartyIdentification As PartyIdentification
    <XmlElement(Namespace:=UblNamespaces.Cac)> Public Property PartyName As PartyName
    <XmlElement(Namespace:=UblNamespaces.Cac)> Public Property PostalAddress As PostalAddress
    <XmlElement(Namespace:=UblNamespaces.Cac)> Public Property PartyTaxScheme As PartyTaxScheme
    <XmlElement(Namespace:=UblNamespaces.Cac)> Public Property PartyLegalEntity As PartyLegalEntity
    <XmlElement(Namespace:=UblNamespaces.Cac)> Public Property Contact As Contact
End Class

''' <summary>
''' The serializer still writes the enclosing cac:PartyIdentification element and calls WriteXml
''' only for its content.
''' </summary>
Public Class PartyIdentification
    Implements IXmlSerializable

    Public Property ID As String
    Public Property SchemeID As String

    ' cbc:ID is a string everywhere else in the document; here it carries the scheme as its
    ' attribute, so this element is written by hand.
    Public Sub WriteXml(writer As Xml.XmlWriter) Implements IXmlSerializable.WriteXml
        ' With ID Nothing the enclosing element is written empty, with no cbc:ID inside.
        If ID Is Nothing Then Return
        writer.WriteStartElement("ID", UblNamespaces.Cbc)
        If SchemeID IsNot Nothing Then writer.WriteAttributeString("schemeID", SchemeID)
        writer.WriteString(ID)
        writer.WriteEndElement()
    End Sub

    Public Sub ReadXml(reader As Xml.XmlReader) Implements IXmlSerializable.ReadXml
        ' ReadStartElement consumes the enclosing element; when the next element is not cbc:ID
        ' nothing is read into the properties.
        reader.ReadStartElement()
        If reader.IsStartElement("ID", UblNamespaces.Cbc) Then
            SchemeID = reader.GetAttribute("schemeID")
            ID = reader.ReadElementContentAsString()
        End If
        reader.ReadEndElement()
    End Sub

    ''' <summary>
    ''' Returning Nothing is the value IXmlSerializable expects from GetSchema.
    ''' </summary>
    Public Function GetSchema() As Xml.Schema.XmlSchema Implements IXmlSerializable.GetSchema
        Return Nothing
    End Function
End Class

Public Class PartyName
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property Name As String
End Class

Public Class PostalAddress
    ''' <summary>
    ''' Address parts are plain text; any of them left Nothing is omitted.
    ''' </summary>
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property StreetName As String
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property BuildingNumber As String
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property CityName As String
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property PostalZone As String
    <XmlElement(Namespace:=UblNamespaces.Cac)> Public Property AddressLine As AddressLine
    <XmlElement(Namespace:=UblNamespaces.Cac)> Public Property Country As Country
End Class

Public Class AddressLine
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property Line As String
End Class

Public Class Country
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property IdentificationCode As String
End Class

Public Class PartyTaxScheme
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property CompanyID As String
    <XmlElement(Namespace:=UblNamespaces.Cac)> Public Property TaxScheme As TaxScheme
End Class

Public Class PartyLegalEntity
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property RegistrationName As String
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property CompanyLegalForm As String
End Class

Public Class Contact
    ''' <summary>
    ''' Contact name and e-mail are each left out when Nothing.
    ''' </summary>
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property Name As String
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property ElectronicMail As String
End Class

Public Class SellerContact
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property ID As String
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property Name As String
End Class
#End Region

#Region "Isporuka i plaćanje"
Public Class Delivery
    ''' <summary>
    ''' Unlike IssueDate these are plain strings, so the caller provides already-formatted date and
    ''' time text.
    ''' </summary>
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property ActualDeliveryDate As String
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property ActualDeliveryTime As String
    <XmlElement(Namespace:=UblNamespaces.Cac)> Public Property DeliveryLocation As DeliveryLocation
    <XmlElement(Namespace:=UblNamespaces.Cac)> Public Property DeliveryParty As DeliveryParty
End Class

''' <summary>
''' DeliveryLocation and DeliveryParty each wrap one value, an ID and a PartyName.
''' </summary>
Public Class DeliveryLocation
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property ID As String
End Class

Public Class DeliveryParty
    <XmlElement(Namespace:=UblNamespaces.Cac)> Public Property PartyName As PartyName
End Class

Public Class PaymentMeans
    ''' <summary>
    ''' The means code and the payment reference are written as given; PayeeFinancialAccount holds
    ''' the account in its cbc:ID.
    ''' </summary>
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property PaymentMeansCode As String
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property InstructionNote As String
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property PaymentID As String
    <XmlElement(Namespace:=UblNamespaces.Cac)> Public Property PayeeFinancialAccount As PayeeFinancialAccount
End Class

Public Class PayeeFinancialAccount
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property ID As String
End Class

Public Class PaymentTerms
    ''' <summary>
    ''' Payment terms are a single free-text note.
    ''' </summary>
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property Note As String
End Class

Public Class AllowanceCharge
    ''' <summary>
    ''' ChargeIndicator is a String, so the caller writes the true or false text itself.
    ''' </summary>
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property ChargeIndicator As String
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property AllowanceChargeReason As String
    ''' <summary>
    ''' Amount and BaseAmount each carry their own currencyID.
    ''' </summary>
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property Amount As Amount
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property BaseAmount As Amount
    <XmlElement(Namespace:=UblNamespaces.Cac)> Public Property TaxCategory As TaxCategory
End Class
#End Region

#Region "Porez i iznosi"
Public Class TaxCategory
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property ID As String
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property Name As String
    ''' <summary>
    ''' Nothing here means the category has no rate; the value reaches XML only through
    ''' PercentValue.
    ''' </summary>
    <XmlIgnore> Public Property Percent As Decimal?
    ' A category without a rate ("O") writes no cbc:Percent.
    <XmlElement("Percent", Namespace:=UblNamespaces.Cbc)> Public Property PercentValue As Decimal
        Get
            ' XmlSerializer pairs PercentValue with PercentValueSpecified; when Percent is Nothing
            ' it skips the element although this getter would return 0, and a rate of 25 is
            ' written as 25.
            Return Percent.GetValueOrDefault()
        End Get
        Set(value As Decimal)
            ' Deserializing a cbc:Percent lands here, so reading the element gives Percent a
            ' value.
            Percent = value
        End Set
    End Property
    ''' <summary>
    ''' XmlIgnore keeps the flag out of the XML; being read-only, it follows Percent instead of
    ''' being set by the serializer.
    ''' </summary>
    <XmlIgnore> Public ReadOnly Property PercentValueSpecified As Boolean
        Get
            Return Percent.HasValue
        End Get
    End Property
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property TaxExemptionReasonCode As String
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property TaxExemptionReason As String
    <XmlElement(Namespace:=UblNamespaces.Cac)> Public Property TaxScheme As TaxScheme
End Class

Public Class TaxScheme
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property ID As String
End Class

''' <summary>
''' The same type serves the document and InvoiceLine.TaxTotal; entries in TaxSubtotal become
''' sibling cac:TaxSubtotal elements.
''' </summary>
Public Class TaxTotal
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property TaxAmount As Amount
    <XmlElement(Namespace:=UblNamespaces.Cac)> Public Property TaxSubtotal As List(Of TaxSubtotal)
End Class

Public Class TaxSubtotal
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property TaxableAmount As Amount
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property TaxAmount As Amount
    <XmlElement(Namespace:=UblNamespaces.Cac)> Public Property TaxCategory As TaxCategory
End Class

Public Class LegalMonetaryTotal
    ''' <summary>
    ''' All five totals use Amount, so each may carry its own currencyID.
    ''' </summary>
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property LineExtensionAmount As Amount
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property TaxExclusiveAmount As Amount
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property TaxInclusiveAmount As Amount
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property AllowanceTotalAmount As Amount
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property PayableAmount As Amount
End Class
#End Region

#Region "Stavke"
Public Class InvoiceLine
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property ID As String
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property InvoicedQuantity As InvoicedQuantity
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property LineExtensionAmount As Amount
    ''' <summary>
    ''' A line has at most one AllowanceCharge, unlike the document's list.
    ''' </summary>
    <XmlElement(Namespace:=UblNamespaces.Cac)> Public Property AllowanceCharge As AllowanceCharge
    <XmlElement(Namespace:=UblNamespaces.Cac)> Public Property TaxTotal As TaxTotal
    <XmlElement(Namespace:=UblNamespaces.Cac)> Public Property Item As Item
    <XmlElement(Namespace:=UblNamespaces.Cac)> Public Property Price As Price
End Class

Public Class Item
    ''' <summary>
    ''' Name is the line's item description as plain text.
    ''' </summary>
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property Name As String
    <XmlElement(Namespace:=UblNamespaces.Cac)> Public Property CommodityClassification As CommodityClassification
    ''' <summary>
    ''' ClassifiedTaxCategory reuses TaxCategory, so the same rule leaves out cbc:Percent when
    ''' Percent is Nothing.
    ''' </summary>
    <XmlElement(Namespace:=UblNamespaces.Cac)> Public Property ClassifiedTaxCategory As TaxCategory
End Class

Public Class CommodityClassification
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property ItemClassificationCode As ItemClassificationCode
End Class

Public Class Price
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property PriceAmount As Amount
    ''' <summary>
    ''' Written as cbc:BaseQuantity with the unitCode attribute of InvoicedQuantity.
    ''' </summary>
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property BaseQuantity As InvoicedQuantity
End Class
#End Region

#Region "Ekstenzije (ext, sig, hrextac)"
Public Class UBLExtensions
    ''' <summary>
    ''' Each extension becomes its own ext:UBLExtension, in list order.
    ''' </summary>
    <XmlElement(Namespace:=UblNamespaces.Ext)> Public Property UBLExtension As List(Of UBLExtension)
End Class

Public Class UBLExtension
    ''' <summary>
    ''' ExtensionContent is created with each extension, so every ext:UBLExtension writes an
    ''' ext:ExtensionContent.
    ''' </summary>
    <XmlElement(Namespace:=UblNamespaces.Ext)> Public Property ExtensionContent As New ExtensionContent
End Class

Public Class ExtensionContent
    ''' <summary>
    ''' Either child may be left Nothing; both are written when both are set, signatures first.
    ''' </summary>
    <XmlElement(Namespace:=UblNamespaces.Sig)> Public Property UBLDocumentSignatures As UBLDocumentSignatures
    <XmlElement(Namespace:=UblNamespaces.HrExtAc)> Public Property HRFISK20Data As HRFISK20DataType
End Class

''' <summary>The place of the document's signature; it is written empty, before signing.</summary>
Public Class UBLDocumentSignatures
End Class

Public Class HRFISK20DataType
    ''' <summary>
    ''' The flag goes out as whatever text is assigned.
    ''' </summary>
    <XmlElement(Namespace:=UblNamespaces.HrExtAc)> Public Property HRObracunPDVPoNaplati As String
    <XmlElement(Namespace:=UblNamespaces.HrExtAc)> Public Property HRTaxTotal As HRTaxTotalType
End Class

Public Class HRTaxTotalType
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property TaxAmount As Amount
    ''' <summary>
    ''' An array property with XmlElement writes each entry as a sibling hrextac:HRTaxSubtotal with
    ''' no wrapper.
    ''' </summary>
    <XmlElement(Namespace:=UblNamespaces.HrExtAc)> Public Property HRTaxSubtotal As HRTaxSubtotalType()
End Class

Public Class HRTaxSubtotalType
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property TaxableAmount As Amount
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property TaxAmount As Amount
    <XmlElement(Namespace:=UblNamespaces.HrExtAc)> Public Property HRTaxCategory As HRTaxCategoryType
End Class

Public Class HRTaxCategoryType
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property ID As String
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property Name As String
    ''' <summary>
    ''' A plain Decimal with no Specified companion, so unlike TaxCategory the Percent is always
    ''' written, as 0 when there is no rate.
    ''' </summary>
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property Percent As Decimal
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property TaxExemptionReasonCode As String
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property TaxExemptionReason As String
    <XmlElement(Namespace:=UblNamespaces.HrExtAc)> Public Property HRTaxScheme As HRTaxSchemeType
End Class

Public Class HRTaxSchemeType
    <XmlElement(Namespace:=UblNamespaces.Cbc)> Public Property ID As String
End Class
#End Region

''' <summary>
''' The envelope of outgoing invoices for the moj-eRačun platform, written by
''' SerializeMojERacunToXml as the alternative to a single Invoice document.
''' </summary>
Public Class OutgoingInvoicesData
    ''' <summary>
    ''' Each EURacun becomes a sibling Invoice element in the Invoice-2 namespace directly under the
    ''' envelope; the envelope's own root name comes from the class unless the serializer is given
    ''' another.
    ''' </summary>
    <XmlElement("Invoice", Namespace:=UblNamespaces.Invoice)> Public Property Invoices As New List(Of EURacun)
End Class

''' <summary>A StringWriter whose Encoding is UTF-8, so the XML declaration names utf-8.</summary>
Public Class Utf8StringWriter
    Inherits StringWriter

    Public Overrides ReadOnly Property Encoding As Encoding
        Get
            ' False asks for no byte-order mark; a new encoding object is returned on each call.
            Return New UTF8Encoding(False)
        End Get
    End Property
End Class
