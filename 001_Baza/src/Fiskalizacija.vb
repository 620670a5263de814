Imports System.Data.SQLite
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' The fiscalization of the current company (kFiskalizacija): which invoices are fiscalized
''' (wholesale 0, retail 1, advance 2), the business unit and the device that mark them, their
''' numbering, and the certificate that signs them. The values come from bOpcijeTvrtka; the tax
''' service's address may be named by the element FiskalizacijaUrl of the local settings file.
''' </summary>
Public Class Fiskalizacija

    ''' <summary>
    ''' The certificate file (PKCS#12) and its password; loaded once, on the first use.
    ''' </summary>
    Public Class Certifikat
        Public Property Putanja As String = String.Empty
        Public Property Lozinka As String = String.Empty
        Private _Instanca As X509Certificate2

        Public Function GetCertificateInstance() As X509Certificate2
            If _Instanca Is Nothing Then
                _Instanca = New X509Certificate2(Putanja, Lozinka, X509KeyStorageFlags.Exportable)
            End If
            Return _Instanca
        End Function
    End Class

    Public Property FiskalCertifikat As Certifikat

    ''' <summary>
    ''' The tax service's address when a setting names it; empty leaves the choice between the test
    ''' and the production service to the certificate (FiskalizacijaRacun).
    ''' </summary>
    Public Property CisUrl As String = String.Empty

    Public Sub New()
        FiskalCertifikat = New Certifikat With {.Putanja = bOpcijeTvrtka.eUserCertifikatePath, .Lozinka = bOpcijeTvrtka.eRacuniCertifikatePass}
        If bOpcijeLokalno IsNot Nothing AndAlso IO.File.Exists(bOpcijeLokalno.SettingsFile) Then
            Dim xmlDok As New Xml.XmlDocument
            xmlDok.Load(bOpcijeLokalno.SettingsFile)
            Dim node As Xml.XmlNode = xmlDok.DocumentElement.SelectSingleNode("FiskalizacijaUrl")
            If node IsNot Nothing Then CisUrl = node.InnerText.Trim
        End If
    End Sub

    Public ReadOnly Property FiskalizacijaVeleprodaja As Boolean
        Get
            Return bOpcijeTvrtka.FiskalizacijaNumeracijaVeleprodaja
        End Get
    End Property

    Public ReadOnly Property FiskalizacijaMaloprodaja As Boolean
        Get
            Return bOpcijeTvrtka.FiskalizacijaNumeracijaMaloprodaja
        End Get
    End Property

    Public ReadOnly Property FiskalizacijaAvans As Boolean
        Get
            Return bOpcijeTvrtka.FiskalizacijaNumeracijaAvans
        End Get
    End Property

    ''' <summary>The company is in the VAT system when it has a VAT ID.</summary>
    Public ReadOnly Property PoslovniSubjekt_PDV As Boolean
        Get
            Return bOpcijeTvrtka.PDV_ID.Trim.Length > 0
        End Get
    End Property

    ''' <summary>True when a business unit is named for at least one kind of invoice.</summary>
    Public ReadOnly Property JePoslovnaJedinicaPostavljena As Boolean
        Get
            Return DajOznakaPoslovnaJedinica(0).Length > 0 OrElse DajOznakaPoslovnaJedinica(1).Length > 0 OrElse DajOznakaPoslovnaJedinica(2).Length > 0
        End Get
    End Property

    Public Function DajOznakaPoslovnaJedinica(ByVal VrstaRacun As Integer) As String
        Select Case VrstaRacun
            Case 0 : Return bOpcijeTvrtka.FakturaNazivPoslovneVeleprodaja.Trim
            Case 1 : Return bOpcijeTvrtka.FakturaNazivPoslovneMaloprodaja.Trim
            Case Else : Return bOpcijeTvrtka.FakturaNazivPoslovnePredujmovi.Trim
        End Select
    End Function

    Public Function DajOznakaNaplatniUredjaj(ByVal VrstaRacun As Integer) As String
        Select Case VrstaRacun
            Case 0 : Return bOpcijeTvrtka.FakturaBrojUredjajaVeleprodaja.Trim
            Case 1 : Return bOpcijeTvrtka.FakturaBrojUredjajaMaloprodaja.Trim
            Case Else : Return bOpcijeTvrtka.FakturaBrojUredjajaPredujmovi.Trim
        End Select
    End Function

    ''' <summary>A certificate of the tax service's demo authority selects its test service.</summary>
    Public Function JeCertifikatDemo() As Boolean
        Return FiskalCertifikat.GetCertificateInstance().Issuer.ToUpperInvariant.Contains("DEMO")
    End Function

    ''' <summary>
    ''' The documents of one kind in the year of the date, from the start of fiscal numbering when
    ''' the numbering starts again from one.
    ''' </summary>
    Private Function DajUvjet(ByVal VrstaRacun As Integer, ByVal Datum As Date, ByVal cmd As SQLiteCommand) As String
        Dim tablica As String = "Fakture"
        Dim numeracija As Boolean = FiskalizacijaVeleprodaja
        If VrstaRacun = 1 Then
            tablica = "FaktureMalo"
            numeracija = FiskalizacijaMaloprodaja
        ElseIf VrstaRacun = 2 Then
            tablica = "AvansRacun"
            numeracija = FiskalizacijaAvans
        End If
        Dim uvjet As String = " FROM " & tablica & " WHERE strftime('%Y',Datum) = @Godina"
        cmd.Parameters.AddWithValue("@Godina", Datum.Year.ToString)
        If bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaOdJedan AndAlso numeracija Then
            uvjet &= " AND Datum >= @Pocetak"
            cmd.Parameters.AddWithValue("@Pocetak", bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaDatum)
        End If
        Return uvjet
    End Function

    ''' <summary>The next invoice number of the kind in the date's year (1 for the first).</summary>
    Public Function DajBrojRacuna(ByVal VrstaRacun As Integer, ByVal Datum As Date) As Integer
        Using cn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            cn.Open()
            Dim cmd As New SQLiteCommand(String.Empty, cn)
            cmd.CommandText = "SELECT IFNULL(MAX(Broj), 0) + 1" & DajUvjet(VrstaRacun, Datum, cmd)
            Return CInt(cmd.ExecuteScalar)
        End Using
    End Function

    ''' <summary>True when no invoice of the kind holds the number in the date's year.</summary>
    Public Function ProvijeraBrojRacuna(ByVal VrstaRacun As Integer, ByVal Broj As Integer, ByVal Datum As Date) As Boolean
        Using cn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            cn.Open()
            Dim cmd As New SQLiteCommand(String.Empty, cn)
            cmd.CommandText = "SELECT COUNT(*)" & DajUvjet(VrstaRacun, Datum, cmd) & " AND Broj = @Broj"
            cmd.Parameters.AddWithValue("@Broj", Broj)
            Return CInt(cmd.ExecuteScalar) = 0
        End Using
    End Function

End Class
