' Stand-in for the outside fiscalization client library (it can't be had here): helper functions for the
' protective code (ZKI), the date form of the tax service, and reading its answers. See README.md, "Stand-ins".
Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Xml

Namespace Raverus.FiskalizacijaDEV.PopratneFunkcije

    ''' <summary>The kinds of answer documents that the helpers read.</summary>
    Public Enum TipDokumentaEnum
        RacunOdgovor
    End Enum

    Public NotInheritable Class Razno

        ''' <summary>The tax service's date and time form.</summary>
        Friend Const OblikDatumVrijeme As String = "dd.MM.yyyy'T'HH:mm:ss"

        Private Sub New()
        End Sub

        ''' <summary>Returns the date and time as the tax service writes them: dd.MM.yyyyTHH:mm:ss.</summary>
        Public Shared Function FormatirajDatumVrijeme(datumVrijeme As DateTime) As String
            Return datumVrijeme.ToString(OblikDatumVrijeme, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' The protective code (ZKI) of an invoice: OIB, issue time (dd.MM.yyyy HH:mm:ss), invoice number,
        ''' business unit, device and total are joined, signed with the certificate's private key (RSA-SHA1),
        ''' and the MD5 of that signature is returned as 32 lower-case hex digits.
        ''' </summary>
        Public Shared Function ZastitniKodIzracun(certifikat As X509Certificate2, oib As String, datumVrijeme As String, brojRacuna As String, oznakaPoslovnogProstora As String, oznakaNaplatnogUredaja As String, ukupniIznos As String) As String
            Dim rsa As RSA = certifikat.GetRSAPrivateKey()
            If rsa Is Nothing Then Throw New CryptographicException("Certifikat nema privatni ključ.")
            ' The code takes the time with a space where the request's form has the T.
            Dim vrijeme As String = If(datumVrijeme, "").Replace("T"c, " "c)
            Dim medjurezultat As String = oib & vrijeme & brojRacuna & oznakaPoslovnogProstora & oznakaNaplatnogUredaja & ukupniIznos
            Dim potpis As Byte() = rsa.SignData(Encoding.UTF8.GetBytes(medjurezultat), HashAlgorithmName.SHA1, RSASignaturePadding.Pkcs1)
            Using md5 As MD5 = MD5.Create()
                Dim sb As New StringBuilder()
                For Each b As Byte In md5.ComputeHash(potpis)
                    sb.Append(b.ToString("x2"))
                Next
                Return sb.ToString()
            End Using
        End Function

    End Class

    Public NotInheritable Class XmlDokumenti

        ''' <summary>The namespace of the tax service's invoice messages.</summary>
        Friend Const Ns As String = "http://www.apis-it.hr/fin/2012/types/f73"
        Friend Const SoapNs As String = "http://schemas.xmlsoap.org/soap/envelope/"

        Private Sub New()
        End Sub

        ''' <summary>The JIR (unique invoice identifier) of an answer, or an empty string when it has none.</summary>
        Public Shared Function DohvatiJir(odgovor As XmlDocument) As String
            Dim jir As XmlNode = PrviElement(odgovor, "Jir")
            Return If(jir Is Nothing, String.Empty, jir.InnerText.Trim())
        End Function

        ''' <summary>
        ''' The time in the answer's header as the answer writes it (dd.MM.yyyyTHH:mm:ss); an empty string
        ''' when the answer has none.
        ''' </summary>
        Public Shared Function DohvatiVrijeme(odgovor As XmlDocument, tipDokumenta As TipDokumentaEnum) As String
            Dim dokument As XmlElement = PrviElement(odgovor, tipDokumenta.ToString())
            If dokument Is Nothing Then Return String.Empty
            Dim vrijeme As XmlNode = PrviElement(dokument, "Zaglavlje", "DatumVrijeme")
            If vrijeme Is Nothing Then Return String.Empty
            Return vrijeme.InnerText.Trim()
        End Function

        ''' <summary>
        ''' The error messages of an answer, one a line as "code: message"; a SOAP fault's text where the
        ''' answer is a fault; an empty string when it holds neither.
        ''' </summary>
        Public Shared Function DohvatiPorukuGreske(odgovor As XmlDocument, tipDokumenta As TipDokumentaEnum) As String
            If odgovor Is Nothing Then Return String.Empty
            Dim poruke As New List(Of String)
            Dim dokument As XmlElement = PrviElement(odgovor, tipDokumenta.ToString())
            If dokument IsNot Nothing Then
                For Each greska As XmlElement In dokument.GetElementsByTagName("Greska", Ns)
                    Dim sifra As XmlNode = PrviElement(greska, "SifraGreske")
                    Dim poruka As XmlNode = PrviElement(greska, "PorukaGreske")
                    poruke.Add(If(sifra Is Nothing, "", sifra.InnerText.Trim() & ": ") & If(poruka Is Nothing, "", poruka.InnerText.Trim()))
                Next
            End If
            If poruke.Count = 0 Then
                For Each fault As XmlElement In odgovor.GetElementsByTagName("Fault", SoapNs)
                    For Each dijete As XmlNode In fault.ChildNodes
                        If dijete.LocalName = "faultstring" Then poruke.Add(dijete.InnerText.Trim())
                    Next
                Next
            End If
            Return String.Join(Environment.NewLine, poruke)
        End Function

        ''' <summary>The first element of the invoice namespace along the given path of names, anywhere below the node.</summary>
        Private Shared Function PrviElement(korijen As XmlNode, ParamArray imena As String()) As XmlElement
            If korijen Is Nothing Then Return Nothing
            Dim trenutni As XmlNode = korijen
            For Each ime As String In imena
                Dim lista As XmlNodeList = If(TypeOf trenutni Is XmlDocument, DirectCast(trenutni, XmlDocument).GetElementsByTagName(ime, Ns), DirectCast(trenutni, XmlElement).GetElementsByTagName(ime, Ns))
                If lista.Count = 0 Then Return Nothing
                trenutni = lista(0)
            Next
            Return DirectCast(trenutni, XmlElement)
        End Function

    End Class

End Namespace
