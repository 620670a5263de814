' Writes the option values of this object to XML files in two ways, both producing a root element
' that holds one Opcije element whose attributes carry the values. SpremiPredlozakPonuda writes a
' fixed, hand-listed set of Ponuda settings as raw text and parses it before saving.
' SpremiSettings walks the writable public properties by reflection and builds the attributes
' through the DOM. The two paths share these encodings: decimals as Decimal.ToOACurrency integers,
' colours as semicolon-joined A;R;G;B bytes, and other simple values through ToString. Fonts go
' through string helpers, and FontDajFontString at the end serves the reflection path.
Imports System.IO.Path
Imports System.IO
Imports System.Xml
Imports System.ComponentModel
Imports System.Text
Imports System.Xml.XPath
Imports System.Drawing.Printing
Imports System.Drawing
Imports System.Reflection

Partial Public Class OpcijeOperater
    Implements INotifyPropertyChanged



    ''' <summary>
    ''' Builds the whole document as text and parses it before saving, so a parse failure stops
    ''' before anything is written to file_name. Returns 0 on success, because the Byte result is
    ''' never assigned on that path, and returns 1 after showing the exception message.
    ''' </summary>
    Public Function SpremiPredlozakPonuda(ByVal file_name As String) As Byte
        Try
            ' The builder holds raw XML text, so a value placed inside a quoted attribute must not
            ' contain an unescaped double quote, ampersand or less-than sign. Free-text fields are
            ' passed through FormatXml before insertion, while flags, numbers and enum-like values
            ' go in as their ToString output.
            Dim ms As New System.Text.StringBuilder
            '-- Spremam opcije u datoteku
            ms.AppendLine("<?xml version=""1.0"" standalone=""yes""?>")
            ' A single root wraps one Opcije element, which is the same layout that SpremiSettings
            ' produces.
            ms.AppendLine("<root>")

            ' A reader looks values up by these attribute names, which do not always match the
            ' field names; for example, _PonudaFooterAdresa is written as AdresaPonudaFooter and
            ' _PonudaFooterSjediste as SjedistePonudaFooter. Widths, heights and margins are
            ' stored as Decimal.ToOACurrency results, which are the value times 10000 as a Long,
            ' so a margin of 1.25 is written as 12500 and must be divided by 10000 when read.
            ' Colours are written as four bytes A;R;G;B, so opaque red becomes 255;255;0;0. Each
            ' font attribute takes its text from DajFontString with its own fixed index.
            ms.AppendLine("<Opcije " & _
                     "PonudaLOGO=""" & _PonudaLOGO.ToString & """ " & _
                     "PonudaFooterDodatniRazmak=""" & _PonudaFooterDodatniRazmak.ToString & """ " & _
                     "PonudeCijeneMaloprodaja=""" & _PonudeCijeneMaloprodaja.ToString & """ " & _
                     "PonudaOIBPartnerLijevo=""" & _PonudaOIBPartnerLijevo.ToString & """ " & _
                     "PonudaArtikliSlika=""" & _PonudaArtikliSlika.ToString & """ " & _
                     "PonudaArtikliSlikaVisina=""" & Decimal.ToOACurrency(_PonudaArtikliSlikaVisina).ToString & """ " & _
                     "PonudaArtikliSlikaAutoSize=""" & _PonudaArtikliSlikaAutoSize.ToString & """ " & _
                     "PonudaArtikliSlikaPozicija=""" & _PonudaArtikliSlikaPozicija.ToString & """ " & _
                     "PonudaLOGO_DOLE=""" & _PonudaLOGO_DOLE.ToString & """ " & _
                     "PonudaDoleAutoLogoSize=""" & _PonudaDoleAutoLogoSize & """ " & _
                     "PonudaLogoDoleSirina=""" & Decimal.ToOACurrency(_PonudaLogoDoleSirina).ToString & """ " & _
                     "PonudaLogoDoleVisina=""" & Decimal.ToOACurrency(_PonudaLogoDoleVisina).ToString & """ " & _
                     "PonudeTekstIznadDatumaTekst=""" & FormatXml(_PonudeTekstIznadDatumaTekst) & """ " & _
                     "PonudeTekstIznadDatuma=""" & _PonudeTekstIznadDatuma.ToString & """ " & _
                     "PonudaMargineDesno=""" & Decimal.ToOACurrency(_PonudaMargineDesno).ToString & """ " & _
                     "PonudaMargineLijevo=""" & Decimal.ToOACurrency(_PonudaMargineLijevo).ToString & """ " & _
                     "PonudeIzradio=""" & _PonudeIzradio.ToString & """ " & _
                     "PonudaIspisSlovima=""" & _PonudaIspisSlovima.ToString & """ " & _
                     "PonudeIspisMaloprodaja=""" & _PonudeIspisMaloprodaja.ToString & """ " & _
                     "PonudaRedosljedNazivSifra=""" & _PonudaRedosljedNazivSifra.ToString & """ " & _
                     "PonudaInozemniTecaj=""" & _PonudaInozemniTecaj.ToString & """ " & _
                     "PonudaTekstPrijeArtikala=""" & FormatXml(_PonudaTekstPrijeArtikala) & """ " & _
                     "PonudaMargine=""" & _PonudaMargine.ToString & """ " & _
                     "PonudaPECAT=""" & _PonudaPECAT.ToString & """ " & _
                     "PonudaPecatSirina=""" & Decimal.ToOACurrency(_PonudaPecatSirina).ToString & """ " & _
                     "PonudaPecatVisina=""" & Decimal.ToOACurrency(_PonudaPecatVisina).ToString & """ " & _
                     "PonudaAutoPecatSize=""" & _PonudaAutoPecatSize.ToString & """ " & _
                     "PonudaPecatPozicija=""" & _PonudaPecatPozicija.ToString & """ " & _
                     "PonudaFooterMBS=""" & _PonudaFooterMBS.ToString & """ " & _
                     "PonudaFooterOIB=""" & _PonudaFooterOIB.ToString & """ " & _
                     "PonudaFooterTemeljniKapital=""" & _PonudaFooterTemeljniKapital.ToString & """ " & _
                     "PonudaFooterOdgovornaOsoba=""" & _PonudaFooterOdgovornaOsoba.ToString & """ " & _
                     "PonudaHeaderOIB=""" & _PonudaHeaderOIB.ToString & """ " & _
                        "PonudaFooterAlign=""" & _PonudaFooterAlign.ToString & """ " & _
                        "PonudaFooterDodatniTekst=""" & FormatXml(_PonudaFooterDodatniTekst) & """ " & _
                        "PonudaFooterDodatniTekstAlign=""" & _PonudaFooterDodatniTekstAlign.ToString & """ " & _
                        "PonudaKolicinaDecimala=""" & _PonudaKolicinaDecimala.ToString & """ " & _
                        "PonudaCijenaDecimala=""" & _PonudaCijenaDecimala.ToString & """ " & _
                    "PonudaFontDodatnoBoja=""" & _PonudaFontDodatnoBoja.A.ToString & ";" & _PonudaFontDodatnoBoja.R.ToString & ";" & _PonudaFontDodatnoBoja.G.ToString & ";" & _PonudaFontDodatnoBoja.B.ToString & """ " & _
                    "PonudaFontDodatno=""" & DajFontString(15) & """ " & _
                    "PonudaArtikliDodatnoCrta=""" & _PonudaArtikliDodatnoCrta.ToString & """ " & _
                    "PonudaArtikliDodatnoCrtaBoja=""" & _PonudaArtikliDodatnoCrtaBoja.A.ToString & ";" & _PonudaArtikliDodatnoCrtaBoja.R.ToString & ";" & _PonudaArtikliDodatnoCrtaBoja.G.ToString & ";" & _PonudaArtikliDodatnoCrtaBoja.B.ToString & """ " & _
                    "PonudaArtikliDodatnoCrtaSirina=""" & Decimal.ToOACurrency(_PonudaArtikliDodatnoCrtaSirina).ToString & """ " & _
                    "PonudaArtikliDodatno=""" & _PonudaArtikliDodatno.ToString & """ " & _
                    "PonudaTesktIspredDatuma=""" & FormatXml(_PonudaTesktIspredDatuma) & """ " & _
                    "PonudaTesktIspredDatumaBool=""" & _PonudaTesktIspredDatumaBool.ToString & """ " & _
                    "PonudaUkupnoBold=""" & _PonudaUkupnoBold.ToString & """ " & _
                    "PonudaHeaderLinijaIspodWidth=""" & _PonudaHeaderLinijaIspodWidth.ToString & """ " & _
                    "PonudaHeaderLinijaIspodBoja=""" & _PonudaHeaderLinijaIspodBoja.A.ToString & ";" & _PonudaHeaderLinijaIspodBoja.R.ToString & ";" & _PonudaHeaderLinijaIspodBoja.G.ToString & ";" & _PonudaHeaderLinijaIspodBoja.B.ToString & """ " & _
                    "PonudaHeaderLinijaIspod=""" & _PonudaHeaderLinijaIspod.ToString & """ " & _
                    "SjedisteDatumPonuda=""" & _SjedisteDatumPonuda.ToString & """ " & _
                    "PonudaPrimateljAlajn=""" & _PonudaPrimateljAlajn.ToString & """ " & _
                    "NaslovPonuda=""" & FormatXml(_NaslovPonuda) & """ " & _
                    "PonudaTXTDodatni=""" & FormatXml(_PonudaTXTDodatni) & """ " & _
                    "PonudaZaglavljeTekst=""" & _PonudaZaglavljeTekst.ToString & """ " & _
                    "PonudaAutoLogoSize=""" & _PonudaAutoLogoSize.ToString & """ " & _
                    "PonudaIspisNazivTvrtka=""" & _PonudaIspisNazivTvrtka.ToString & """ " & _
                    "PonudaIspisAdresaTvrtka=""" & _PonudaIspisAdresaTvrtka.ToString & """ " & _
                    "PonudaIspisSjedisteTvrtka=""" & _PonudaIspisSjedisteTvrtka.ToString & """ " & _
                    "PonudaIspisSjedisteDrzava=""" & _PonudaIspisSjedisteDrzava.ToString & """ " & _
                    "PonudaIspisMBTvrtke=""" & _PonudaIspisMBTvrtke.ToString & """ " & _
                    "PonudaIspisZiroTvrtka=""" & _PonudaIspisZiroTvrtka.ToString & """ " & _
                    "PonudaIspisKontaktTvrtka=""" & _PonudaIspisKontaktTvrtka.ToString & """ " & _
                    "PonudaIspisMail=""" & _PonudaIspisMail.ToString & """ " & _
                    "PonudaIspisFax=""" & _PonudaIspisFax.ToString & """ " & _
                    "PonudaIspisTelefon=""" & _PonudaIspisTelefon.ToString & """ " & _
                    "PonudaIspisMobitel=""" & _PonudaIspisMobitel.ToString & """ " & _
                    "PonudaZaglavljeLogo=""" & _PonudaZaglavljeLogo.ToString & """ " & _
                    "PonudaFooterLogo=""" & _PonudaFooterLogo.ToString & """ " & _
                    "PonudaGraniceGore=""" & _PonudaGraniceGore.ToString & """ " & _
                    "PonudaGraniceTop=""" & _PonudaGraniceTop.ToString & """ " & _
                    "PonudaGraniceRubovi=""" & _PonudaGraniceRubovi.ToString & """ " & _
                    "PonudaGraniceDole=""" & _PonudaGraniceDole.ToString & """ " & _
                    "PonudaGraniceArtikli=""" & _PonudaGraniceArtikli.ToString & """ " & _
                    "PonudaIspisBanka=""" & _PonudaIspisBanka.ToString & """ " & _
                    "PonudaNaslovValutaPlacanja=""" & _PonudaNaslovValutaPlacanja.ToString & """ " & _
                    "PonudaArtikliSirina=""" & Decimal.ToOACurrency(_PonudaArtikliSirina).ToString & """ " & _
                    "PonudaDonjaSirina=""" & Decimal.ToOACurrency(_PonudaDonjaSirina).ToString & """ " & _
                    "PonudaRuboviSirina=""" & Decimal.ToOACurrency(_PonudaRuboviSirina).ToString & """ " & _
                    "PonudaVrhSirina=""" & Decimal.ToOACurrency(_PonudaVrhSirina).ToString & """ " & _
                    "PonudaArtikliRazmak=""" & Decimal.ToOACurrency(_PonudaArtikliRazmak).ToString & """ " & _
                    "PonudaGornjaSirina=""" & Decimal.ToOACurrency(_PonudaGornjaSirina).ToString & """ " & _
                    "PonudaLogoSirina=""" & Decimal.ToOACurrency(_PonudaLogoSirina).ToString & """ " & _
                    "PonudaLogoVisina=""" & Decimal.ToOACurrency(_PonudaLogoVisina).ToString & """ " & _
                    "PonudaRazmakNaslov=""" & Decimal.ToOACurrency(_PonudaRazmakNaslov).ToString & """ " & _
                    "PonudaRazmakNakonContent=""" & Decimal.ToOACurrency(_PonudaRazmakNakonContent).ToString & """ " & _
                    "IspisPonudaBojaRubovi=""" & _IspisPonudaBojaRubovi.A.ToString & ";" & _IspisPonudaBojaRubovi.R.ToString & ";" & _IspisPonudaBojaRubovi.G.ToString & ";" & _IspisPonudaBojaRubovi.B.ToString & """ " & _
                    "IspisPonudaBojaArtikli=""" & _IspisPonudaBojaArtikli.A.ToString & ";" & _IspisPonudaBojaArtikli.R.ToString & ";" & _IspisPonudaBojaArtikli.G.ToString & ";" & _IspisPonudaBojaArtikli.B.ToString & """ " & _
                    "IspisPonudaBojaDole=""" & _IspisPonudaBojaDole.A.ToString & ";" & _IspisPonudaBojaDole.R.ToString & ";" & _IspisPonudaBojaDole.G.ToString & ";" & _IspisPonudaBojaDole.B.ToString & """ " & _
                    "IspisPonudaBojaGore=""" & _IspisPonudaBojaGore.A.ToString & ";" & _IspisPonudaBojaGore.R.ToString & ";" & _IspisPonudaBojaGore.G.ToString & ";" & _IspisPonudaBojaGore.B.ToString & """ " & _
                    "IspisPonudaBojaVrh=""" & _IspisPonudaBojaVrh.A.ToString & ";" & _IspisPonudaBojaVrh.R.ToString & ";" & _IspisPonudaBojaVrh.G.ToString & ";" & _IspisPonudaBojaVrh.B.ToString & """ " & _
                    "PonudaBojaHeader=""" & _PonudaBojaHeader.A.ToString & ";" & _PonudaBojaHeader.R.ToString & ";" & _PonudaBojaHeader.G.ToString & ";" & _PonudaBojaHeader.B.ToString & """ " & _
                    "PonudaBojaFooter=""" & _PonudaBojaFooter.A.ToString & ";" & _PonudaBojaFooter.R.ToString & ";" & _PonudaBojaFooter.G.ToString & ";" & _PonudaBojaFooter.B.ToString & """ " & _
                    "PonudaBojaContent=""" & _PonudaBojaContent.A.ToString & ";" & _PonudaBojaContent.R.ToString & ";" & _PonudaBojaContent.G.ToString & ";" & _PonudaBojaContent.B.ToString & """ " & _
                    "PonudaBojaNaslov=""" & _PonudaBojaNaslov.A.ToString & ";" & _PonudaBojaNaslov.R.ToString & ";" & _PonudaBojaNaslov.G.ToString & ";" & _PonudaBojaNaslov.B.ToString & """ " & _
                    "PonudaArtikliSifra=""" & _PonudaArtikliSifra.ToString & """ " & _
                    "PonudaArtikliMjera=""" & _PonudaArtikliMjera.ToString & """ " & _
                    "PonudaArtikliKataloski=""" & _PonudaArtikliKataloski.ToString & """ " & _
                    "PonudaArtikliRabatKN=""" & _PonudaArtikliRabatKN.ToString & """ " & _
                    "PonudaArtikliRabatPosto=""" & _PonudaArtikliRabatPosto.ToString & """ " & _
                    "PonudaArtikliPopust=""" & _PonudaArtikliPopust.ToString & """ " & _
                    "PonudaArtikliPopustPosto=""" & _PonudaArtikliPopustPosto.ToString & """ " & _
                    "PonudaArtikliPoreznaStopa=""" & _PonudaArtikliPoreznaStopa.ToString & """ " & _
                    "PonudaArtikliCijenaRabat=""" & _PonudaArtikliCijenaRabat.ToString & """ " & _
                    "PonudaPotpisDirektora=""" & _PonudaPotpisDirektora.ToString & """ " & _
                    "PotpisDirektor=""" & FormatXml(_PotpisDirektor.ToString) & """ " & _
                    "RedniBrojeviArtikliPonuda=""" & _RedniBrojeviArtikliPonuda.ToString & """ " & _
                    "PonudaFooterImeTvrtke=""" & _PonudaFooterImeTvrtke.ToString & """ " & _
                    "AdresaPonudaFooter=""" & _PonudaFooterAdresa.ToString & """ " & _
                    "SjedistePonudaFooter=""" & _PonudaFooterSjediste.ToString & """ " & _
                    "PonudaFooterTelefon=""" & _PonudaFooterTelefon.ToString & """ " & _
                    "PonudaFooterMobitel=""" & _PonudaFooterMobitel.ToString & """ " & _
                    "PonudaFooterEmail=""" & _PonudaFooterEmail.ToString & """ " & _
                    "PonudaFooterDrzava=""" & _PonudaFooterDrzava.ToString & """ " & _
                    "PonudaFooterWeb=""" & _PonudaFooterWeb.ToString & """ " & _
                    "PonudaFooterFax=""" & _PonudaFooterFax.ToString & """ " & _
                    "PonudaFontNaslov=""" & DajFontString(9) & """ " & _
                    "PonudaFontV=""" & DajFontString(0) & """ " & _
                    "PonudaFontVNaziv=""" & DajFontString(23) & """ " & _
                    "PonudaFontM=""" & DajFontString(1) & """ " & _
                    "PonudaFontF=""" & DajFontString(4) & """ " & _
                    "/>")
            ' Closes the root opened above; without it, LoadXml rejects the text.
            ms.AppendLine("</root>")

            ' XMLDOK is a class-level field rather than a local, and it is cleared after a
            ' successful save. Parsing the built string is the only well-formedness check: a stray
            ' quote in an unformatted value makes LoadXml throw, which sends control to the Catch
            ' before Save runs.
            XMLDOK = New XmlDocument
            XMLDOK.LoadXml(ms.ToString)
            ' Save overwrites any existing file at file_name.
            XMLDOK.Save(file_name)

            XMLDOK = Nothing
        Catch ex As Exception
            ' Errors from building, parsing or saving are shown to the user and reported as 1, so
            ' the caller receives no exception from this method.
            MsgBox(ex.Message)
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' Saves every writable public property of the current object whose declaration carries no
    ''' custom attribute, so marking a property with any attribute keeps it out of the file. There
    ''' is no Try block, so exceptions from getters, conversions or Save reach the caller. On normal
    ''' completion, including the early exit, the Byte result is 0.
    ''' </summary>
    Public Function SpremiSettings(Optional ByVal _FileName As String = Nothing) As Byte

        ' While ucitavam is True, nothing is written and the function returns 0 at once.
        If ucitavam = True Then Exit Function


        Dim xmlDoc As XmlDocument
        ' GetType returns the runtime type, so properties declared in a derived class are
        ' included. GetProperties without flags returns public properties only, and their order is
        ' not defined, so the attribute order in the file may vary.
        Dim pinfoAry As PropertyInfo() = Me.[GetType]().GetProperties()
        Dim pinfo As PropertyInfo
        Dim strFile As String

        xmlDoc = New XmlDocument()
        ' Starts from an empty root with one Opcije element, the same layout that
        ' SpremiPredlozakPonuda writes.
        xmlDoc.LoadXml("<root></root>")

        Dim rootElm As XmlNode = xmlDoc.DocumentElement
        Dim xmlElm As XmlElement = xmlDoc.CreateElement("Opcije")
        rootElm.AppendChild(xmlElm)

        For Each pinfo In pinfoAry

            ' Read-only properties are skipped, as are properties with any custom attribute;
            ' GetCustomAttributes(False) does not look at attributes inherited from overridden
            ' declarations.
            If (pinfo IsNot Nothing AndAlso pinfo.CanWrite _
             AndAlso pinfo.GetCustomAttributes(False).Length = 0) Then

                ' The attribute name is the property name, so renaming a property changes its key
                ' in config.xml, and files saved earlier no longer supply that value under the new
                ' name. XmlDocument escapes attribute values when it saves, so text here needs no
                ' FormatXml, unlike in the hand-built method.
                Dim xmlAttr As XmlAttribute = xmlDoc.CreateAttribute(pinfo.Name)
                ' Dispatch compares the full type name as a string. The String, Boolean, Byte and
                ' Int32 branches all use plain ToString, which is the same as the Else branch.
                Select Case pinfo.PropertyType.ToString
                    Case "System.String"
                        xmlAttr.Value = pinfo.GetValue(Me, Nothing).ToString
                    Case "System.Boolean"
                        xmlAttr.Value = pinfo.GetValue(Me, Nothing).ToString
                    Case "System.Byte"
                        xmlAttr.Value = pinfo.GetValue(Me, Nothing).ToString
                    Case "System.Int32"
                        xmlAttr.Value = pinfo.GetValue(Me, Nothing).ToString
                    Case "System.Decimal"
                        ' Uses the same fixed-point encoding as the other method: 0.5 is stored as
                        ' 5000.
                        xmlAttr.Value = Decimal.ToOACurrency(CDec(pinfo.GetValue(Me, Nothing))).ToString
                    Case "System.Drawing.Color"
                        Dim y As Color = CType(pinfo.GetValue(Me, Nothing), Color)
                        ' Colour bytes are joined by semicolons; for example, a half-transparent
                        ' blue with A=128 is written as 128;0;0;255.
                        xmlAttr.Value = y.A.ToString & ";" & y.R.ToString & ";" & y.G.ToString & ";" & y.B.ToString
                    Case "System.Drawing.Font"
                        ' Fonts go through FontDajFontString below, which gives Base64 text, or an
                        ' empty string if serialization fails.
                        xmlAttr.Value = FontDajFontString(CType(pinfo.GetValue(Me, Nothing), Font))
                    Case "System.DateTime"
                        ' ToBinary packs the ticks and the Kind into one Int64, so
                        ' DateTime.FromBinary restores the value together with its Kind.
                        xmlAttr.Value = CDate(pinfo.GetValue(Me, Nothing)).ToBinary.ToString
                    Case Else
                        ' Any other type is written by ToString; for an enum this gives the member
                        ' name rather than its number.
                        xmlAttr.Value = pinfo.GetValue(Me, Nothing).ToString
                End Select

                xmlElm.Attributes.Append(xmlAttr)
            End If
        Next


        ' In Visual Basic, a string compared with = Nothing is also True when it is empty, so both
        ' Nothing and "" take the default path.
        If _FileName = Nothing Then
            ' _IDFirme selects the folder: 0 gives mAppPath\config.xml, while 7 gives
            ' mAppPath\7\config.xml. That folder must already exist, or Save throws.
            If _IDFirme = 0 Then
                strFile = mAppPath & "\config.xml"
            Else
                strFile = mAppPath & "\" & _IDFirme.ToString & "\config.xml"
            End If

        Else
            strFile = _FileName
        End If

        ' Save replaces any existing file at strFile.
        xmlDoc.Save(strFile)
        xmlDoc = Nothing

    End Function

    ''' <summary>
    ''' Serializes the Font into memory with BinaryFormatter and returns the bytes as Base64 text
    ''' passed through FormatXml. Reading the value back means Base64-decoding it and deserializing
    ''' it with BinaryFormatter.
    ''' </summary>
    Private Function FontDajFontString(ByVal m_font As Font) As String
        Dim s As String = String.Empty
        Try
            Dim bf As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
            Dim ms As New MemoryStream
            bf.Serialize(ms, m_font)
            ' Base64 output uses only letters, digits, +, / and =, none of which needs escaping
            ' inside an XML attribute.
            s = FormatXml(Convert.ToBase64String(ms.ToArray))
            ms.Close()
        Catch ex As Exception

        End Try
        ' Any failure leaves s as String.Empty, so a font that cannot be serialized is saved as an
        ' empty attribute instead of stopping SpremiSettings.
        Return s
    End Function
End Class
