' Holds one scheme name value that appears in XML as either a Cd or a Prtry element. XmlSerializer
' uses ItemElementName to choose which element name Item is read from or written as, so the two
' properties must be set together.
Option Strict Off
Option Explicit On

Imports System.Xml.Serialization

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")> _
Public Class OrganisationIdentificationSchemeName1Choice

	Private itemField As String

	''' <summary>
	''' Names the element that Item maps to; it is not serialized itself, and if it is left unset,
	''' its default value picks the element.
	''' </summary>
	Private itemElementNameField As ItemChoiceType

	<System.Xml.Serialization.XmlElementAttribute("Cd", GetType(String)), _
	 System.Xml.Serialization.XmlElementAttribute("Prtry", GetType(String)), _
	 System.Xml.Serialization.XmlChoiceIdentifierAttribute("ItemElementName")> _
	Public Property Item As String
		Get
			Return Me.itemField
		End Get
		Set
			Me.itemField = Value
		End Set
	End Property

	<System.Xml.Serialization.XmlIgnoreAttribute()> _
	Public Property ItemElementName As ItemChoiceType
		Get
			Return Me.itemElementNameField
		End Get
		Set
			Me.itemElementNameField = Value
		End Set
	End Property

End Class
