' Maps the ISO 20022 camt.053.001.02 bank-to-customer statement message onto classes for
' XmlSerializer. Document is the root element and holds a BankToCustomerStatementV02, which holds
' a GroupHeader42 and an array of AccountStatement2 written as repeated Stmt elements.
' GroupHeader42 names its recipient through PartyIdentification32, whose address is a
' PostalAddress6. ReturnReasonInformation10 combines a BankTransactionCodeStructure4, a
' PartyIdentification32 and a ReturnReason5Choice. Every type carries the camt.053.001.02
' namespace, so XML elements are mapped onto these classes only when they use that namespace.
Imports System.Xml.Serialization

''' <remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),
 System.SerializableAttribute(),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:iso:std:iso:20022:tech:xsd:camt.053.001.02"),
 System.Xml.Serialization.XmlRootAttribute([Namespace]:="urn:iso:std:iso:20022:tech:xsd:camt.053.001.02", IsNullable:=false)>
Partial Public Class Document
    Inherits Object

    ''' <summary>
    ''' Sole child of the root element. XmlSerializer omits a property whose reference is null when
    ''' writing, and leaves it null when reading if the element is absent; this holds for every
    ''' class-typed and string property below.
    ''' </summary>
    Private bkToCstmrStmtField As BankToCustomerStatementV02

    ''' <remarks/>
    Public Property BkToCstmrStmt() As BankToCustomerStatementV02
        Get
            ' DebuggerStepThrough on each class makes the debugger step over these accessors
            ' rather than into them.
            Return Me.bkToCstmrStmtField
        End Get
        Set(ByVal value As BankToCustomerStatementV02)
            Me.bkToCstmrStmtField = value
        End Set
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),
 System.SerializableAttribute(),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")>
Partial Public Class BankToCustomerStatementV02
    Inherits Object

    ''' <summary>
    ''' XmlSerializer writes elements in property declaration order, so GrpHdr is written before the
    ''' Stmt elements; reordering the properties changes the element order in the output.
    ''' </summary>
    Private grpHdrField As GroupHeader42

    ''' <summary>
    ''' With XmlElement("Stmt") on its property, each item is written as its own Stmt element
    ''' directly under BkToCstmrStmt, with no wrapping element. A null or empty array writes none,
    ''' and reading collects every Stmt, in document order, into this array.
    ''' </summary>
    Private stmtField() As AccountStatement2

    '''<remarks/>
    Public Property GrpHdr() As GroupHeader42
        Get
            Return Me.grpHdrField
        End Get
        Set(ByVal value As GroupHeader42)
            Me.grpHdrField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("Stmt")>
    Public Property Stmt() As AccountStatement2()
        Get
            ' Returns the stored array itself, so changing its items changes this object's data.
            Return Me.stmtField
        End Get
        Set(ByVal value As AccountStatement2())
            Me.stmtField = value
        End Set
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),
 System.SerializableAttribute(),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")>
Partial Public Class GroupHeader42
    Inherits Object

    Private msgIdField As String

    ''' <summary>
    ''' Date is a value type with no Specified companion, so CreDtTm is always written; an unset
    ''' header writes Date's default value instead of leaving the element out.
    ''' </summary>
    Private creDtTmField As Date

    ''' <summary>
    ''' The same PartyIdentification32 type is used by ReturnReasonInformation10.Orgtr, so a change
    ''' to that class affects both places.
    ''' </summary>
    Private msgRcptField As PartyIdentification32

    Private msgPgntnField As Pagination

    Private addtlInfField As String

    '''<remarks/>
    Public Property MsgId() As String
        Get
            Return Me.msgIdField
        End Get
        Set(ByVal value As String)
            Me.msgIdField = value
        End Set
    End Property

    '''<remarks/>
    Public Property CreDtTm() As Date
        Get
            Return Me.creDtTmField
        End Get
        Set(ByVal value As Date)
            Me.creDtTmField = value
        End Set
    End Property

    '''<remarks/>
    Public Property MsgRcpt() As PartyIdentification32
        Get
            Return Me.msgRcptField
        End Get
        Set(ByVal value As PartyIdentification32)
            Me.msgRcptField = value
        End Set
    End Property

    '''<remarks/>
    Public Property MsgPgntn() As Pagination
        Get
            Return Me.msgPgntnField
        End Get
        Set(ByVal value As Pagination)
            Me.msgPgntnField = value
        End Set
    End Property

    '''<remarks/>
    Public Property AddtlInf() As String
        Get
            Return Me.addtlInfField
        End Get
        Set(ByVal value As String)
            Me.addtlInfField = value
        End Set
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),
 System.SerializableAttribute(),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")>
Partial Public Class PartyIdentification32
    Inherits Object

    ''' <summary>
    ''' Partial lets further members be added to this or any class here in another declaration of
    ''' the same class in the same assembly and namespace.
    ''' </summary>
    Private nmField As String

    Private pstlAdrField As PostalAddress6

    Private idField As Party6Choice

    ''' <summary>
    ''' Stored and written exactly as given; no class here checks the length or format of a string
    ''' value.
    ''' </summary>
    Private ctryOfResField As String

    Private ctctDtlsField As ContactDetails2

    '''<remarks/>
    Public Property Nm() As String
        Get
            Return Me.nmField
        End Get
        Set(ByVal value As String)
            Me.nmField = value
        End Set
    End Property

    '''<remarks/>
    Public Property PstlAdr() As PostalAddress6
        Get
            Return Me.pstlAdrField
        End Get
        Set(ByVal value As PostalAddress6)
            Me.pstlAdrField = value
        End Set
    End Property

    '''<remarks/>
    Public Property Id() As Party6Choice
        Get
            Return Me.idField
        End Get
        Set(ByVal value As Party6Choice)
            Me.idField = value
        End Set
    End Property

    '''<remarks/>
    Public Property CtryOfRes() As String
        Get
            Return Me.ctryOfResField
        End Get
        Set(ByVal value As String)
            Me.ctryOfResField = value
        End Set
    End Property

    '''<remarks/>
    Public Property CtctDtls() As ContactDetails2
        Get
            Return Me.ctctDtlsField
        End Get
        Set(ByVal value As ContactDetails2)
            Me.ctctDtlsField = value
        End Set
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),
 System.SerializableAttribute(),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")>
Partial Public Class PostalAddress6
    Inherits Object

    ''' <summary>
    ''' An enum field defaults to the enum's first member, so the value alone cannot tell an absent
    ''' element from that member; adrTpFieldSpecified carries that distinction.
    ''' </summary>
    Private adrTpField As AddressType2Code

    Private adrTpFieldSpecified As Boolean

    Private deptField As String

    Private subDeptField As String

    Private strtNmField As String

    Private bldgNbField As String

    Private pstCdField As String

    Private twnNmField As String

    Private ctrySubDvsnField As String

    Private ctryField As String

    ''' <summary>
    ''' Repeated AdrLine elements map to this array in the same way as Stmt, keeping their document
    ''' order.
    ''' </summary>
    Private adrLineField() As String

    '''<remarks/>
    Public Property AdrTp() As AddressType2Code
        Get
            Return Me.adrTpField
        End Get
        Set(ByVal value As AddressType2Code)
            Me.adrTpField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>
    Public Property AdrTpSpecified() As Boolean
        Get
            ' XmlSerializer writes AdrTp only when this is True, and sets it to True when it reads
            ' an AdrTp element. XmlIgnore keeps the flag itself out of the XML. Code that sets
            ' AdrTp must also set AdrTpSpecified, or the value is left out of the output.
            Return Me.adrTpFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.adrTpFieldSpecified = value
        End Set
    End Property

    '''<remarks/>
    Public Property Dept() As String
        Get
            Return Me.deptField
        End Get
        Set(ByVal value As String)
            Me.deptField = value
        End Set
    End Property

    '''<remarks/>
    Public Property SubDept() As String
        Get
            Return Me.subDeptField
        End Get
        Set(ByVal value As String)
            Me.subDeptField = value
        End Set
    End Property

    '''<remarks/>
    Public Property StrtNm() As String
        Get
            Return Me.strtNmField
        End Get
        Set(ByVal value As String)
            Me.strtNmField = value
        End Set
    End Property

    '''<remarks/>
    Public Property BldgNb() As String
        Get
            Return Me.bldgNbField
        End Get
        Set(ByVal value As String)
            Me.bldgNbField = value
        End Set
    End Property

    '''<remarks/>
    Public Property PstCd() As String
        Get
            Return Me.pstCdField
        End Get
        Set(ByVal value As String)
            Me.pstCdField = value
        End Set
    End Property

    '''<remarks/>
    Public Property TwnNm() As String
        Get
            Return Me.twnNmField
        End Get
        Set(ByVal value As String)
            Me.twnNmField = value
        End Set
    End Property

    '''<remarks/>
    Public Property CtrySubDvsn() As String
        Get
            Return Me.ctrySubDvsnField
        End Get
        Set(ByVal value As String)
            Me.ctrySubDvsnField = value
        End Set
    End Property

    '''<remarks/>
    Public Property Ctry() As String
        Get
            Return Me.ctryField
        End Get
        Set(ByVal value As String)
            Me.ctryField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("AdrLine")>
    Public Property AdrLine() As String()
        Get
            Return Me.adrLineField
        End Get
        Set(ByVal value As String())
            Me.adrLineField = value
        End Set
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),
 System.SerializableAttribute(),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")>
Partial Public Class CorporateAction1
    Inherits Object

    ''' <summary>
    ''' Three optional strings; each null one is left out of the output.
    ''' </summary>
    Private cdField As String

    Private nbField As String

    Private prtryField As String

    '''<remarks/>
    Public Property Cd() As String
        Get
            Return Me.cdField
        End Get
        Set(ByVal value As String)
            Me.cdField = value
        End Set
    End Property

    '''<remarks/>
    Public Property Nb() As String
        Get
            Return Me.nbField
        End Get
        Set(ByVal value As String)
            Me.nbField = value
        End Set
    End Property

    '''<remarks/>
    Public Property Prtry() As String
        Get
            Return Me.prtryField
        End Get
        Set(ByVal value As String)
            Me.prtryField = value
        End Set
    End Property
End Class


'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),
 System.SerializableAttribute(),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")>
Partial Public Class ReturnReason5Choice
    Inherits Object

    ''' <summary>
    ''' Holds the text of whichever element was present, Cd or Prtry. Both map to String, so the
    ''' value's type cannot decide the tag.
    ''' </summary>
    Private itemField As String

    ''' <summary>
    ''' XmlChoiceIdentifier on Item names ItemElementName as the selector. When writing, its value
    ''' decides whether Item is emitted as Cd or Prtry; when reading, the serializer sets it to the
    ''' tag it found. Set it together with Item when building an object.
    ''' </summary>
    Private itemElementNameField As ItemChoiceType12

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("Cd", GetType(String)),
     System.Xml.Serialization.XmlElementAttribute("Prtry", GetType(String)),
     System.Xml.Serialization.XmlChoiceIdentifierAttribute("ItemElementName")>
    Public Property Item() As String
        Get
            Return Me.itemField
        End Get
        Set(ByVal value As String)
            Me.itemField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>
    Public Property ItemElementName() As ItemChoiceType12
        Get
            Return Me.itemElementNameField
        End Get
        Set(ByVal value As ItemChoiceType12)
            Me.itemElementNameField = value
        End Set
    End Property
End Class



'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),
 System.SerializableAttribute(),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")>
Partial Public Class ReturnReasonInformation10
    Inherits Object

    Private orgnlBkTxCdField As BankTransactionCodeStructure4

    Private orgtrField As PartyIdentification32

    ''' <summary>
    ''' The return reason as a Cd-or-Prtry choice, handled as described in ReturnReason5Choice.
    ''' </summary>
    Private rsnField As ReturnReason5Choice

    ''' <summary>
    ''' Repeated AddtlInf elements; a null or empty array writes none, and reading keeps their
    ''' document order.
    ''' </summary>
    Private addtlInfField() As String

    '''<remarks/>
    Public Property OrgnlBkTxCd() As BankTransactionCodeStructure4
        Get
            ' Each accessor here only stores or returns the field, so null values are accepted and
            ' simply left out when the object is written.
            Return Me.orgnlBkTxCdField
        End Get
        Set(ByVal value As BankTransactionCodeStructure4)
            Me.orgnlBkTxCdField = value
        End Set
    End Property

    '''<remarks/>
    Public Property Orgtr() As PartyIdentification32
        Get
            Return Me.orgtrField
        End Get
        Set(ByVal value As PartyIdentification32)
            Me.orgtrField = value
        End Set
    End Property

    '''<remarks/>
    Public Property Rsn() As ReturnReason5Choice
        Get
            Return Me.rsnField
        End Get
        Set(ByVal value As ReturnReason5Choice)
            Me.rsnField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("AddtlInf")>
    Public Property AddtlInf() As String()
        Get
            Return Me.addtlInfField
        End Get
        Set(ByVal value As String())
            Me.addtlInfField = value
        End Set
    End Property
End Class




'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),
 System.SerializableAttribute(),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")>
Partial Public Class BankTransactionCodeStructure4
    Inherits Object

    ''' <summary>
    ''' Domn and Prtry are separate optional children. This class does not require either of them,
    ''' so the serializer writes whichever is non-null and leaves out the other.
    ''' </summary>
    Private domnField As BankTransactionCodeStructure5

    Private prtryField As ProprietaryBankTransactionCodeStructure1

    '''<remarks/>
    Public Property Domn() As BankTransactionCodeStructure5
        Get
            Return Me.domnField
        End Get
        Set(ByVal value As BankTransactionCodeStructure5)
            Me.domnField = value
        End Set
    End Property

    '''<remarks/>
    Public Property Prtry() As ProprietaryBankTransactionCodeStructure1
        Get
            Return Me.prtryField
        End Get
        Set(ByVal value As ProprietaryBankTransactionCodeStructure1)
            Me.prtryField = value
        End Set
    End Property
End Class
