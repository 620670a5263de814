' STAND-IN: this is not the tax service. It stands in for the tax service's invoice endpoint, which can't be
' had here, so that runs and tests of fiscalization stay on this machine. It listens on 127.0.0.1 at the port
' given on the command line, reads each posted SOAP invoice request, checks that it is well formed and signed
' (the XML signature must verify with the certificate it carries and cover the request element) and that the
' required fields are present in their form, and answers with a new JIR (a fresh GUID), or with errors naming
' what is wrong. See README.md, "Stand-ins".
'   Start: mono PoreznaUpravaStandIn.exe PORT      Client URL: http://127.0.0.1:PORT/FiskalizacijaService
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml

Module Program

    Private Const Ns As String = "http://www.apis-it.hr/fin/2012/types/f73"
    Private Const SoapNs As String = "http://schemas.xmlsoap.org/soap/envelope/"
    Private Const OblikVremena As String = "dd.MM.yyyy'T'HH:mm:ss"

    Function Main(args As String()) As Integer
        Dim port As Integer
        If args.Length < 1 OrElse Not Integer.TryParse(args(0), port) OrElse port < 1 OrElse port > 65535 Then
            Console.Error.WriteLine("Usage: PoreznaUpravaStandIn PORT")
            Return 2
        End If
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port.ToString(CultureInfo.InvariantCulture) & "/")
        listener.Start()
        Console.WriteLine("Tax service stand-in listening on http://127.0.0.1:" & port.ToString(CultureInfo.InvariantCulture) & "/")
        Do
            Dim ctx As HttpListenerContext = listener.GetContext()
            Try
                Obradi(ctx)
            Catch ex As Exception
                Console.Error.WriteLine("Error: " & ex.Message)
                Try
                    ctx.Response.Abort()
                Catch
                End Try
            End Try
        Loop
    End Function

    Private Sub Obradi(ctx As HttpListenerContext)
        If ctx.Request.HttpMethod <> "POST" Then
            Odgovori(ctx, 405, Fault("soapenv:Client", "Samo POST zahtjevi."))
            Return
        End If
        Dim doc As New XmlDocument With {.PreserveWhitespace = True}
        Try
            Using s As Stream = ctx.Request.InputStream
                doc.Load(s)
            End Using
        Catch ex As XmlException
            Console.WriteLine("Rejected: not XML (" & ex.Message & ")")
            Odgovori(ctx, 500, Fault("soapenv:Client", "Zahtjev nije ispravan XML: " & ex.Message))
            Return
        End Try

        Dim zahtjev As XmlElement = Nothing
        If doc.DocumentElement.LocalName = "Envelope" AndAlso doc.DocumentElement.NamespaceURI = SoapNs Then
            Dim body As XmlElement = Dijete(doc.DocumentElement, "Body", SoapNs)
            If body IsNot Nothing Then zahtjev = Dijete(body, "RacunZahtjev", Ns)
        End If
        If zahtjev Is Nothing Then
            Console.WriteLine("Rejected: no RacunZahtjev in a SOAP body")
            Odgovori(ctx, 500, Fault("soapenv:Client", "Zahtjev nije SOAP omotnica s elementom RacunZahtjev."))
            Return
        End If

        Dim idPoruke As String = Tekst(zahtjev, "Zaglavlje", "IdPoruke")
        Dim greske As New List(Of String())
        Dim greskaPotpisa As String = ProvjeriPotpis(zahtjev)
        If greskaPotpisa IsNot Nothing Then greske.Add({"s004", "Neispravan digitalni potpis: " & greskaPotpisa})
        Dim neispravna As List(Of String) = ProvjeriPolja(zahtjev)
        If neispravna.Count > 0 Then greske.Add({"s001", "Poruka nije u skladu sa shemom; nedostaje ili je neispravno: " & String.Join(", ", neispravna)})

        If greske.Count > 0 Then
            Console.WriteLine("Rejected " & If(idPoruke, "?") & ": " & String.Join(" | ", greske.Select(Function(g) g(0) & " " & g(1))))
            Odgovori(ctx, 200, RacunOdgovor(idPoruke, Nothing, greske))
        Else
            Dim jir As String = Guid.NewGuid().ToString()
            Console.WriteLine("Accepted " & idPoruke & ": JIR " & jir)
            Odgovori(ctx, 200, RacunOdgovor(idPoruke, jir, Nothing))
        End If
    End Sub

    ''' <summary>Nothing when the enveloped signature covers the request element and verifies with the certificate it carries; else what is wrong.</summary>
    Private Function ProvjeriPotpis(zahtjev As XmlElement) As String
        Dim potpis As XmlElement = Dijete(zahtjev, "Signature", SignedXml.XmlDsigNamespaceUrl)
        If potpis Is Nothing Then Return "zahtjev nije potpisan"
        Dim id As String = zahtjev.GetAttribute("Id")
        If id.Length = 0 Then Return "RacunZahtjev nema atribut Id"
        Try
            Dim sx As New SignedXml(zahtjev)
            sx.LoadXml(potpis)
            If sx.SignedInfo.References.Count <> 1 OrElse DirectCast(sx.SignedInfo.References(0), Reference).Uri <> "#" & id Then
                Return "potpis ne pokriva element RacunZahtjev"
            End If
            Dim certifikat As X509Certificate2 = Nothing
            If sx.KeyInfo IsNot Nothing Then
                For Each dio As Object In sx.KeyInfo
                    Dim x509 As KeyInfoX509Data = TryCast(dio, KeyInfoX509Data)
                    If x509 IsNot Nothing AndAlso x509.Certificates IsNot Nothing AndAlso x509.Certificates.Count > 0 Then
                        certifikat = New X509Certificate2(DirectCast(x509.Certificates(0), X509Certificate))
                        Exit For
                    End If
                Next
            End If
            If certifikat Is Nothing Then Return "potpis ne nosi certifikat (KeyInfo/X509Data)"
            ' With True, CheckSignature checks only the signature against the key of the
            ' certificate the request carries, not that certificate's chain or validity, so any
            ' self-made certificate passes here. The tax service accepts only certificates issued
            ' for fiscalization.
            If Not sx.CheckSignature(certifikat, True) Then Return "potpis se ne slaže s porukom ili certifikatom"
        Catch ex As Exception
            Return ex.Message
        End Try
        Return Nothing
    End Function

    ''' <summary>The names of the required fields that are missing or not in their form.</summary>
    Private Function ProvjeriPolja(zahtjev As XmlElement) As List(Of String)
        Dim krivo As New List(Of String)
        Dim iznos As String = "-?\d{1,15}\.\d{2}"
        Provjeri(zahtjev, krivo, "[0-9a-fA-F]{8}-[0-9a-fA-F]{4}-[0-9a-fA-F]{4}-[0-9a-fA-F]{4}-[0-9a-fA-F]{12}", "Zaglavlje", "IdPoruke")
        Provjeri(zahtjev, krivo, "\d{2}\.\d{2}\.\d{4}T\d{2}:\d{2}:\d{2}", "Zaglavlje", "DatumVrijeme")
        Provjeri(zahtjev, krivo, "\d{11}", "Racun", "Oib")
        Provjeri(zahtjev, krivo, "true|false", "Racun", "USustPdv")
        Provjeri(zahtjev, krivo, "\d{2}\.\d{2}\.\d{4}T\d{2}:\d{2}:\d{2}", "Racun", "DatVrijeme")
        Provjeri(zahtjev, krivo, "N|P", "Racun", "OznSlijed")
        Provjeri(zahtjev, krivo, "\d{1,20}", "Racun", "BrRac", "BrOznRac")
        Provjeri(zahtjev, krivo, "[0-9a-zA-Z]{1,20}", "Racun", "BrRac", "OznPosPr")
        Provjeri(zahtjev, krivo, "\d{1,20}", "Racun", "BrRac", "OznNapUr")
        Provjeri(zahtjev, krivo, iznos, "Racun", "IznosUkupno")
        Provjeri(zahtjev, krivo, "G|K|C|T|O", "Racun", "NacinPlac")
        Provjeri(zahtjev, krivo, "\d{11}", "Racun", "OibOper")
        Provjeri(zahtjev, krivo, "[0-9a-f]{32}", "Racun", "ZastKod")
        Provjeri(zahtjev, krivo, "true|false", "Racun", "NakDost")
        ' The issue time must be a real date and time, not only in its form.
        Dim dt As DateTime
        Dim vrijeme As String = Tekst(zahtjev, "Racun", "DatVrijeme")
        If vrijeme IsNot Nothing AndAlso Not krivo.Contains("Racun/DatVrijeme") AndAlso Not DateTime.TryParseExact(vrijeme, OblikVremena, CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then krivo.Add("Racun/DatVrijeme")
        ' Each tax, fee and other tax that is there must be complete.
        Dim racun As XmlElement = Dijete(zahtjev, "Racun", Ns)
        If racun IsNot Nothing Then
            For Each skupina As String In {"Pdv", "Pnp", "OstaliPor"}
                Dim s As XmlElement = Dijete(racun, skupina, Ns)
                If s Is Nothing Then Continue For
                For Each porez As XmlElement In s.GetElementsByTagName("Porez", Ns)
                    For Each polje As String In If(skupina = "OstaliPor", {"Naziv", "Stopa", "Osnovica", "Iznos"}, {"Stopa", "Osnovica", "Iznos"})
                        Dim e As XmlElement = Dijete(porez, polje, Ns)
                        Dim dobro As Boolean = e IsNot Nothing AndAlso If(polje = "Naziv", e.InnerText.Trim().Length > 0, Regex.IsMatch(e.InnerText, "^" & iznos & "$"))
                        If Not dobro Then krivo.Add("Racun/" & skupina & "/Porez/" & polje)
                    Next
                Next
            Next
            Dim naknade As XmlElement = Dijete(racun, "Naknade", Ns)
            If naknade IsNot Nothing Then
                For Each n As XmlElement In naknade.GetElementsByTagName("Naknada", Ns)
                    Dim naziv As XmlElement = Dijete(n, "NazivN", Ns)
                    Dim izn As XmlElement = Dijete(n, "IznosN", Ns)
                    If naziv Is Nothing OrElse naziv.InnerText.Trim().Length = 0 Then krivo.Add("Racun/Naknade/Naknada/NazivN")
                    If izn Is Nothing OrElse Not Regex.IsMatch(izn.InnerText, "^" & iznos & "$") Then krivo.Add("Racun/Naknade/Naknada/IznosN")
                Next
            End If
        End If
        Return krivo.Distinct().ToList()
    End Function

    Private Sub Provjeri(zahtjev As XmlElement, krivo As List(Of String), uzorak As String, ParamArray put As String())
        Dim t As String = Tekst(zahtjev, put)
        If t Is Nothing OrElse Not Regex.IsMatch(t, "^(" & uzorak & ")$") Then krivo.Add(String.Join("/", put))
    End Sub

    ''' <summary>
    ''' The answer built here carries no XML signature, while the tax service signs its
    ''' RacunOdgovor, so a client that verifies the answer's signature finds none to check.
    ''' </summary>
    Private Function RacunOdgovor(idPoruke As String, jir As String, greske As List(Of String())) As XmlDocument
        Dim doc As New XmlDocument()
        Dim odgovor As XmlElement = doc.CreateElement("tns", "RacunOdgovor", Ns)
        odgovor.SetAttribute("Id", "RacunOdgovor-" & Guid.NewGuid().ToString())
        SoapTijelo(doc).AppendChild(odgovor)
        Dim zaglavlje As XmlElement = Dodaj(odgovor, "Zaglavlje", Nothing)
        Dodaj(zaglavlje, "IdPoruke", If(idPoruke, ""))
        Dodaj(zaglavlje, "DatumVrijeme", DateTime.Now.ToString(OblikVremena, CultureInfo.InvariantCulture))
        If jir IsNot Nothing Then Dodaj(odgovor, "Jir", jir)
        If greske IsNot Nothing Then
            Dim g As XmlElement = Dodaj(odgovor, "Greske", Nothing)
            For Each gr As String() In greske
                Dim e As XmlElement = Dodaj(g, "Greska", Nothing)
                Dodaj(e, "SifraGreske", gr(0))
                Dodaj(e, "PorukaGreske", gr(1))
            Next
        End If
        Return doc
    End Function

    Private Function SoapTijelo(doc As XmlDocument) As XmlElement
        Dim envelope As XmlElement = doc.CreateElement("soapenv", "Envelope", SoapNs)
        doc.AppendChild(envelope)
        Return DirectCast(envelope.AppendChild(doc.CreateElement("soapenv", "Body", SoapNs)), XmlElement)
    End Function

    Private Function Fault(kod As String, poruka As String) As XmlDocument
        Dim doc As New XmlDocument()
        Dim f As XmlElement = doc.CreateElement("soapenv", "Fault", SoapNs)
        SoapTijelo(doc).AppendChild(f)
        f.AppendChild(doc.CreateElement("faultcode")).InnerText = kod
        f.AppendChild(doc.CreateElement("faultstring")).InnerText = poruka
        Return doc
    End Function

    Private Function Dodaj(roditelj As XmlElement, naziv As String, tekst As String) As XmlElement
        Dim e As XmlElement = roditelj.OwnerDocument.CreateElement("tns", naziv, Ns)
        If tekst IsNot Nothing Then e.InnerText = tekst
        roditelj.AppendChild(e)
        Return e
    End Function

    Private Function Dijete(roditelj As XmlElement, naziv As String, prostor As String) As XmlElement
        For Each n As XmlNode In roditelj.ChildNodes
            If n.NodeType = XmlNodeType.Element AndAlso n.LocalName = naziv AndAlso n.NamespaceURI = prostor Then Return DirectCast(n, XmlElement)
        Next
        Return Nothing
    End Function

    ''' <summary>The trimmed text at the path of child elements, or Nothing when one is missing.</summary>
    Private Function Tekst(korijen As XmlElement, ParamArray put As String()) As String
        Dim e As XmlElement = korijen
        For Each naziv As String In put
            e = Dijete(e, naziv, Ns)
            If e Is Nothing Then Return Nothing
        Next
        Return e.InnerText.Trim()
    End Function

    Private Sub Odgovori(ctx As HttpListenerContext, status As Integer, doc As XmlDocument)
        Dim bajtovi As Byte()
        Using ms As New MemoryStream()
            Using w As XmlWriter = XmlWriter.Create(ms, New XmlWriterSettings With {.Encoding = New UTF8Encoding(False)})
                doc.Save(w)
            End Using
            bajtovi = ms.ToArray()
        End Using
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = "text/xml; charset=utf-8"
        ctx.Response.ContentLength64 = bajtovi.Length
        ctx.Response.OutputStream.Write(bajtovi, 0, bajtovi.Length)
        ctx.Response.Close()
    End Sub

End Module
