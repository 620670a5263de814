' Stand-in for the outside fiscalization client library (it can't be had here): sends an invoice to the
' tax service. Builds the request XML from RacunType, signs it with the certificate (XML-DSig, enveloped),
' posts it as SOAP to CisUrl and reads the answer. See README.md, "Stand-ins".
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Text
Imports System.Xml
Imports Raverus.FiskalizacijaDEV.PopratneFunkcije
Imports Raverus.FiskalizacijaDEV.Schema

Namespace Raverus.FiskalizacijaDEV

    Public Class CentralniInformacijskiSustav

        ''' <summary>The address of the tax service's invoice endpoint.</summary>
        Public Property CisUrl As String
        ''' <summary>How long to wait for the answer, in milliseconds.</summary>
        Public Property TimeOut As Integer = 10000
        ''' <summary>True: request and answer files get names of their own (message id); False: fixed names.</summary>
        Public Property NazivAutoGeneriranje As Boolean
        ''' <summary>Folder the signed request is saved to; none is saved when empty.</summary>
        Public Property NazivMapeZahtjev As String
        ''' <summary>Folder the answer is saved to; none is saved when empty.</summary>
        Public Property NazivMapeOdgovor As String
        ''' <summary>The answer of the last send when it holds errors instead of a JIR, else Nothing.</summary>
        Public Property OdgovorGreska As XmlDocument

        ''' <summary>
        ''' Signs and sends the invoice. Returns the answer when it carries a JIR. Returns Nothing when the
        ''' answer holds errors (then in OdgovorGreska) or when no answer came (service unreachable or time out).
        ''' </summary>
        Public Function PosaljiRacun(racun As RacunType, certifikat As X509Certificate2) As XmlDocument
            OdgovorGreska = Nothing

            Dim idPoruke As String = Guid.NewGuid().ToString()
            Dim zahtjev As XmlDocument = NapraviZahtjev(racun, idPoruke)
            Potpisi(zahtjev, certifikat)
            Dim omotnica As XmlDocument = UOmotnicu(zahtjev)
            Spremi(omotnica, NazivMapeZahtjev, "RacunZahtjev", idPoruke)

            Dim odgovor As XmlDocument = Posalji(omotnica)
            If odgovor Is Nothing Then Return Nothing
            Spremi(odgovor, NazivMapeOdgovor, "RacunOdgovor", idPoruke)

            If XmlDokumenti.DohvatiJir(odgovor).Length > 0 Then Return odgovor
            OdgovorGreska = odgovor
            Return Nothing
        End Function

        Private Shared Function NapraviZahtjev(racun As RacunType, idPoruke As String) As XmlDocument
            Dim doc As New XmlDocument With {.PreserveWhitespace = True}
            Dim korijen As XmlElement = Element(doc, "RacunZahtjev")
            korijen.SetAttribute("Id", "RacunZahtjev-" & idPoruke)
            doc.AppendChild(korijen)

            Dim zaglavlje As XmlElement = Dodaj(korijen, "Zaglavlje")
            Dodaj(zaglavlje, "IdPoruke", idPoruke)
            Dodaj(zaglavlje, "DatumVrijeme", Razno.FormatirajDatumVrijeme(DateTime.Now))

            Dim r As XmlElement = Dodaj(korijen, "Racun")
            Dodaj(r, "Oib", racun.Oib)
            Dodaj(r, "USustPdv", XmlConvert.ToString(racun.USustPdv))
            Dodaj(r, "DatVrijeme", racun.DatVrijeme)
            Dodaj(r, "OznSlijed", racun.OznSlijed.ToString())
            Dim brRac As XmlElement = Dodaj(r, "BrRac")
            If racun.BrRac IsNot Nothing Then
                Dodaj(brRac, "BrOznRac", racun.BrRac.BrOznRac)
                Dodaj(brRac, "OznPosPr", racun.BrRac.OznPosPr)
                Dodaj(brRac, "OznNapUr", racun.BrRac.OznNapUr)
            End If
            DodajPoreze(r, "Pdv", racun.Pdv)
            DodajPoreze(r, "Pnp", racun.Pnp)
            If racun.OstaliPor IsNot Nothing AndAlso racun.OstaliPor.Count > 0 Then
                Dim ostali As XmlElement = Dodaj(r, "OstaliPor")
                For Each p As PorezOstaloType In racun.OstaliPor
                    Dim porez As XmlElement = Dodaj(ostali, "Porez")
                    Dodaj(porez, "Naziv", p.Naziv)
                    Dodaj(porez, "Stopa", p.Stopa)
                    Dodaj(porez, "Osnovica", p.Osnovica)
                    Dodaj(porez, "Iznos", p.Iznos)
                Next
            End If
            If racun.Naknade IsNot Nothing AndAlso racun.Naknade.Count > 0 Then
                Dim naknade As XmlElement = Dodaj(r, "Naknade")
                For Each n As NaknadaType In racun.Naknade
                    Dim naknada As XmlElement = Dodaj(naknade, "Naknada")
                    Dodaj(naknada, "NazivN", n.NazivN)
                    Dodaj(naknada, "IznosN", n.IznosN)
                Next
            End If
            Dodaj(r, "IznosUkupno", racun.IznosUkupno)
            Dodaj(r, "NacinPlac", racun.NacinPlac.ToString())
            Dodaj(r, "OibOper", racun.OibOper)
            Dodaj(r, "ZastKod", racun.ZastKod)
            Dodaj(r, "NakDost", XmlConvert.ToString(racun.NakDost))
            Return doc
        End Function

        Private Shared Sub DodajPoreze(r As XmlElement, naziv As String, porezi As List(Of PorezType))
            If porezi Is Nothing OrElse porezi.Count = 0 Then Return
            Dim skupina As XmlElement = Dodaj(r, naziv)
            For Each p As PorezType In porezi
                Dim porez As XmlElement = Dodaj(skupina, "Porez")
                Dodaj(porez, "Stopa", p.Stopa)
                Dodaj(porez, "Osnovica", p.Osnovica)
                Dodaj(porez, "Iznos", p.Iznos)
            Next
        End Sub

        Private Shared Function Element(doc As XmlDocument, naziv As String) As XmlElement
            Return doc.CreateElement("tns", naziv, XmlDokumenti.Ns)
        End Function

        Private Shared Function Dodaj(roditelj As XmlElement, naziv As String, Optional tekst As String = Nothing) As XmlElement
            Dim e As XmlElement = Element(roditelj.OwnerDocument, naziv)
            If tekst IsNot Nothing Then e.InnerText = tekst
            roditelj.AppendChild(e)
            Return e
        End Function

        ''' <summary>Enveloped XML signature (RSA-SHA1, exclusive canonicalization) over the request element, with the certificate in KeyInfo.</summary>
        Private Shared Sub Potpisi(zahtjev As XmlDocument, certifikat As X509Certificate2)
            Dim kljuc As System.Security.Cryptography.RSA = certifikat.GetRSAPrivateKey()
            If kljuc Is Nothing Then Throw New System.Security.Cryptography.CryptographicException("Certifikat nema privatni ključ.")
            Dim sx As New SignedXml(zahtjev) With {.SigningKey = kljuc}
            sx.SignedInfo.CanonicalizationMethod = SignedXml.XmlDsigExcC14NTransformUrl
            sx.SignedInfo.SignatureMethod = SignedXml.XmlDsigRSASHA1Url
            Dim ref As New Reference("#" & zahtjev.DocumentElement.GetAttribute("Id")) With {.DigestMethod = SignedXml.XmlDsigSHA1Url}
            ref.AddTransform(New XmlDsigEnvelopedSignatureTransform())
            ref.AddTransform(New XmlDsigExcC14NTransform())
            sx.AddReference(ref)
            Dim ki As New KeyInfo()
            ki.AddClause(New KeyInfoX509Data(certifikat))
            sx.KeyInfo = ki
            sx.ComputeSignature()
            zahtjev.DocumentElement.AppendChild(zahtjev.ImportNode(sx.GetXml(), True))
        End Sub

        Private Shared Function UOmotnicu(zahtjev As XmlDocument) As XmlDocument
            Dim doc As New XmlDocument With {.PreserveWhitespace = True}
            Dim envelope As XmlElement = doc.CreateElement("soapenv", "Envelope", XmlDokumenti.SoapNs)
            doc.AppendChild(envelope)
            Dim body As XmlElement = doc.CreateElement("soapenv", "Body", XmlDokumenti.SoapNs)
            envelope.AppendChild(body)
            body.AppendChild(doc.ImportNode(zahtjev.DocumentElement, True))
            Return doc
        End Function

        ''' <summary>Posts the envelope; returns the answer document, or Nothing when no answer came.</summary>
        Private Function Posalji(omotnica As XmlDocument) As XmlDocument
            ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls12
            Dim zahtjev As HttpWebRequest = DirectCast(WebRequest.Create(CisUrl), HttpWebRequest)
            zahtjev.Method = "POST"
            zahtjev.ContentType = "text/xml; charset=utf-8"
            zahtjev.Headers.Add("SOAPAction", "http://e-porezna.porezna-uprava.hr/fiskalizacija/2012/services/FiskalizacijaService/racuni")
            zahtjev.Timeout = TimeOut
            zahtjev.ReadWriteTimeout = TimeOut
            Dim tijelo As Byte() = UBajtove(omotnica)
            Dim odgovor As HttpWebResponse
            Try
                zahtjev.ContentLength = tijelo.Length
                Using s As Stream = zahtjev.GetRequestStream()
                    s.Write(tijelo, 0, tijelo.Length)
                End Using
                odgovor = DirectCast(zahtjev.GetResponse(), HttpWebResponse)
            Catch ex As WebException When ex.Response IsNot Nothing
                ' An error status (SOAP fault) still carries the answer to read.
                odgovor = DirectCast(ex.Response, HttpWebResponse)
            Catch ex As WebException
                Return Nothing
            End Try
            Using odgovor
                Using s As Stream = odgovor.GetResponseStream()
                    Dim doc As New XmlDocument With {.PreserveWhitespace = True}
                    doc.Load(s)
                    Return doc
                End Using
            End Using
        End Function

        Private Shared Function UBajtove(doc As XmlDocument) As Byte()
            Using ms As New MemoryStream()
                Using w As XmlWriter = XmlWriter.Create(ms, New XmlWriterSettings With {.Encoding = New UTF8Encoding(False), .Indent = False})
                    doc.Save(w)
                End Using
                Return ms.ToArray()
            End Using
        End Function

        Private Sub Spremi(doc As XmlDocument, mapa As String, vrsta As String, idPoruke As String)
            If String.IsNullOrEmpty(mapa) Then Return
            Directory.CreateDirectory(mapa)
            Dim ime As String = If(NazivAutoGeneriranje, vrsta & "_" & idPoruke & ".xml", vrsta & ".xml")
            File.WriteAllBytes(Path.Combine(mapa, ime), UBajtove(doc))
        End Sub

    End Class

End Namespace
