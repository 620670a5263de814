' Represents a generic organisation identifier in camt.053.001.02 statement XML, mapped by
' XmlSerializer. It holds the identifier value, the scheme it belongs to as an
' OrganisationIdentificationSchemeName1Choice, and the issuer of that scheme. The properties only
' store and return their backing fields.
Option Strict Off
Option Explicit On

Imports System.Xml.Serialization

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:iso:std:iso:20022:tech:xsd:camt.053.001.02")> _
Public Class GenericOrganisationIdentification1

	Private idField As String

	''' <summary>
	''' Holds the scheme name as either a code or a proprietary value; when null, the serializer
	''' leaves the SchmeNm element out.
	''' </summary>
	Private schmeNmField As OrganisationIdentificationSchemeName1Choice

	Private issrField As String

	'''<summary>
	'''<para>Identifikacija organizacije.</para>
	'''</summary>
	Public Property Id As String
		Get
			Return Me.idField
		End Get
		Set
			Me.idField = Value
		End Set
	End Property

	'''<summary>
	'''<para>Naziv sheme identifikacije.</para>
	'''</summary>
	Public Property SchmeNm As OrganisationIdentificationSchemeName1Choice
		Get
			Return Me.schmeNmField
		End Get
		Set
			Me.schmeNmField = Value
		End Set
	End Property

	'''<summary>
	'''<para>Izdavalac šeme identifikacije.</para>
	'''</summary>
	Public Property Issr As String
		Get
			Return Me.issrField
		End Get
		Set
			Me.issrField = Value
		End Set
	End Property

End Class
