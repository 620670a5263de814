' Holds layout settings for a printout: flags for which fields to print, font settings, and four
' Decimal coordinates, A to D, for each printed field. The constructor fills in one of two default
' sets and builds the print font. UcitajOpcije then overwrites properties by name from the
' attributes of a HUB element, and SpremiOpcije writes each persisted property back as an
' attribute. Both use reflection, so a property is persisted only if it is writable and carries no
' custom attribute. FontIspis is derived state, rebuilt by NapraviFont after construction, loading
' and saving.
Option Compare Text

#Region "Imports"

Imports System.ComponentModel
Imports System.Reflection
Imports System.Xml

#End Region

Public Class PredlozakHUB

    Property IspisUnutarA4 As Boolean
    Property IspisPotvrda As Boolean
    Property UplatiteljNaziv As Boolean
    Property UplatiteljAdresa As Boolean
    Property UplatiteljPosta As Boolean
    Property UplatiteljSjediste As Boolean
    Property PrimateljNaziv As Boolean
    Property PrimateljAdresa As Boolean
    Property PrimateljPosta As Boolean
    Property PrimateljSjediste As Boolean
    Property SifraValuta As Boolean
    Property IznosUplate As Boolean
    Property IBANPrimatelj As Boolean
    Property ModelPozivNaBroj As Boolean
    Property OpisPlacanja As String
    Property OpisPlacanjaDodatak As Integer
    ''' <summary>
    ''' The default sets turn on only PotvrdaIznos among these four, so PotvrdaIBAN, PotvrdaModel
    ''' and PotvrdaOpis start False unless loaded.
    ''' </summary>
    Property PotvrdaIznos As Boolean
    Property PotvrdaIBAN As Boolean
    Property PotvrdaModel As Boolean
    Property PotvrdaOpis As Boolean

    Property FontName As String
    Property FontSize As Single
    ''' <summary>
    ''' Holds the integer value of System.Drawing.FontStyle, which is a set of flags, so 0 is
    ''' Regular, 1 Bold and 3 Bold plus Italic.
    ''' </summary>
    Property FontStyle As Integer

    Property VisinaUplatnice As Decimal

    ''' <summary>
    ''' Four coordinates per field; they are only stored and persisted here, with no check of order
    ''' or range, and saved values keep at most four decimal places.
    ''' </summary>
    Property UplatiteljA As Decimal
    Property UplatiteljB As Decimal
    Property UplatiteljC As Decimal
    Property UplatiteljD As Decimal
    Property PrimateljA As Decimal
    Property PrimateljB As Decimal
    Property PrimateljC As Decimal
    Property PrimateljD As Decimal
    Property OpisPlacanjaA As Decimal
    Property OpisPlacanjaB As Decimal
    Property OpisPlacanjaC As Decimal
    Property OpisPlacanjaD As Decimal
    Property SifraValutaA As Decimal
    Property SifraValutaB As Decimal
    Property SifraValutaC As Decimal
    Property SifraValutaD As Decimal
    Property IznosA As Decimal
    Property IznosB As Decimal
    Property IznosC As Decimal
    Property IznosD As Decimal
    Property ModelA As Decimal
    Property ModelB As Decimal
    Property ModelC As Decimal
    Property ModelD As Decimal
    Property PozivNaBrojA As Decimal
    Property PozivNaBrojB As Decimal
    Property PozivNaBrojC As Decimal
    Property PozivNaBrojD As Decimal
    Property IBANPrimateljA As Decimal
    Property IBANPrimateljB As Decimal
    Property IBANPrimateljC As Decimal
    Property IBANPrimateljD As Decimal
    Property PotvrdaIznosA As Decimal
    Property PotvrdaIznosB As Decimal
    Property PotvrdaIznosC As Decimal
    Property PotvrdaIznosD As Decimal
    Property PotvrdaIBANA As Decimal
    Property PotvrdaIBANB As Decimal
    Property PotvrdaIBANC As Decimal
    Property PotvrdaIBAND As Decimal
    Property PotvrdaModelA As Decimal
    Property PotvrdaModelB As Decimal
    Property PotvrdaModelC As Decimal
    Property PotvrdaModelD As Decimal
    Property PotvrdaOpisA As Decimal
    Property PotvrdaOpisB As Decimal
    Property PotvrdaOpisC As Decimal
    Property PotvrdaOpisD As Decimal

    ''' <summary>
    ''' Never assigned by the default sets, so it starts False unless loaded.
    ''' </summary>
    Property IspisPDF417 As Boolean

    ''' <summary>
    ''' Its Category attribute keeps it out of both UcitajOpcije and SpremiOpcije, which skip any
    ''' property with custom attributes, so it is never saved or loaded here.
    ''' </summary>
    <Category("Opcija")>
    Property IspisHUB As Boolean

    ''' <summary>
    ''' Not persisted for the same reason; its value comes only from NapraviFont, which writes the
    ''' backing field _FontIspis directly.
    ''' </summary>
    <Category("Opcija")>
    Property FontIspis As Font

#Region "Učitavanje i spremanje opcija"

    ''' <summary>
    ''' Returns False as soon as one attribute fails to convert or set: attributes before it stay
    ''' applied, later ones are not read, and the font is not rebuilt. A missing HUB element still
    ''' returns True and leaves the current values in place.
    ''' </summary>
    Public Function UcitajOpcije(xmlDok As XmlDocument) As Boolean

        ' The XmlElement indexer gives the first child element of the root named HUB, or Nothing.
        Dim xmlVal As XmlNode = xmlDok.DocumentElement("HUB")

        If xmlVal IsNot Nothing Then

            For Each attr As XmlAttribute In xmlVal.Attributes

                Try

                    ' GetProperty matches the attribute name against public properties
                    ' case-sensitively; unknown names give Nothing and are skipped silently.
                    Dim p As PropertyInfo = Me.GetType.GetProperty(attr.Name)

                    If p IsNot Nothing Then
                        ' Skips properties that carry any custom attribute, which here means
                        ' IspisHUB and FontIspis.
                        If p.GetCustomAttributes(False).Length = 0 Then
                            If p.CanWrite Then
                                ' The full type name selects the conversion; under Option Compare
                                ' Text this match ignores case.
                                Select Case p.PropertyType.ToString
                                    Case "System.String"
                                        p.SetValue(Me, attr.Value)
                                    Case "System.Boolean"
                                        p.SetValue(Me, CBool(attr.Value))
                                    Case "System.Byte"
                                        p.SetValue(Me, CByte(attr.Value))
                                    Case "System.Int32"
                                        p.SetValue(Me, CInt(attr.Value))
                                    Case "System.Single"
                                        p.SetValue(Me, CSng(attr.Value))
                                    Case "System.Decimal"
                                        ' Decimals are stored as OLE Automation currency, a Long
                                        ' holding the value times 10000; for example 15.4 is saved
                                        ' as 154000 and read back here as 15.4.
                                        p.SetValue(Me, Decimal.FromOACurrency(CLng(attr.Value)))
                                    Case "System.Drawing.Color"
                                        Dim s As String = attr.Value
                                        Dim tmpSplit() As String = s.Split(";".ToCharArray)
                                        ' A Color needs exactly four semicolon-separated parts in
                                        ' alpha;red;green;blue order; any other count leaves the
                                        ' property unchanged.
                                        If tmpSplit.Length = 4 Then
                                            Dim a As Integer = CInt(tmpSplit(0))
                                            Dim r As Integer = CInt(tmpSplit(1))
                                            Dim g As Integer = CInt(tmpSplit(2))
                                            Dim b As Integer = CInt(tmpSplit(3))
                                            p.SetValue(Me, Color.FromArgb(a, r, g, b))
                                        End If
                                    ' Font attributes are ignored; the font is rebuilt from
                                    ' FontName, FontSize and FontStyle instead.
                                    Case "System.Drawing.Font"
                                    Case "System.DateTime"
                                        ' A bad date is swallowed here, so it does not end the
                                        ' load the way other conversion errors do.
                                        Try
                                            p.SetValue(Me, Date.FromBinary(CLng(attr.Value)))
                                        Catch ex As Exception
                                        End Try
                                    Case Else
                                        ' Other types get the raw string; if SetValue rejects it,
                                        ' the exception ends the load with False.
                                        p.SetValue(Me, attr.Value)
                                End Select
                            End If
                        End If
                    End If

                Catch ex As Exception
                    Return False
                End Try

            Next

            ' Rebuilds FontIspis so it matches the font fields just loaded.
            NapraviFont()

        End If

        Return True

    End Function

    ''' <summary>
    ''' Writes one attribute per persisted property onto the given node; the attributes are created
    ''' through its OwnerDocument, so the node must belong to a document.
    ''' </summary>
    Public Function SpremiOpcije(xmlNode As XmlNode) As Boolean

        Dim xmlAttr As XmlAttribute

        ' Single values such as FontSize fall to the general branch and are written with ToString,
        ' which CSng reads back on load.
        For Each p As System.Reflection.PropertyInfo In Me.GetType.GetProperties
            If p IsNot Nothing Then
                If p.CanWrite Then
                    If p.GetCustomAttributes(False).Length = 0 Then
                        xmlAttr = xmlNode.OwnerDocument.CreateAttribute(p.Name)
                        Select Case p.PropertyType.ToString
                            Case "System.String"
                                xmlAttr.Value = p.GetValue(Me, Nothing).ToString
                            Case "System.Boolean"
                                xmlAttr.Value = p.GetValue(Me, Nothing).ToString
                            Case "System.Byte"
                                xmlAttr.Value = p.GetValue(Me, Nothing).ToString
                            Case "System.Int32"
                                xmlAttr.Value = p.GetValue(Me, Nothing).ToString
                            Case "System.Decimal"
                                ' Scales by 10000 and rounds to a Long, so digits past the fourth
                                ' decimal place are lost; 4.9 becomes 49000.
                                xmlAttr.Value = Decimal.ToOACurrency(CDec(p.GetValue(Me, Nothing))).ToString
                            ' A Color gets an attribute with an empty value, which on load splits
                            ' into one part and is ignored.
                            Case "System.Drawing.Color"
                            Case "System.DateTime"
                                ' ToBinary keeps the DateTime Kind, which Date.FromBinary in
                                ' UcitajOpcije restores.
                                xmlAttr.Value = CDate(p.GetValue(Me, Nothing)).ToBinary.ToString

                            Case Else
                                xmlAttr.Value = p.GetValue(Me, Nothing).ToString
                        End Select


                        ' Append replaces an existing attribute of the same name, so saving again
                        ' onto the same node updates the values and does not duplicate them.
                        xmlNode.Attributes.Append(xmlAttr)

                    End If
                End If
            End If
        Next

        ' The font is rebuilt here even though saving changes no property.
        NapraviFont()

        Return True

    End Function

    ''' <summary>
    ''' Chooses between two default sets by the company name held in bOpcijeTvrtka, which must
    ''' therefore be readable before the constructor runs. Option Compare Text makes the name test
    ''' ignore case. Both sets assign the same flags and font; only the coordinates differ. The
    ''' Boolean result is never assigned, so it is always False.
    ''' </summary>
    Public Function SetDefault() As Boolean

        If bOpcijeTvrtka.NazivTvrtke = "MELMEDEX d.o.o." Then
            SetDefaultFenrabex()
        Else
            SetDefaultDefault()
        End If
    End Function
#End Region


    ''' <summary>
    ''' Sets flags, font fields and every coordinate, but not FontIspis; callers must follow with
    ''' NapraviFont.
    ''' </summary>
    Private Function SetDefaultDefault() As Byte

        IspisPotvrda = True
        IspisUnutarA4 = True

        UplatiteljNaziv = True
        UplatiteljAdresa = True
        UplatiteljPosta = True
        UplatiteljSjediste = True
        PrimateljNaziv = True
        PrimateljAdresa = True
        PrimateljPosta = True
        PrimateljSjediste = True

        SifraValuta = True
        IznosUplate = True
        IBANPrimatelj = True
        ModelPozivNaBroj = True
        OpisPlacanja = String.Empty
        OpisPlacanjaDodatak = 0
        PotvrdaIznos = True

        VisinaUplatnice = 10

        FontName = "Tahoma"
        FontSize = 9
        FontStyle = 0 '("Regular")

        UplatiteljA = 0.5
        UplatiteljB = 0.5
        UplatiteljC = 2.5
        UplatiteljD = 4.9
        PrimateljA = 3.1
        PrimateljB = 0.5
        PrimateljC = 5.6
        PrimateljD = 4.9
        OpisPlacanjaA = 4
        OpisPlacanjaB = 8.3
        OpisPlacanjaC = 5.6
        OpisPlacanjaD = 14.8
        SifraValutaA = 0.6
        SifraValutaB = 7.7
        SifraValutaC = 1.1
        SifraValutaD = 8.7
        IznosA = 0.6
        IznosB = 9.8
        IznosC = 1.1
        IznosD = 14.8
        ModelA = 3.4
        ModelB = 5.3
        ModelC = 3.9
        ModelD = 6.6
        PozivNaBrojA = 3.4
        PozivNaBrojB = 7.8
        PozivNaBrojC = 3.9
        PozivNaBrojD = 14.8
        IBANPrimateljA = 3.1
        IBANPrimateljB = 7.7
        IBANPrimateljC = 3.9
        IBANPrimateljD = 14.8
        PotvrdaIznosA = 0.6
        PotvrdaIznosB = 15.4
        PotvrdaIznosC = 1.1
        PotvrdaIznosD = 20.8
        PotvrdaIBANA = 3.1
        PotvrdaIBANB = 15.4
        PotvrdaIBANC = 3.9
        PotvrdaIBAND = 20.8
        PotvrdaModelA = 3.4
        PotvrdaModelB = 15.4
        PotvrdaModelC = 3.9
        PotvrdaModelD = 20.8
        PotvrdaOpisA = 4
        PotvrdaOpisB = 15.4
        PotvrdaOpisC = 5.6
        PotvrdaOpisD = 20.8

    End Function


    ''' <summary>
    ''' Same flags and font as SetDefaultDefault; only the coordinates differ.
    ''' </summary>
    Private Function SetDefaultFenrabex() As Byte

        IspisPotvrda = True
        IspisUnutarA4 = True

        UplatiteljNaziv = True
        UplatiteljAdresa = True
        UplatiteljPosta = True
        UplatiteljSjediste = True
        PrimateljNaziv = True
        PrimateljAdresa = True
        PrimateljPosta = True
        PrimateljSjediste = True

        SifraValuta = True
        IznosUplate = True
        IBANPrimatelj = True
        ModelPozivNaBroj = True
        OpisPlacanja = String.Empty
        OpisPlacanjaDodatak = 0
        PotvrdaIznos = True

        VisinaUplatnice = 10

        FontName = "Tahoma"
        FontSize = 9
        FontStyle = 0 '("Regular")


        ' These coordinates are shifted slightly from the other set, for example UplatiteljA 1
        ' against 0.5 and PotvrdaIznosD 20.4 against 20.8.
        UplatiteljA = 1
        UplatiteljB = 0.8
        UplatiteljC = 2.9
        UplatiteljD = 5
        PrimateljA = 3.5
        PrimateljB = 0.8
        PrimateljC = 6.1
        PrimateljD = 5
        OpisPlacanjaA = 4.5
        OpisPlacanjaB = 8.3
        OpisPlacanjaC = 6.2
        OpisPlacanjaD = 14.6
        SifraValutaA = 0.9
        SifraValutaB = 7.6
        SifraValutaC = 1.4
        SifraValutaD = 8.6
        IznosA = 0.9
        IznosB = 9.6
        IznosC = 1.4
        IznosD = 14.6
        ModelA = 3.6
        ModelB = 5.4
        ModelC = 4.4
        ModelD = 6.7
        PozivNaBrojA = 3.9
        PozivNaBrojB = 7.3
        PozivNaBrojC = 4.4
        PozivNaBrojD = 14.6
        IBANPrimateljA = 3.1
        IBANPrimateljB = 7.6
        IBANPrimateljC = 3.6
        IBANPrimateljD = 14.6

        PotvrdaIznosA = 0.9
        PotvrdaIznosB = 15.2
        PotvrdaIznosC = 1.4
        PotvrdaIznosD = 20.4
        PotvrdaIBANA = 3.1
        PotvrdaIBANB = 15.2
        PotvrdaIBANC = 3.6
        PotvrdaIBAND = 20.4
        PotvrdaModelA = 3.9
        PotvrdaModelB = 15.2
        PotvrdaModelC = 4.4
        PotvrdaModelD = 20.4
        PotvrdaOpisA = 4.5
        PotvrdaOpisB = 15.2
        PotvrdaOpisC = 6.2
        PotvrdaOpisD = 20.4

    End Function


    ''' <summary>
    ''' Builds FontIspis from FontName, FontSize and FontStyle, casting the stored integer to the
    ''' FontStyle enum.
    ''' </summary>
    Public Function NapraviFont() As Byte

        Try
            _FontIspis = New Font(FontName, FontSize, CType(FontStyle, System.Drawing.FontStyle))
        Catch ex As Exception
            ' If the font constructor throws, for instance on a size of zero or less, a size-8
            ' regular font is used instead.
            _FontIspis = New Font("Tahoma", CSng(8), System.Drawing.FontStyle.Regular)
        End Try

    End Function

    ''' <summary>
    ''' SetDefault does not build the font, so NapraviFont must follow it; a later UcitajOpcije
    ''' overwrites these defaults.
    ''' </summary>
    Public Sub New()
        Me.SetDefault()
        Me.NapraviFont()
    End Sub

End Class
