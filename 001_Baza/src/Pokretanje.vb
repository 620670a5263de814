Imports System.IO
Imports Serilog

''' <summary>
''' The program's start: creates the program's classes in the order their constructors need and
''' loads them, writing one line a part to the log. The first argument names the local settings
''' file (OpcijeLokalno.xml beside the program when none is given); the log, Baza.log, lies in that
''' file's folder. Ends with 0, or with 1 after logging the error.
''' </summary>
Module Pokretanje

    Public Function Main(ByVal args() As String) As Integer
        Dim postavke As String = If(args.Length > 0, args(0), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, OpcijeLokalno.DatotekaPostavki))
        ' GetFullPath resolves a relative argument against the current working directory, so
        ' GetDirectoryName on the next line always yields a folder to hold the log.
        postavke = Path.GetFullPath(postavke)
        ' The logger is built before the Try, so an error while creating it is not caught by the
        ' Catch below and does not produce the return value 1.
        bLogger = New LoggerConfiguration().WriteTo.File(Path.Combine(Path.GetDirectoryName(postavke), "Baza.log")).CreateLogger()
        Try
            bOpcijeLokalno = New OpcijeLokalno(postavke)
            bLogger.Information("Postavke {Datoteka}: baza {Baza}", postavke, bOpcijeLokalno.ConnectionString)

            Dim instalacija As New UpdateBaze.DatabaseSchemaInstaller
            ' InstalirajBazu returns error text, where an empty string means success; the
            ' languages database is installed only after the main one succeeds.
            Dim greska As String = instalacija.InstalirajBazu(bOpcijeLokalno.ConnectionString)
            If greska.Length = 0 Then greska = instalacija.InstalirajBazuJezici(bOpcijeLokalno.ConnectionStringJezici)
            ' Either error becomes an ApplicationException, which the Catch logs as Fatal before
            ' returning 1, so no later part is created.
            If greska.Length > 0 Then Throw New ApplicationException(greska)
            bLogger.Information("Baze spremne: {Direktorij}", bOpcijeLokalno.DatabaseDirectory)

            bLog = New LogK(bOpcijeLokalno)
            bOpcijeTvrtka = New OpcijeTvrtka
            ' Company options must be loaded here, because the fiscalization flags below and
            ' NumeriranjeRacuna for the delivery notes both read them.
            bOpcijeTvrtka.UcitajOpcije()
            bOpcijeOperater = New OpcijeOperater
            bOpcijeOperater.IDFirme = bOpcijeLokalno.IDTvrtke
            bTrenutniJezik = New Jezici.TrenutniJezik
            bPredlosci = New Jezici.Predlosci
            bLogger.Information("Opcije tvrtke {OIB}, operatera i jezika učitane", bOpcijeTvrtka.OIB)

            bTrenutniOperater = New TrenutniOperater(0, bOpcijeLokalno)
            bTrenutniOperater.IDOperater = bOpcijeLokalno.IDOperater
            bLogger.Information("Operater {ID} {Ime}", bTrenutniOperater.IDOperater, bTrenutniOperater.OperaterIme)

            ' The fiscalization object is created only when at least one of the three numbering
            ' flags is on.
            If bOpcijeTvrtka.FiskalizacijaNumeracijaVeleprodaja OrElse bOpcijeTvrtka.FiskalizacijaNumeracijaMaloprodaja OrElse bOpcijeTvrtka.FiskalizacijaNumeracijaAvans Then
                kFiskalizacija = New Fiskalizacija
                bLogger.Information("Fiskalizacija uključena")
            End If
            ' kGlavna must exist before UcitajPredloske runs, because that method calls
            ' kGlavna.UcitajPredlozak for each template kind.
            kGlavna = New Glavna
            bLogger.Information("Glavna: {Artikli} artikala, {Usluge} usluga, {Partneri} partnera, {Porezi} poreza, {Valute} valuta",
                                kGlavna.TablaArtikli.Rows.Count, kGlavna.TablaUsluge.Rows.Count, kGlavna.TablaPartneri.Rows.Count,
                                kGlavna.TablaPorezi.Rows.Count, kGlavna.TablicaValute.Rows.Count)
            ' uplate stays local and is used only for the row count in the log line below.
            Dim uplate As New ZiracUplate
            kBankeIzvodi = New BankaIzvodi
            UcitajPredloske()
            bTecaj = New Tecaj
            bPlaner = New Planer
            bZabiljeske = New Zabiljeske
            bLogger.Information("Uplate {Uplate}, planer {Planer}, zabilješke {Zabiljeske}", uplate.TablicaUplate.Rows.Count,
                                bPlaner.TablicaPlaner.Rows.Count, bZabiljeske.TablicaZabiljeske.Rows.Count)

            ' Each document part is logged right after its constructor, so the last part line in
            ' the log shows how far startup got before a failure.
            kFakture = New Fakture(Enumi.iSustav.Veleprodaja)
            Zapisi("Fakture", kFakture.Tablica)
            kPonude = New Ponude
            Zapisi("Ponude", kPonude.Tablica)
            kDostavnice = New Otpremnice(bOpcijeTvrtka.NumeriranjeRacuna, Enumi.iSustav.Veleprodaja)
            Zapisi("Otpremnice", kDostavnice.Tablica)
            kUFakture = New UFakture
            Zapisi("Ulazne fakture", kUFakture.Tablica)
            kDostavniceDobavljaca = New DostavniceDobavljaca
            Zapisi("Dostavnice dobavljača", kDostavniceDobavljaca.Tablica)
            kPovratKupci = New PovratKupci
            Zapisi("Povrat kupaca", kPovratKupci.Tablica)
            kPovratniceDobavljacima = New PovratDobavljaci
            Zapisi("Povrat dobavljačima", kPovratniceDobavljacima.Tablica)
            kNarudzbenice = New Narudzbenice
            Zapisi("Narudžbenice", kNarudzbenice.Tablica)
            kInventure = New Inventure
            Zapisi("Inventure", kInventure.Tablica)
            kFondoviPrometi = New FondoviPrometi
            Zapisi("Fondovi", kFondoviPrometi.TablicaPrometi)
            kAvansRacun = New AvansRacunBaza
            Zapisi("Avansni računi", kAvansRacun.Tablica)
            bServis = New Servis
            Zapisi("Servis", bServis.TablaGrupe)
            bServisPrimke = New ServisPrimke
            Zapisi("Servisne primke", bServisPrimke.TablicaPrimke)
            bServisOtpremnice = New ServisOtpremnice
            Zapisi("Servisne otpremnice", bServisOtpremnice.TablicaOtpremnice)
            bServisRadniNalog = New ServisRadniNalog
            Zapisi("Servisni radni nalozi", bServisRadniNalog.TablicaNalog)
            bServisPeriodicni = New ServisPeriodicni
            Zapisi("Periodični servisi", bServisPeriodicni.TablicaServisi)
            bRadniNalog = New RadniNalog
            Zapisi("Radni nalozi", bRadniNalog.TablicaNalog)

            bLogger.Information("Program pokrenut")
            Return 0
        Catch ex As Exception
            bLogger.Fatal(ex, "Pokretanje nije uspjelo: {Poruka}", ex.Message)
            Return 1
        Finally
            ' The Finally runs after either Return, so the logger is disposed and the Fatal line
            ' is written out before Main ends.
            CType(bLogger, IDisposable).Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Makes the four print templates and loads each: the one the languages database's Predlosci
    ''' holds for its kind (0 order, 1 offer, 2 delivery note, 3 invoice), else its defaults.
    ''' </summary>
    Friend Sub UcitajPredloske()
        ' The array index equals the template kind, which lets vrsta pick the matching object; it
        ' is typed Object, so UcitajOpcije is called late bound.
        Dim predlosci() As Object = {New PredlozakNarudzbenica, New PredlozakPonuda, New PredlozakOtpremnica, New PredlozakFaktura}
        Using cn As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionStringJezici)
            cn.Open()
            For vrsta As Integer = 0 To 3
                ' MIN always returns one row, which is DBNull when the kind has no template; with
                ' templates 5 and 9 of kind 3, it gives 5.
                Using cmd As New SQLite.SQLiteCommand("SELECT MIN(ID) FROM Predlosci WHERE Vrsta = @Vrsta", cn)
                    cmd.Parameters.AddWithValue("@Vrsta", vrsta)
                    Dim id As Object = cmd.ExecuteScalar()
                    ' Defaults are loaded both when no template exists and when
                    ' kGlavna.UcitajPredlozak returns False for the found ID.
                    If IsDBNull(id) OrElse Not kGlavna.UcitajPredlozak(vrsta, CInt(id)) Then predlosci(vrsta).UcitajOpcije("<root><Opcije/></root>", False)
                End Using
            Next
        End Using
    End Sub

    Private Sub Zapisi(ByVal dio As String, ByVal tablica As DataTable)
        ' A table that is Nothing is logged as 0 rows, so a part without a table does not stop
        ' startup.
        bLogger.Information("{Dio}: {Redova} redova", dio, If(tablica Is Nothing, 0, tablica.Rows.Count))
    End Sub

End Module
