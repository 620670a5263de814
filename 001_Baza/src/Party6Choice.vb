' Wraps a party identification in camt.053.001.02 XML that is either an organisation (OrgId) or a
' private person (PrvtId). The serializer picks the element name from the runtime type of Item, so
' Item must hold an OrganisationIdentification4 or a PersonIdentification5.
Option Strict Off
Option Explicit On

Imports System.Xml.Serialization

'''<summary>
'''<para>Izbor između identifikacije organizacije i identifikacije lica.</para>
'''</summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")> _
Public Class Party6Choice

	''' <summary>
	''' Typed as Object so it can hold either alternative; a value of any other type makes
	''' serialization fail.
	''' </summary>
	Private itemField As Object

	'''<summary>
	'''<para>Identifikacija organizacije.</para>
	'''<para>Identifikacija određenog lica.</para>
	'''</summary>
	<System.Xml.Serialization.XmlElementAttribute("OrgId", GetType(OrganisationIdentification4)), _
	 System.Xml.Serialization.XmlElementAttribute("PrvtId", GetType(PersonIdentification5))> _
	Public Property Item As Object
		Get
			Return Me.itemField
		End Get
		Set
			Me.itemField = Value
		End Set
	End Property

End Class
