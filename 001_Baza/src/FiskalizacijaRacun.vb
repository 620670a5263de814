' Builds one invoice request for the fiscalization service, sends it, and records the outcome in
' the SQLite table FiskalizacijaRacuni. Callers fill the scalar properties and the payment and
' sequence types, add tax lines through addPDV, addPNP, addNaknade and addOstaliPorezi, and then
' call Fiskaliziraj. Fiskaliziraj copies the properties into MojRacunType, computes ZastKod with
' the fiscal certificate, posts the request and reads the reply into the JIR, OdgovorPorezna and
' DatumOdgovorPorezna fields. It then hands off to SpremiRacunFiskalizacija or
' SpremiRacunNeuspjelaFiskalizacija. Both of those upsert a row keyed by IDRacun and VrstaRacun
' from the same private fields.
Option Compare Text

Imports System.Data.SQLite

''' <summary>
''' State is shared through the private fields. Fiskaliziraj writes ZK, JIR, OdgovorPorezna and
''' DatumOdgovorPorezna, and the two save methods read them back, so the save methods depend on
''' Fiskaliziraj having run first.
''' </summary>
Public Class FiskalizacijaRacun
    Public Property MojRacunType As Raverus.FiskalizacijaDEV.Schema.RacunType
        Get
            Return _MojRacunType
        End Get
        Set(value As Raverus.FiskalizacijaDEV.Schema.RacunType)
            _MojRacunType = value
        End Set
    End Property
    ''' <summary>
    ''' Created eagerly, so the add methods and Fiskaliziraj write into this same instance, and tax
    ''' lines added before the call are sent with it. Reusing one object for a second invoice would
    ''' carry the earlier tax lists and totals over.
    ''' </summary>
    Private _MojRacunType As Raverus.FiskalizacijaDEV.Schema.RacunType = New Raverus.FiskalizacijaDEV.Schema.RacunType

    Public Property MojRacunOdgovorType As Raverus.FiskalizacijaDEV.Schema.RacunOdgovor
        Get
            Return _MojRacunOdgovorType
        End Get
        Set(value As Raverus.FiskalizacijaDEV.Schema.RacunOdgovor)
            _MojRacunOdgovorType = value
        End Set
    End Property
    Private _MojRacunOdgovorType As Raverus.FiskalizacijaDEV.Schema.RacunOdgovor = New Raverus.FiskalizacijaDEV.Schema.RacunOdgovor
    Public Property MojBrojRacunaType As Raverus.FiskalizacijaDEV.Schema.BrojRacunaType
        Get
            Return _MojBrojRacunaType
        End Get
        Set(value As Raverus.FiskalizacijaDEV.Schema.BrojRacunaType)
            _MojBrojRacunaType = value
        End Set
    End Property
    ''' <summary>
    ''' Fiskaliziraj fills BrOznRac, OznNapUr and OznPosPr on this instance and attaches it as
    ''' MojRacunType.BrRac. Both save methods later read the two labels back through BrRac.
    ''' </summary>
    Private _MojBrojRacunaType As Raverus.FiskalizacijaDEV.Schema.BrojRacunaType = New Raverus.FiskalizacijaDEV.Schema.BrojRacunaType
    Public Property MojNacinPlacanjaType As Raverus.FiskalizacijaDEV.Schema.NacinPlacanjaType
        Get
            Return _MojNacinPlacanjaType
        End Get
        Set(value As Raverus.FiskalizacijaDEV.Schema.NacinPlacanjaType)
            _MojNacinPlacanjaType = value
        End Set
    End Property
    ''' <summary>
    ''' Has no default, so it stays Nothing unless the caller sets it before Fiskaliziraj, which
    ''' passes it to NacinPlac as is.
    ''' </summary>
    Private _MojNacinPlacanjaType As Raverus.FiskalizacijaDEV.Schema.NacinPlacanjaType

    Public Property MojOznakaSlijednostiType As Raverus.FiskalizacijaDEV.Schema.OznakaSlijednostiType
        Get
            Return _MojOznakaSlijednostiType
        End Get
        Set(value As Raverus.FiskalizacijaDEV.Schema.OznakaSlijednostiType)
            _MojOznakaSlijednostiType = value
        End Set
    End Property
    ''' <summary>
    ''' Like MojNacinPlacanjaType, it starts as Nothing and is assigned to OznSlijed unchanged.
    ''' </summary>
    Private _MojOznakaSlijednostiType As Raverus.FiskalizacijaDEV.Schema.OznakaSlijednostiType
    ''' <summary>
    ''' Together with VrstaRacun this forms the lookup key for the FiskalizacijaRacuni row, so a
    ''' repeated call for the same pair updates one row instead of adding another.
    ''' </summary>
    Public Property IDRacun As Integer
        Get
            Return _IDRacun
        End Get
        Set(value As Integer)
            _IDRacun = value
        End Set
    End Property

    Private _IDRacun As Integer
    ''' <summary>
    ''' Besides being part of the row key, this selects the device and premises labels through
    ''' kFiskalizacija.
    ''' </summary>
    Public Property VrstaRacun As Integer
        Get
            Return _VrstaRacun
        End Get
        Set(value As Integer)
            _VrstaRacun = value
        End Set
    End Property

    Private _VrstaRacun As Integer
    Public Property DatumRacun As Date
        Get
            Return _DatumRacun
        End Get
        Set(value As Date)
            _DatumRacun = value
        End Set
    End Property

    Private _DatumRacun As Date
    Public Property OIB As String
        Get
            Return _OIB
        End Get
        Set(value As String)
            _OIB = value
        End Set
    End Property

    Private _OIB As String

    Public Property USustavuPDV As Boolean
        Get
            Return _USustavuPDV
        End Get
        Set(value As Boolean)
            _USustavuPDV = value
        End Set
    End Property

    Private _USustavuPDV As Boolean

    Public Property OIBOperater As String
        Get
            Return _OIBOperater
        End Get
        Set(value As String)
            _OIBOperater = value
        End Set
    End Property

    Private _OIBOperater As String
    Public Property OznakaPlacanja As String
        Get
            Return _OznakaPlacanja
        End Get
        Set(value As String)
            _OznakaPlacanja = value
        End Set
    End Property

    Private _OznakaPlacanja As String

    Public Property OznakaSlijednosti As String
        Get
            Return _OznakaSlijednosti
        End Get
        Set(value As String)
            _OznakaSlijednosti = value
        End Set
    End Property

    Private _OznakaSlijednosti As String
    ''' <summary>
    ''' Sent as text through ToString (for example 57 becomes "57") and stored as an integer column.
    ''' </summary>
    Public Property BrojRacun As Integer
        Get
            Return _BrojRacun
        End Get
        Set(value As Integer)
            _BrojRacun = value
        End Set
    End Property

    Private _BrojRacun As Integer

    Public Property PoslovnaJedinca As String
        Get
            Return _PoslovnaJedinca
        End Get
        Set(value As String)
            _PoslovnaJedinca = value
        End Set
    End Property
    Private _PoslovnaJedinca As String

    Public Property NaplatniUredjaj As String
        Get
            Return _NaplatniUredjaj
        End Get
        Set(value As String)
            _NaplatniUredjaj = value
        End Set
    End Property
    Private _NaplatniUredjaj As String

    ''' <summary>
    ''' Sent as NakDost and written to the NaknadnaDostava column by both save paths, including the
    ''' failure update.
    ''' </summary>
    Public Property NaknadnaDostava As Boolean
        Get
            Return _NaknadnaDostava
        End Get
        Set(value As Boolean)
            _NaknadnaDostava = value
        End Set
    End Property

    Private _NaknadnaDostava As Boolean

    ''' <summary>
    ''' Set by Fiskaliziraj from the computed ZastKod before sending, so the failure path stores it
    ''' too. It is not set when an exception is thrown before the computation.
    ''' </summary>
    Public Property ZK As String
        Get
            Return _ZK
        End Get
        Set(value As String)
            _ZK = value
        End Set
    End Property

    Private _ZK As String

    ''' <summary>
    ''' Cleared when no reply document comes back, and otherwise read from the reply by DohvatiJir.
    ''' If an exception is thrown first, it keeps its previous value.
    ''' </summary>
    Public Property JIR As String
        Get
            Return _JIR
        End Get
        Set(value As String)
            _JIR = value
        End Set
    End Property
    Private _JIR As String

    ''' <summary>
    ''' Holds the reply XML after success or the error XML after a failure with an error document.
    ''' It is left unchanged when the send returns nothing and cis has no error document.
    ''' </summary>
    Public Property OdgovorPorezna As String
        Get
            Return _OdgovorPorezna
        End Get
        Set(value As String)
            _OdgovorPorezna = value
        End Set
    End Property

    Private _OdgovorPorezna As String

    ''' <summary>
    ''' Set to the local clock on failure, or parsed from the reply time on success.
    ''' </summary>
    Public Property DatumOdgovorPorezna As Date
        Get
            Return _DatumOdgovorPorezna
        End Get
        Set(value As Date)
            _DatumOdgovorPorezna = value
        End Set
    End Property

    Private _DatumOdgovorPorezna As Date

    ''' <summary>
    ''' Returns True only when the service returned a reply document. The result of saving to the
    ''' database does not affect the return value. Any exception ends with a message box and False,
    ''' and no row is written.
    ''' </summary>
    Public Function Fiskaliziraj() As Boolean

        ' The request and reply folders are created only when the parent Fiskalizacija folder is
        ' missing.
        If (IO.Directory.Exists(bOpcijeLokalno.DatabaseTvrtkaDirectory & "/Fiskalizacija") = False) Then
            IO.Directory.CreateDirectory(bOpcijeLokalno.DatabaseTvrtkaDirectory & "/Fiskalizacija")
            IO.Directory.CreateDirectory(bOpcijeLokalno.DatabaseTvrtkaDirectory & "/Fiskalizacija/OUT")
            IO.Directory.CreateDirectory(bOpcijeLokalno.DatabaseTvrtkaDirectory & "/Fiskalizacija/IN")
        End If

        ' Starts False, and only the branch that receives a reply document sets it.
        Dim success As Boolean

        ' Invoice number parts: the number as text, plus the device and premises labels looked up
        ' by VrstaRacun. The save methods later write these same labels to the table.
        MojBrojRacunaType.BrOznRac = BrojRacun.ToString
        MojBrojRacunaType.OznNapUr = kFiskalizacija.DajOznakaNaplatniUredjaj(VrstaRacun)
        MojBrojRacunaType.OznPosPr = kFiskalizacija.DajOznakaPoslovnaJedinica(VrstaRacun)

        MojRacunType.BrRac = MojBrojRacunaType

        ' DatVrijeme is stored as library-formatted text, and that same text is fed into the
        ' ZastKod computation below so the two match.
        MojRacunType.DatVrijeme = Raverus.FiskalizacijaDEV.PopratneFunkcije.Razno.FormatirajDatumVrijeme(DatumRacun)
        MojRacunType.NakDost = NaknadnaDostava
        MojRacunType.USustPdv = kFiskalizacija.PoslovniSubjekt_PDV
        MojRacunType.Oib = _OIB
        MojRacunType.OibOper = _OIBOperater
        MojRacunType.NacinPlac = MojNacinPlacanjaType
        MojRacunType.OznSlijed = MojOznakaSlijednostiType

        Try

            ' Read before sending because the endpoint depends on whether the certificate is a
            ' demo one.
            Dim DEMO_CERTIFIKAT_SERIAL As Boolean = kFiskalizacija.JeCertifikatDemo()

            ' Uses values already placed on MojRacunType, so BrRac and DatVrijeme must be assigned
            ' before this line. IznosUkupno is not set anywhere in this class, so it has to be on
            ' MojRacunType already.
            MojRacunType.ZastKod = Raverus.FiskalizacijaDEV.PopratneFunkcije.Razno.ZastitniKodIzracun(kFiskalizacija.FiskalCertifikat.GetCertificateInstance(), _OIB, MojRacunType.DatVrijeme, MojRacunType.BrRac.BrOznRac, MojRacunType.BrRac.OznPosPr, MojRacunType.BrRac.OznNapUr, MojRacunType.IznosUkupno)

            _ZK = MojRacunType.ZastKod

            Dim cis As New Raverus.FiskalizacijaDEV.CentralniInformacijskiSustav

            cis.NazivAutoGeneriranje = True
            ' cis is given the OUT folder for request files and the IN folder for reply files,
            ' with names generated automatically.
            cis.NazivMapeZahtjev = bOpcijeLokalno.DatabaseTvrtkaDirectory & "/Fiskalizacija/OUT"
            cis.NazivMapeOdgovor = bOpcijeLokalno.DatabaseTvrtkaDirectory & "/Fiskalizacija/IN"

            ' A demo certificate selects the test endpoint and any other certificate selects the
            ' production one. A non-empty kFiskalizacija.CisUrl then overrides both choices.
            If DEMO_CERTIFIKAT_SERIAL = True Then
                cis.CisUrl = "https://cistest.apis-it.hr:8449/FiskalizacijaServiceTest"

            Else
                cis.CisUrl = "https://cis.porezna-uprava.hr:8449/FiskalizacijaService"

            End If

            If kFiskalizacija.CisUrl.Length > 0 Then cis.CisUrl = kFiskalizacija.CisUrl
            cis.TimeOut = 10000
            ' A Nothing result is handled as a failure below, and cis.OdgovorGreska is then
            ' checked for an error document.
            Dim o As Xml.XmlDocument = cis.PosaljiRacun(MojRacunType, kFiskalizacija.FiskalCertifikat.GetCertificateInstance())

            If (o Is Nothing) Then

                ' On failure the response time is the local clock, and JIR is cleared so the
                ' failure row does not keep an old value.
                DatumOdgovorPorezna = Now
                _JIR = String.Empty

                If (cis.OdgovorGreska IsNot Nothing) Then

                    ' The readable message is only shown to the user, while the raw error XML is
                    ' what gets stored.
                    Dim GreskaOpisa As String = Raverus.FiskalizacijaDEV.PopratneFunkcije.XmlDokumenti.DohvatiPorukuGreske(cis.OdgovorGreska, Raverus.FiskalizacijaDEV.PopratneFunkcije.TipDokumentaEnum.RacunOdgovor)

                    _OdgovorPorezna = cis.OdgovorGreska.InnerXml

                    MsgBox("Došlo je do greške kod fiskaliziranja računa !!!" & vbCrLf & "Opis greške :" & vbCrLf & GreskaOpisa)

                End If

            Else

                _OdgovorPorezna = o.InnerXml
                ' The time text is in the tax service's form (dd.MM.yyyyTHH:mm:ss), whatever the machine's culture.
                _DatumOdgovorPorezna = Date.ParseExact(Raverus.FiskalizacijaDEV.PopratneFunkcije.XmlDokumenti.DohvatiVrijeme(o, Raverus.FiskalizacijaDEV.PopratneFunkcije.TipDokumentaEnum.RacunOdgovor), "dd.MM.yyyy'T'HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
                _JIR = Raverus.FiskalizacijaDEV.PopratneFunkcije.XmlDokumenti.DohvatiJir(o)
                success = True

            End If

            ' Either way a row is written for this IDRacun and VrstaRacun pair, so a later retry
            ' updates that row.
            If success = True Then

                SpremiRacunFiskalizacija()

            Else

                SpremiRacunNeuspjelaFiskalizacija()

            End If


        Catch ex As Exception

            success = False

            MsgBox("Došlo je do greške kod fiskaliziranja računa !!!" & vbCrLf & "Opis greške :" & vbCrLf & ex.Message)

        End Try

        Return success

    End Function
    ''' <summary>
    ''' Appends one Pdv line and creates the list on first use. The amounts are sent as invariant
    ''' two-decimal text, for example stopa 25 becomes "25.00" and osnovica 3.456 becomes "3.46".
    ''' </summary>
    Public Sub addPDV(stopa As Decimal, osnovica As Decimal, iznos As Decimal)

        If (MojRacunType.Pdv Is Nothing) Then

            MojRacunType.Pdv = New List(Of Raverus.FiskalizacijaDEV.Schema.PorezType)

        End If

        MojRacunType.Pdv.Add(New Raverus.FiskalizacijaDEV.Schema.PorezType With {.Stopa = FormatirajBroj(stopa), .Osnovica = FormatirajBroj(osnovica), .Iznos = FormatirajBroj(iznos)})

    End Sub
    ''' <summary>
    ''' Works the same way as addPDV but fills the Pnp list. If none of these methods is called, the
    ''' list stays Nothing in the request.
    ''' </summary>
    Public Sub addPNP(stopa As Decimal, osnovica As Decimal, iznos As Decimal)

        If (MojRacunType.Pnp Is Nothing) Then

            MojRacunType.Pnp = New List(Of Raverus.FiskalizacijaDEV.Schema.PorezType)

        End If

        MojRacunType.Pnp.Add(New Raverus.FiskalizacijaDEV.Schema.PorezType With {.Stopa = FormatirajBroj(stopa), .Osnovica = FormatirajBroj(osnovica), .Iznos = FormatirajBroj(iznos)})

    End Sub
    ''' <summary>
    ''' The name is sent unchanged, and only the amount goes through FormatirajBroj.
    ''' </summary>
    Public Sub addNaknade(NazivNaknade As String, Iznos As Decimal)

        If (MojRacunType.Naknade Is Nothing) Then

            MojRacunType.Naknade = New List(Of Raverus.FiskalizacijaDEV.Schema.NaknadaType)

        End If

        MojRacunType.Naknade.Add(New Raverus.FiskalizacijaDEV.Schema.NaknadaType With {.NazivN = NazivNaknade, .IznosN = FormatirajBroj(Iznos)})

    End Sub
    ''' <summary>
    ''' Fills the OstaliPor list, which carries a name in addition to the three formatted amounts.
    ''' </summary>
    Public Sub addOstaliPorezi(NazivPoreza As String, stopa As Decimal, osnovica As Decimal, iznos As Decimal)

        If (MojRacunType.OstaliPor Is Nothing) Then

            MojRacunType.OstaliPor = New List(Of Raverus.FiskalizacijaDEV.Schema.PorezOstaloType)

        End If

        MojRacunType.OstaliPor.Add(New Raverus.FiskalizacijaDEV.Schema.PorezOstaloType With {.Naziv = NazivPoreza, .Stopa = FormatirajBroj(stopa), .Osnovica = FormatirajBroj(osnovica), .Iznos = FormatirajBroj(iznos)})

    End Sub

    ''' <summary>
    ''' The invariant culture keeps a dot as the separator even where the machine culture uses a
    ''' comma. It also adds no grouping, so 1234.5 becomes "1234.50".
    ''' </summary>
    Public Function FormatirajBroj(d As Decimal) As String
        Return d.ToString("0.00", System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Upsert for a failed send. An existing row only has its reply fields and NaknadnaDostava
    ''' overwritten, so the number, dates, operator and labels from the first insert are kept.
    ''' Returns True when a row was affected, and False on zero rows or on any error, which is also
    ''' shown in a message box.
    ''' </summary>
    Private Function SpremiRacunNeuspjelaFiskalizacija() As Boolean

        Dim connection As SQLite.SQLiteConnection = New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)

        Using connection
            Try

                connection.Open()

                Dim row_exist As Boolean

                ' The key parameters are added once here, and the UPDATE or INSERT that later runs
                ' on this same command object reuses them.
                Dim command As SQLiteCommand = New SQLiteCommand("SELECT COUNT(*) FROM FiskalizacijaRacuni WHERE IDRacun=@IDRacun AND VrstaRacun=@VrstaRacun", connection)
                command.Parameters.AddWithValue("@IDRacun", _IDRacun)
                command.Parameters.AddWithValue("@VrstaRacun", _VrstaRacun)
                Dim result As Object = command.ExecuteScalar

                ' COUNT(*) returns a number, so comparing its text with "0" treats any count above
                ' zero as an existing row.
                If result IsNot Nothing AndAlso Not result.Equals(DBNull.Value) Then
                    row_exist = result.ToString <> "0"
                Else
                    row_exist = False
                End If

                If row_exist Then

                    command.CommandText = "UPDATE FiskalizacijaRacuni SET JIR=@JIR, ZK=@ZK, OdgovorPorezna=@OdgovorPorezna, DatumOdgovor=@DatumOdgovor, NaknadnaDostava = @NaknadnaDostava WHERE IDRacun = @IDRacun AND VrstaRacun=@VrstaRacun"

                Else

                    command.CommandText = "INSERT INTO FiskalizacijaRacuni (IDRacun, VrstaRacun, BrojRacun, DatumRacun, OIBOperater, PoslovnaJedinica, NaplatniUredjaj, JIR, ZK, OdgovorPorezna, DatumOdgovor,NaknadnaDostava) VALUES (@IDRacun, @VrstaRacun, @BrojRacun, @DatumRacun, @OIBOperater, @PoslovnaJedinica, @NaplatniUredjaj, @JIR, @ZK, @OdgovorPorezna, @DatumOdgovor,@NaknadnaDostava)"

                End If

                With command.Parameters

                    ' Only the INSERT uses these parameters, and leaving them off the UPDATE
                    ' preserves the stored values.
                    If Not row_exist Then

                        .AddWithValue("@BrojRacun", _BrojRacun)
                        .AddWithValue("@DatumRacun", _DatumRacun)
                        .AddWithValue("@OIBOperater", _OIBOperater)
                        .AddWithValue("@PoslovnaJedinica", MojRacunType.BrRac.OznPosPr)
                        .AddWithValue("@NaplatniUredjaj", MojRacunType.BrRac.OznNapUr)

                    End If

                    .AddWithValue("@JIR", _JIR)
                    .AddWithValue("@ZK", _ZK)
                    .AddWithValue("@OdgovorPorezna", _OdgovorPorezna)
                    .AddWithValue("@DatumOdgovor", _DatumOdgovorPorezna)
                    .AddWithValue("@NaknadnaDostava", _NaknadnaDostava)

                End With

                Dim success_insert As Integer = command.ExecuteNonQuery()

                If success_insert > 0 Then

                    Return True

                Else

                    Return False

                End If

            Catch ex As Exception

                MsgBox("Došlo je do greške kod spremanja fiskalizacije u bazu podataka !!!" & vbCrLf & "Opis greške :" & ex.Message)

                Return False

            Finally

                connection.Close()

            End Try

        End Using

    End Function

    ''' <summary>
    ''' Upsert for a successful send. Unlike the failure path, the UPDATE rewrites every column, so
    ''' a row left by an earlier failed attempt ends up with the current number, labels and JIR.
    ''' </summary>
    Private Function SpremiRacunFiskalizacija() As Boolean


        Dim connection As SQLite.SQLiteConnection = New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)

        Using connection
            Try

                connection.Open()

                Dim row_exist As Boolean

                Dim command As SQLiteCommand = New SQLiteCommand("SELECT COUNT(*) FROM FiskalizacijaRacuni WHERE IDRacun=@IDRacun AND VrstaRacun=@VrstaRacun", connection)
                command.Parameters.AddWithValue("@IDRacun", _IDRacun)
                command.Parameters.AddWithValue("@VrstaRacun", _VrstaRacun)
                Dim result As Object = command.ExecuteScalar

                If result IsNot Nothing AndAlso Not result.Equals(DBNull.Value) Then
                    row_exist = result.ToString <> "0"
                Else
                    row_exist = False
                End If

                If row_exist Then

                    command.CommandText = "UPDATE FiskalizacijaRacuni SET BrojRacun=@BrojRacun, DatumRacun=@DatumRacun, OIBOperater=@OIBOperater, PoslovnaJedinica=@PoslovnaJedinica, NaplatniUredjaj=@NaplatniUredjaj , JIR=@JIR, ZK=@ZK, OdgovorPorezna=@OdgovorPorezna, DatumOdgovor=@DatumOdgovor, NaknadnaDostava = @NaknadnaDostava WHERE IDRacun = @IDRacun AND VrstaRacun=@VrstaRacun"

                Else

                    command.CommandText = "INSERT INTO FiskalizacijaRacuni (IDRacun, VrstaRacun, BrojRacun, DatumRacun, OIBOperater, PoslovnaJedinica, NaplatniUredjaj, JIR, ZK, OdgovorPorezna, DatumOdgovor,NaknadnaDostava) VALUES (@IDRacun, @VrstaRacun, @BrojRacun, @DatumRacun, @OIBOperater, @PoslovnaJedinica, @NaplatniUredjaj, @JIR, @ZK, @OdgovorPorezna, @DatumOdgovor,@NaknadnaDostava)"

                End If

                With command.Parameters

                    .AddWithValue("@BrojRacun", _BrojRacun)
                    .AddWithValue("@DatumRacun", _DatumRacun)
                    .AddWithValue("@OIBOperater", _OIBOperater)

                    .AddWithValue("@PoslovnaJedinica", MojRacunType.BrRac.OznPosPr)
                    .AddWithValue("@NaplatniUredjaj", MojRacunType.BrRac.OznNapUr)

                    .AddWithValue("@JIR", _JIR)
                    .AddWithValue("@ZK", _ZK)
                    ' On this path the reply text column is stored as empty even though
                    ' _OdgovorPorezna holds the reply XML, so only the failure path stores the
                    ' service's XML.
                    .AddWithValue("@OdgovorPorezna", String.Empty)
                    .AddWithValue("@DatumOdgovor", _DatumOdgovorPorezna)
                    .AddWithValue("@NaknadnaDostava", _NaknadnaDostava)

                End With

                Dim success_insert As Integer = command.ExecuteNonQuery()

                If success_insert > 0 Then

                    Return True

                Else

                    Return False

                End If

            Catch ex As Exception

                MsgBox("Došlo je do greške kod spremanja fiskalizacije u bazu podataka !!!" & vbCrLf & "Opis greške :" & ex.Message)

                Return False

            Finally

                connection.Close()

            End Try

        End Using

    End Function


End Class
