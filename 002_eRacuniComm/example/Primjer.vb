Imports System.IO

''' <summary>
''' Writes one e-invoice: local settings and the program's database in a folder of its own (the
''' first argument, else ./eRacunPrimjer), the issuing company, and one invoice of two articles at
''' 25 % PDV, exported by Exporter to &lt;folder&gt;/1-1-1.xml.
''' </summary>
Module Primjer

    ''' <summary>
    ''' Returns 0 when the XML is written and 1 when either the database setup or the export fails,
    ''' with the message on standard error.
    ''' </summary>
    Function Main(args As String()) As Integer
        ' A relative argument is resolved against the current directory; CreateDirectory does
        ' nothing when the folder already exists.
        Dim folder As String = Path.GetFullPath(If(args.Length > 0, args(0), "eRacunPrimjer"))
        Directory.CreateDirectory(folder)

        Dim opcije As New Tipovi.OpcijeLokalno(Path.Combine(folder, Tipovi.OpcijeLokalno.DatotekaPostavki))
        ' InstalirajBazu reports failure through its returned text, so any non-empty string stops
        ' the run before the export.
        Dim greska As String = New UpdateBaze.DatabaseSchemaInstaller().InstalirajBazu(opcije.ConnectionString)
        If greska.Length > 0 Then
            Console.Error.WriteLine("Baza: " & greska)
            Return 1
        End If

        ' Assigned before the Exporter is created and ExportERacun is called.
        kOpcijeTvrtka = New Tipovi.OpcijeTvrtka With {
            .NazivTvrtke = "Primjer d.o.o.", .OIB = "12345678903", .Adresa = "Ilica 12", .Posta = "10000", .Sjediste = "Zagreb",
            .OdgovornaOsoba = "Ana Anić", .Mail = "ana@primjer.hr", .IBAN = "HR1723600001101234565"}

        ' Zaglavlje računa
        Dim zaglavlje As New DataTable
        ' Values below are set by these column names, so a name missing here makes the assignment
        ' throw; the time goes in as HH:mm:ss text because VRIJEME_RACUNA is a String column.
        For Each kolona In {"BROJ_RACUNA", "VRIJEME_RACUNA", "VALUTA", "OIB_PRIMATELJ", "NAZIV_PRIMATELJ", "ADRESA_PRIMATELJ",
                            "SJEDISTE_PRIMATELJ", "POSTA_PRIMATELJ", "OperaterOIB", "OperaterNaziv", "CopyIndicator", "KOMENTAR",
                            "FULL_FILE_NAME", "Privitci", "GLN_PRIMATELJ", "SifraFina", "KONTAKT_PRIMATELJ", "MAIL_PRIMATELJ",
                            "DeliveryID", "POZIV_NA_BROJ", "MODEL"}
            zaglavlje.Columns.Add(kolona, GetType(String))
        Next
        For Each kolona In {"DATUM_RACUNA", "DATUM_PLACANJA", "DATUM_OTPREME"}
            zaglavlje.Columns.Add(kolona, GetType(Date))
        Next
        For Each kolona In {"IZNOS_POREZA", "IZNOS_BEZ_POREZA_I_POPUSTA", "POPUST", "IZNOS_BEZ_POREZA", "IZNOS_UKUPNO"}
            zaglavlje.Columns.Add(kolona, GetType(Decimal))
        Next
        zaglavlje.Columns.Add("IDDokument", GetType(Integer))
        zaglavlje.Columns.Add("IDOperater", GetType(Integer))

        ' Columns not assigned below, such as CopyIndicator, Privitci or DeliveryID, stay DBNull
        ' in this row.
        Dim racun As DataRow = zaglavlje.NewRow
        racun("IDDokument") = 1 : racun("BROJ_RACUNA") = "1-1-1" : racun("VALUTA") = "EUR"
        racun("DATUM_RACUNA") = Date.Today : racun("VRIJEME_RACUNA") = Date.Now.ToString("HH:mm:ss")
        racun("DATUM_PLACANJA") = Date.Today.AddDays(30) : racun("DATUM_OTPREME") = Date.Today
        racun("OIB_PRIMATELJ") = "98765432106" : racun("NAZIV_PRIMATELJ") = "Kupac d.d." : racun("MAIL_PRIMATELJ") = "nabava@kupac.hr"
        racun("ADRESA_PRIMATELJ") = "Vukovarska 5a" : racun("SJEDISTE_PRIMATELJ") = "Split" : racun("POSTA_PRIMATELJ") = "21000"
        racun("IDOperater") = 1 : racun("OperaterOIB") = "11111111119" : racun("OperaterNaziv") = "Ivo Ivić"
        racun("MODEL") = "01" : racun("POZIV_NA_BROJ") = "1-1-1" : racun("KOMENTAR") = "Plaćanje u roku od 30 dana"
        ' The totals follow the two lines: 100 + 30 = 130 without tax, 25 % of 130 = 32.5 tax, and
        ' 130 + 32.5 = 162.5 in all.
        racun("IZNOS_BEZ_POREZA_I_POPUSTA") = 130D : racun("POPUST") = 0D : racun("IZNOS_BEZ_POREZA") = 130D
        racun("IZNOS_POREZA") = 32.5D : racun("IZNOS_UKUPNO") = 162.5D
        zaglavlje.Rows.Add(racun)

        ' Dvije stavke po 25 % PDV-a
        Dim stavke As New DataTable
        For Each kolona In {"Naziv", "unitCode", "KPD2025", "CategoryID", "CategoryName", "SchemeName", "XMLReason", "AllowanceChargeAmount"}
            stavke.Columns.Add(kolona, GetType(String))
        Next
        For Each kolona In {"InvoicedQuantity", "Cijena", "LineExtensionAmount", "POREZ_STOPA", "TaxableAmount", "TaxAmount"}
            stavke.Columns.Add(kolona, GetType(Decimal))
        Next
        For Each kolona In {"RBR", "IDDokument", "TBP"}
            stavke.Columns.Add(kolona, GetType(Integer))
        Next
        ' Rows.Add fills columns in the order they were added: eight strings, six decimals, three
        ' integers. Here 2 × 50 = 100 net and 25 % of 100 = 25 tax; Nothing leaves
        ' AllowanceChargeAmount empty.
        stavke.Rows.Add("Izrada programa", "HUR", "62.01.11", "S", "PDV", "VAT", "", Nothing, 2D, 50D, 100D, 25D, 100D, 25D, 1, 1, 1)
        ' 3 × 10 = 30 net and 25 % of 30 = 7.5 tax.
        stavke.Rows.Add("USB memorija", "H87", "26.20.21", "S", "PDV", "VAT", "", Nothing, 3D, 10D, 30D, 25D, 30D, 7.5D, 2, 1, 1)

        ' Jedna porezna stopa
        Dim porezi As New DataTable
        For Each kolona In {"CategoryID", "CategoryName", "SchemeName", "XMLReason"}
            porezi.Columns.Add(kolona, GetType(String))
        Next
        For Each kolona In {"POREZ_STOPA", "OPOREZIV_PROMET", "POREZ_UKUPNO"}
            porezi.Columns.Add(kolona, GetType(Decimal))
        Next
        ' The one rate's row sums both lines: 100 + 30 = 130 taxable and 25 + 7.5 = 32.5 tax,
        ' matching the header.
        porezi.Rows.Add("S", "PDV", "VAT", "", 25D, 130D, 32.5D)

        Dim datoteka As String = Path.Combine(folder, "1-1-1.xml")
        Dim exporter As New Exporter(1, opcije)
        ' Select() with no filter returns every line and every rate as a DataRow array; on failure
        ' the reason is read from ErrorMessage.
        If Not exporter.ExportERacun(racun, stavke.Select(), porezi.Select(), datoteka, String.Empty, 1) Then
            Console.Error.WriteLine(exporter.ErrorMessage)
            Return 1
        End If
        Console.WriteLine("eRačun zapisan: " & datoteka)
        Return 0
    End Function

End Module
