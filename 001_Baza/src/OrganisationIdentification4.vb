' Describes an organisation in camt.053.001.02 XML by a BIC or BEI code together with any number
' of further identifiers. XmlSerializer writes each GenericOrganisationIdentification1 in Othr as
' its own repeated Othr element, with no wrapping array element.
Option Strict Off
Option Explicit On

Imports System.Xml.Serialization

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")> _
Public Class OrganisationIdentification4

	Private bICOrBEIField As String

	''' <summary>
	''' Filled by the serializer on read; null means there are no Othr elements.
	''' </summary>
	Private othrField() As GenericOrganisationIdentification1

	'''<summary>
	'''<para>BIC ili BEI kod.</para>
	'''</summary>
	Public Property BICOrBEI As String
		Get
			Return Me.bICOrBEIField
		End Get
		Set
			Me.bICOrBEIField = Value
		End Set
	End Property

	'''<summary>
	'''<para>Ostale identifikacije organizacije.</para>
	'''</summary>
	<System.Xml.Serialization.XmlElementAttribute("Othr")> _
	Public Property Othr As GenericOrganisationIdentification1()
		Get
			Return Me.othrField
		End Get
		Set
			Me.othrField = Value
		End Set
	End Property

End Class
