' Declares the code lists of the ISO 20022 camt.053.001.02 schema as enums that XmlSerializer,
' imported here, reads and writes by member name. Each enum carries the schema namespace in its
' XmlType attribute, so a value is written as the bare member name, as element or attribute text,
' in that namespace. The ItemChoiceType enums are marked IncludeInSchema false and list element
' names rather than code values, which is the shape XmlSerializer expects for choice identifiers.
' None of the enums hold state or call anything; they only fix the allowed text of each field.
Imports System.Xml.Serialization

''' <summary>
''' During deserialization XmlSerializer maps text to a member by exact, case-sensitive name, and
''' text that matches no member, such as a lower-case code, raises an InvalidOperationException
''' instead of yielding a default.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")>  _
Public Enum BalanceType12Code
    
    ''' <summary>
    ''' Members carry no explicit values, so they number from 0 in declaration order: XPCD is 0,
    ''' OPAV 1 and INFO 9. A field of this type that is never assigned therefore holds XPCD, and
    ''' reordering members changes any integer value kept outside XML, though not the XML text.
    ''' </summary>
    XPCD
    
    OPAV
    
    ITAV
    
    CLAV
    
    FWAV
    
    CLBD
    
    ITBD
    
    OPBD
    
    PRCD
    
    INFO
End Enum

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")>  _
Public Enum CashAccountType4Code
    
    CASH
    
    ''' <summary>
    ''' Brackets escape the VB keyword Char, so the member name, and with it the serialized text,
    ''' stays CHAR.
    ''' </summary>
    [CHAR]
    
    COMM
    
    TAXE
    
    CISH
    
    TRAS
    
    SACC
    
    CACC
    
    SVGS
    
    ONDP
    
    MGLD
    
    NREX
    
    MOMA
    
    LOAN
    
    SLRY
    
    ODFT
End Enum

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")>  _
Public Enum ChargeBearerType1Code
    
    DEBT
    
    CRED
    
    SHAR
    
    SLEV
End Enum

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")>  _
Public Enum AddressType2Code
    
    ADDR
    
    PBOX
    
    HOME
    
    BIZZ
    
    MLTO
    
    DLVY
End Enum

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")>  _
Public Enum EntryStatus2Code
    
    BOOK
    
    PDNG
    
    ''' <summary>
    ''' INFO also exists in BalanceType12Code, with value 9 there and 2 here, so code must qualify
    ''' which enum it means and must not convert between them by integer.
    ''' </summary>
    INFO
End Enum

''' <summary>
''' IncludeInSchema false keeps this enum out of schema export. Its member names must equal the
''' local names of the alternative elements, because XmlSerializer picks the element to write, and
''' records the one it read, by matching those names.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:iso:std:iso:20022:tech:xsd:camt.053.001.02", IncludeInSchema:=false)>  _
Public Enum ItemChoiceType6
    
    ''' <summary>
    ''' Example: a choice set to FrToAmt is written as an FrToAmt element, and reading an NEQAmt
    ''' element sets the choice to NEQAmt; renaming a member breaks that link for its element.
    ''' </summary>
    EQAmt
    
    FrAmt
    
    FrToAmt
    
    NEQAmt
    
    ToAmt
End Enum

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")>  _
Public Enum NamePrefix1Code
    
    DOCT
    
    MIST
    
    MISS
    
    MADM
End Enum

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")>  _
Public Enum DocumentType3Code
    
    RADM
    
    RPIN
    
    FXDR
    
    DISP
    
    PUOR
    
    SCOR
End Enum

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")>  _
Public Enum DocumentType5Code
    
    MSIN
    
    CNFA
    
    DNFA
    
    CINV
    
    CREN
    
    DEBN
    
    HIRI
    
    SBIN
    
    CMCN
    
    SOAC
    
    ''' <summary>
    ''' DISP also exists in DocumentType3Code, where it is 3 against 10 here, so converting between
    ''' the two types is correct only by name, not by integer.
    ''' </summary>
    DISP
    
    BOLD
    
    VCHR
    
    AROI
    
    TSUT
End Enum

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")>  _
Public Enum ChargeType1Code
    
    ''' <summary>
    ''' COMM also appears in CashAccountType4Code, as value 2 there and 1 here, so the two are not
    ''' interchangeable by cast.
    ''' </summary>
    BRKF
    
    COMM
End Enum

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:iso:std:iso:20022:tech:xsd:camt.053.001.02", IncludeInSchema:=false)>  _
Public Enum ItemChoiceType5
    
    Cd
    
    Prtry
End Enum

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:iso:std:iso:20022:tech:xsd:camt.053.001.02", IncludeInSchema:=false)>  _
Public Enum ItemChoiceType4
    
    Cd
    
    Prtry
End Enum

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:iso:std:iso:20022:tech:xsd:camt.053.001.02", IncludeInSchema:=false)>  _
Public Enum ItemChoiceType3
    
    Cd
    
    Prtry
End Enum

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:iso:std:iso:20022:tech:xsd:camt.053.001.02", IncludeInSchema:=false)>  _
Public Enum ItemChoiceType2
    
    Cd
    
    Prtry
End Enum

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:iso:std:iso:20022:tech:xsd:camt.053.001.02", IncludeInSchema:=false)>  _
Public Enum ItemChoiceType1
    
    Cd
    
    Prtry
End Enum

''' <summary>
''' ItemChoiceType through ItemChoiceType5, together with 7, 9, 10 and 12, all hold the same Cd and
''' Prtry members, yet each is a distinct type, so a value of one cannot be assigned to another
''' without conversion.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:iso:std:iso:20022:tech:xsd:camt.053.001.02", IncludeInSchema:=false)>  _
Public Enum ItemChoiceType
    
    Cd
    
    Prtry
End Enum

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")>  _
Public Enum CopyDuplicate1Code
    
    CODU
    
    COPY
    
    DUPL
End Enum

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")>  _
Public Enum CreditDebitCode
    
    ''' <summary>
    ''' CRDT is 0 and DBIT is 1, so a field of this type that is never assigned reads as CRDT.
    ''' </summary>
    CRDT
    
    DBIT
End Enum

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:iso:std:iso:20022:tech:xsd:camt.053.001.02", IncludeInSchema:=false)>  _
Public Enum ItemChoiceType7
    
    Cd
    
    Prtry
End Enum

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:iso:std:iso:20022:tech:xsd:camt.053.001.02", IncludeInSchema:=false)>  _
Public Enum ItemChoiceType8
    
    ''' <summary>
    ''' Selects between a Dt and a DtTm element; the paired value is written under whichever of the
    ''' two names is chosen.
    ''' </summary>
    Dt
    
    DtTm
End Enum

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:iso:std:iso:20022:tech:xsd:camt.053.001.02", IncludeInSchema:=false)>  _
Public Enum ItemChoiceType9
    
    Cd
    
    Prtry
End Enum

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:iso:std:iso:20022:tech:xsd:camt.053.001.02", IncludeInSchema:=false)>  _
Public Enum ItemChoiceType10
    
    Cd
    
    Prtry
End Enum

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")>  _
Public Enum InterestType1Code
    
    INDY
    
    OVRN
End Enum

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:iso:std:iso:20022:tech:xsd:camt.053.001.02", IncludeInSchema:=false)>  _
Public Enum ItemChoiceType11
    
    ''' <summary>
    ''' Unlike most choice enums here, this one has three alternatives, and each member is again an
    ''' element name, not a code value.
    ''' </summary>
    AmtsdVal
    
    FaceAmt
    
    Unit
End Enum

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:iso:std:iso:20022:tech:xsd:camt.053.001.02", IncludeInSchema:=false)>  _
Public Enum ItemChoiceType12
    
    Cd
    
    Prtry
End Enum

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")>  _
Public Enum RemittanceLocationMethod2Code
    
    FAXI
    
    EDIC
    
    URID
    
    EMAL
    
    POST
    
    SMSM
End Enum

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")>  _
Public Enum TaxRecordPeriod1Code
    
    ''' <summary>
    ''' Implicit values run MM01 to MM12 as 0 to 11, QTR1 to QTR4 as 12 to 15, and HLF1 and HLF2 as
    ''' 16 and 17; for example MM05 is 4. A month number equals the value plus one only within the
    ''' first block.
    ''' </summary>
    MM01
    
    MM02
    
    MM03
    
    MM04
    
    MM05
    
    MM06
    
    MM07
    
    MM08
    
    MM09
    
    MM10
    
    MM11
    
    MM12
    
    QTR1
    
    QTR2
    
    QTR3
    
    QTR4
    
    HLF1
    
    HLF2
End Enum
