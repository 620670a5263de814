Imports System.Data.SQLite
Imports System.IO
Imports System.Xml

''' <summary>
''' The e-invoice writer on one invoice's rows: the UBL document read back from the file, the
''' e-invoice extension saved in the program's database, and the refusal of an incomplete invoice.
''' </summary>
Public Class ExporterTests
    Implements IDisposable

    ''' <summary>
    ''' The folder is unique to each test instance, and the settings file and database created in
    ''' the constructor both live in it.
    ''' </summary>
    Private ReadOnly mFolder As String = Path.Combine(Path.GetTempPath(), "eRacuniTests_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly mOpcije As Tipovi.OpcijeLokalno

    ''' <summary>
    ''' Every test starts with a freshly installed database at the location the settings object
    ''' points to, so the exporter can read the e-invoice extension rows from it.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(mFolder)
        mOpcije = New Tipovi.OpcijeLokalno(Path.Combine(mFolder, Tipovi.OpcijeLokalno.DatotekaPostavki))
        Assert.Equal(String.Empty, New UpdateBaze.DatabaseSchemaInstaller().InstalirajBazu(mOpcije.ConnectionString))

        ' This is reassigned for every test, so the test that blanks the OIB cannot affect the
        ' others. The spaced IBAN and the "street number" addresses are split and normalised by
        ' the exporter, as the assertions later check.
        kOpcijeTvrtka = New Tipovi.OpcijeTvrtka With {
            .NazivTvrtke = "Primjer d.o.o.", .OIB = "12345678903", .Adresa = "Ilica 12", .Posta = "10000", .Sjediste = "Zagreb",
            .OdgovornaOsoba = "Ana Anić", .Mail = "ana@primjer.hr", .IBAN = "HR12 2340 0091 1100 0000 1"}
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        SQLiteConnection.ClearAllPools()
        Try
            Directory.Delete(mFolder, True)
        Catch
        End Try
    End Sub

    ''' <summary>Header, two article lines at 25 % and their one tax row, as the program's query gives them.</summary>
    Private Shared Function RedoviRacuna(ByRef artikli() As DataRow, ByRef porezi() As DataRow) As DataRow
        ' The header columns are named as the program's query returns them. Their types matter:
        ' dates become date elements and the amounts are read as Decimal.
        Dim zaglavlje As New DataTable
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

        ' Header totals add up from the lines: 100 + 30 = 130 without tax, 130 × 25 % = 32.5 tax,
        ' and 130 + 32.5 = 162.5 in total.
        Dim racun As DataRow = zaglavlje.NewRow
        ' The invoice number doubles as the payment reference under model 01, which gives the
        ' "HR01 7-1-1" payment ID checked later.
        racun("BROJ_RACUNA") = "7-1-1" : racun("VRIJEME_RACUNA") = "10:30:00" : racun("VALUTA") = "EUR"
        racun("DATUM_RACUNA") = New Date(2026, 1, 15) : racun("DATUM_PLACANJA") = New Date(2026, 2, 14) : racun("DATUM_OTPREME") = New Date(2026, 1, 15)
        racun("OIB_PRIMATELJ") = "98765432106" : racun("NAZIV_PRIMATELJ") = "Kupac d.d."
        racun("ADRESA_PRIMATELJ") = "Vukovarska 5a" : racun("SJEDISTE_PRIMATELJ") = "Split" : racun("POSTA_PRIMATELJ") = "21000"
        racun("OperaterOIB") = "11111111119" : racun("OperaterNaziv") = "Ivo Ivić" : racun("IDOperater") = 1
        racun("MODEL") = "01" : racun("POZIV_NA_BROJ") = "7-1-1"
        racun("IZNOS_BEZ_POREZA_I_POPUSTA") = 130D : racun("POPUST") = 0D : racun("IZNOS_BEZ_POREZA") = 130D
        racun("IZNOS_POREZA") = 32.5D : racun("IZNOS_UKUPNO") = 162.5D
        ' Document ID 7 is the key under which the first test saves the order reference, so the
        ' exporter finds it for this header.
        racun("IDDokument") = 7
        zaglavlje.Rows.Add(racun)

        ' Rows.Add below fills columns by position, so the order of these three loops must match
        ' the value order in each row: strings, then decimals, then integers.
        Dim stavke As New DataTable
        For Each kolona In {"Naziv", "unitCode", "KPD2025", "CategoryID", "CategoryName", "SchemeName", "XMLReason", "AllowanceChargeAmount"}
            stavke.Columns.Add(kolona, GetType(String))
        Next
        For Each kolona In {"InvoicedQuantity", "LineExtensionAmount", "Cijena", "POREZ_STOPA", "TaxAmount", "TaxableAmount"}
            stavke.Columns.Add(kolona, GetType(Decimal))
        Next
        For Each kolona In {"RBR", "IDDokument", "TBP"}
            stavke.Columns.Add(kolona, GetType(Integer))
        Next
        stavke.Rows.Add("Izrada programa", "HUR", "62.01.11", "S", "PDV", "VAT", "", Nothing, 2D, 100D, 50D, 25D, 25D, 100D, 1, 7, 1)
        stavke.Rows.Add("USB memorija", "H87", "26.20.21", "S", "PDV", "VAT", "", Nothing, 3D, 30D, 10D, 25D, 7.5D, 30D, 2, 7, 1)
        ' Select returns rows that stay attached to their table, so a test can still change them
        ' in place before exporting.
        artikli = stavke.Select()

        Dim tablicaPorezi As New DataTable
        For Each kolona In {"CategoryID", "CategoryName", "SchemeName", "XMLReason"}
            tablicaPorezi.Columns.Add(kolona, GetType(String))
        Next
        For Each kolona In {"POREZ_STOPA", "OPOREZIV_PROMET", "POREZ_UKUPNO"}
            tablicaPorezi.Columns.Add(kolona, GetType(Decimal))
        Next
        ' There is a single tax row because both lines share category S at 25 %: taxable 100 + 30
        ' = 130 and tax 25 + 7.5 = 32.5.
        tablicaPorezi.Rows.Add("S", "PDV", "VAT", "", 25D, 130D, 32.5D)
        porezi = tablicaPorezi.Select()
        Return racun
    End Function

    ''' <summary>
    ''' The prefixes are bound to the UBL namespaces so paths can name elements exactly. A missing
    ''' node gives Nothing, so the assert shows a mismatch instead of throwing.
    ''' </summary>
    Private Shared Function Procitaj(dok As XmlDocument, putanja As String) As String
        Dim ns As New XmlNamespaceManager(dok.NameTable)
        ns.AddNamespace("inv", "urn:oasis:names:specification:ubl:schema:xsd:Invoice-2")
        ns.AddNamespace("cac", "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")
        ns.AddNamespace("cbc", "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")
        Dim cvor = dok.SelectSingleNode(putanja, ns)
        Return If(cvor Is Nothing, Nothing, cvor.InnerText)
    End Function

    <Fact>
    Public Sub DvijeStavke_DokumentNosiIznosePorezeOIBeIPozivNaBroj()
        ' The order number is saved with the document's e-invoice extension, as the program saves it.
        Using db As New SQLiteConnection(mOpcije.ConnectionString)
            db.Open()
            ' IDs 7 and 1 match what the export call below is given, so the saved extension is
            ' found and its order reference appears in cac:OrderReference.
            Baza.SpremiERacunDodatno(New SQLiteCommand With {.Connection = db},
                                     New Baza.ERacunEkstenzijaModel With {.ReferencaNarudzbenica = "NAR-42"}, 7, 1)
        End Using
        Dim artikli() As DataRow = Nothing, porezi() As DataRow = Nothing
        Dim racun = RedoviRacuna(artikli, porezi)
        Dim datoteka = Path.Combine(mFolder, "7-1-1.xml")
        ' The invoice's PDF goes in with it.
        Dim pdf = Path.Combine(mFolder, "7-1-1.pdf")
        ' Arbitrary bytes stand in for the PDF; only their exact round trip through the embedded
        ' attachment matters.
        File.WriteAllBytes(pdf, {&H25, &H50, &H44, &H46, &H2D, 0, &HFF})
        racun("FULL_FILE_NAME") = pdf

        Dim exporter As New Exporter(1, mOpcije)
        ' The exporter's own error text is passed as the assert message, so a failed export shows
        ' why it was refused.
        Assert.True(exporter.ExportERacun(racun, artikli, porezi, datoteka, String.Empty, 1), exporter.ErrorMessage)

        Dim dok As New XmlDocument
        dok.Load(datoteka)
        Assert.Equal("Invoice", dok.DocumentElement.LocalName)
        Assert.Equal("urn:oasis:names:specification:ubl:schema:xsd:Invoice-2", dok.DocumentElement.NamespaceURI)
        Assert.Equal("7-1-1", Procitaj(dok, "/inv:Invoice/cbc:ID"))
        Assert.Equal("2026-01-15", Procitaj(dok, "/inv:Invoice/cbc:IssueDate"))
        Assert.Equal("10:30:00", Procitaj(dok, "/inv:Invoice/cbc:IssueTime"))
        Assert.Equal("2026-02-14", Procitaj(dok, "/inv:Invoice/cbc:DueDate"))
        Assert.Equal("NAR-42", Procitaj(dok, "/inv:Invoice/cac:OrderReference/cbc:ID"))
        Assert.Equal("380", Procitaj(dok, "/inv:Invoice/cbc:InvoiceTypeCode"))

        Dim mt = "/inv:Invoice/cac:LegalMonetaryTotal/"
        ' Val parses with a dot decimal separator whatever the current culture, so the amounts
        ' compare the same on any machine.
        Assert.Equal(130D, CDec(Val(Procitaj(dok, mt & "cbc:LineExtensionAmount"))))
        Assert.Equal(130D, CDec(Val(Procitaj(dok, mt & "cbc:TaxExclusiveAmount"))))
        Assert.Equal(162.5D, CDec(Val(Procitaj(dok, mt & "cbc:TaxInclusiveAmount"))))
        Assert.Equal(162.5D, CDec(Val(Procitaj(dok, mt & "cbc:PayableAmount"))))
        ' local-name() matches the element without a namespace manager, so its currency attribute
        ' can be read directly.
        Assert.Equal("EUR", dok.SelectSingleNode("//*[local-name()='PayableAmount']").Attributes("currencyID").Value)

        Dim tt = "/inv:Invoice/cac:TaxTotal/"
        Assert.Equal(32.5D, CDec(Val(Procitaj(dok, tt & "cbc:TaxAmount"))))
        Assert.Equal(130D, CDec(Val(Procitaj(dok, tt & "cac:TaxSubtotal/cbc:TaxableAmount"))))
        Assert.Equal(32.5D, CDec(Val(Procitaj(dok, tt & "cac:TaxSubtotal/cbc:TaxAmount"))))
        Assert.Equal("S", Procitaj(dok, tt & "cac:TaxSubtotal/cac:TaxCategory/cbc:ID"))
        Assert.Equal(25D, CDec(Val(Procitaj(dok, tt & "cac:TaxSubtotal/cac:TaxCategory/cbc:Percent"))))
        Assert.Equal(2, dok.GetElementsByTagName("InvoiceLine", "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2").Count)
        ' The second line's own tax total is 30 × 25 % = 7.5, so per-line totals come from each
        ' line's row, not from the invoice header.
        Assert.Equal(7.5D, CDec(Val(Procitaj(dok, "/inv:Invoice/cac:InvoiceLine[2]/cac:TaxTotal/cbc:TaxAmount"))))

        Dim prodavatelj = "/inv:Invoice/cac:AccountingSupplierParty/"
        Assert.Equal("12345678903", Procitaj(dok, prodavatelj & "cac:Party/cbc:EndpointID"))
        ' The seller's tax scheme ID is the settings OIB with an HR prefix, while EndpointID
        ' carries the bare OIB.
        Assert.Equal("HR12345678903", Procitaj(dok, prodavatelj & "cac:Party/cac:PartyTaxScheme/cbc:CompanyID"))
        ' "Ilica 12" is split at the last space into street name and building number, and the
        ' buyer's "5a" shows non-numeric house numbers are kept.
        Assert.Equal("Ilica", Procitaj(dok, prodavatelj & "cac:Party/cac:PostalAddress/cbc:StreetName"))
        Assert.Equal("12", Procitaj(dok, prodavatelj & "cac:Party/cac:PostalAddress/cbc:BuildingNumber"))
        Assert.Equal("11111111119", Procitaj(dok, prodavatelj & "cac:SellerContact/cbc:ID"))
        Dim kupac = "/inv:Invoice/cac:AccountingCustomerParty/cac:Party/"
        Assert.Equal("98765432106", Procitaj(dok, kupac & "cbc:EndpointID"))
        Assert.Equal("9934:98765432106", Procitaj(dok, kupac & "cac:PartyIdentification/cbc:ID"))
        Assert.Equal("HR98765432106", Procitaj(dok, kupac & "cac:PartyTaxScheme/cbc:CompanyID"))
        Assert.Equal("5a", Procitaj(dok, kupac & "cac:PostalAddress/cbc:BuildingNumber"))

        Dim privitak = "/inv:Invoice/cac:AdditionalDocumentReference/cac:Attachment/cbc:EmbeddedDocumentBinaryObject"
        ' The attachment must decode from base64 to exactly the bytes of the file named in
        ' FULL_FILE_NAME.
        Assert.Equal(File.ReadAllBytes(pdf), Convert.FromBase64String(Procitaj(dok, privitak)))
        Assert.Equal("application/pdf", dok.SelectSingleNode("//*[local-name()='EmbeddedDocumentBinaryObject']").Attributes("mimeCode").Value)

        ' The payment ID is "HR", the MODEL, a space, then POZIV_NA_BROJ: "HR" + "01" + " " +
        ' "7-1-1".
        Assert.Equal("HR01 7-1-1", Procitaj(dok, "/inv:Invoice/cac:PaymentMeans/cbc:PaymentID"))
        ' The IBAN from the company settings is written with its spaces removed.
        Assert.Equal("HR1223400091110000001", Procitaj(dok, "/inv:Invoice/cac:PaymentMeans/cac:PayeeFinancialAccount/cbc:ID"))
    End Sub

    <Fact>
    Public Sub OslobodjenoPDVa_HrEkstenzijaNosiPorezniObracunURazloguOslobodjenja()
        Dim artikli() As DataRow = Nothing, porezi() As DataRow = Nothing
        Dim racun = RedoviRacuna(artikli, porezi)
        ' Lines and the tax row are switched together to the exempt category at 0 % with a reason.
        ' The line taxes, the tax row and the header are zeroed so the totals stay consistent: 130
        ' + 0 = 130.
        For Each red In artikli.Concat(porezi)
            red("CategoryID") = "E" : red("POREZ_STOPA") = 0D : red("XMLReason") = "Oslobođeno prema čl. 39."
        Next
        For Each red In artikli
            red("TaxAmount") = 0D
        Next
        porezi(0)("POREZ_UKUPNO") = 0D
        racun("IZNOS_POREZA") = 0D : racun("IZNOS_UKUPNO") = 130D

        ' ExportERacunXML returns the document as a string without writing a file, so the HR
        ' extension can be inspected directly.
        Dim xml As String = New Exporter(1, mOpcije).ExportERacunXML(racun, artikli, porezi, 1)

        Dim dok As New XmlDocument
        dok.LoadXml(xml)
        Dim ns As New XmlNamespaceManager(dok.NameTable)
        ns.AddNamespace("ext", "urn:oasis:names:specification:ubl:schema:xsd:CommonExtensionComponents-2")
        ns.AddNamespace("hrextac", "urn:mfin.gov.hr:schema:xsd:HRExtensionAggregateComponents-1")
        ns.AddNamespace("cbc", "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")
        ' The Croatian extension sits inside the UBL extension content and must repeat the tax
        ' breakdown, including the exemption reason.
        Dim hr = dok.SelectSingleNode("//ext:UBLExtension/ext:ExtensionContent/hrextac:HRFISK20Data/hrextac:HRTaxTotal", ns)
        Assert.NotNull(hr)
        Assert.Equal(130D, CDec(Val(hr.SelectSingleNode("hrextac:HRTaxSubtotal/cbc:TaxableAmount", ns).InnerText)))
        Assert.Equal("E", hr.SelectSingleNode("hrextac:HRTaxSubtotal/hrextac:HRTaxCategory/cbc:ID", ns).InnerText)
        Assert.Equal("Oslobođeno prema čl. 39.", hr.SelectSingleNode("hrextac:HRTaxSubtotal/hrextac:HRTaxCategory/cbc:TaxExemptionReason", ns).InnerText)
        Assert.Equal("VAT", hr.SelectSingleNode("hrextac:HRTaxSubtotal/hrextac:HRTaxCategory/hrextac:HRTaxScheme/cbc:ID", ns).InnerText)
    End Sub

    <Fact>
    Public Sub IstiIzvoznik_NakonRacunaIzvanPDVaRacunSPDVomNosiPorezneBrojeve()
        Dim exporter As New Exporter(1, mOpcije)
        Dim artikli() As DataRow = Nothing, porezi() As DataRow = Nothing
        Dim racun = RedoviRacuna(artikli, porezi)
        ' The first export uses the out-of-scope category on the same exporter instance; its
        ' result only has to be non-empty.
        For Each red In artikli.Concat(porezi)
            red("CategoryID") = "O" : red("POREZ_STOPA") = 0D
        Next
        Assert.NotEqual(String.Empty, exporter.ExportERacunXML(racun, artikli, porezi, 1))

        ' Fresh rows replace the edited arrays through the ByRef parameters, so the second export
        ' sees the ordinary 25 % invoice. This checks that a previous out-of-scope export on the
        ' same exporter does not drop the parties' tax numbers.
        racun = RedoviRacuna(artikli, porezi)
        Dim dok As New XmlDocument
        dok.LoadXml(exporter.ExportERacunXML(racun, artikli, porezi, 1))
        Assert.Equal("HR12345678903", Procitaj(dok, "/inv:Invoice/cac:AccountingSupplierParty/cac:Party/cac:PartyTaxScheme/cbc:CompanyID"))
        Assert.Equal("HR98765432106", Procitaj(dok, "/inv:Invoice/cac:AccountingCustomerParty/cac:Party/cac:PartyTaxScheme/cbc:CompanyID"))
    End Sub

    <Fact>
    Public Sub IstiIzvoznik_DrugiIzvozIstogRacunaNosiIstiPopust()
        Dim artikli() As DataRow = Nothing, porezi() As DataRow = Nothing
        Dim racun = RedoviRacuna(artikli, porezi)
        ' AllowanceChargeAmount is text in the line rows, and here it is "10" on the first line
        ' only.
        artikli(0)("AllowanceChargeAmount") = "10"
        Dim exporter As New Exporter(1, mOpcije)
        Dim prvi As String = exporter.ExportERacunXML(racun, artikli, porezi, 1)
        Assert.Contains("<cbc:Amount currencyID=""EUR"">10</cbc:Amount>", prvi)
        ' Exporting the same rows twice on one exporter must give identical XML, so the allowance
        ' is neither lost nor repeated on the second call.
        Assert.Equal(prvi, exporter.ExportERacunXML(racun, artikli, porezi, 1))
    End Sub

    <Fact>
    Public Sub BezBazePodataka_IzvozOdbijenSGreskomDohvata()
        Dim artikli() As DataRow = Nothing, porezi() As DataRow = Nothing
        Dim racun = RedoviRacuna(artikli, porezi)
        Dim datoteka = Path.Combine(mFolder, "bez-baze.xml")

        ' The settings point into a folder that does not exist, so no database is there and the
        ' extension data cannot be read.
        Dim exporter As New Exporter(1, New Tipovi.OpcijeLokalno(Path.Combine(mFolder, "nema", Tipovi.OpcijeLokalno.DatotekaPostavki)))
        ' A failed read of the extension data refuses the export: the call returns False, the
        ' message names the missing additional data, and no file is written.
        Assert.False(exporter.ExportERacun(racun, artikli, porezi, datoteka, String.Empty, 1))
        Assert.Contains("dodatnih podataka", exporter.ErrorMessage)
        Assert.False(File.Exists(datoteka))
    End Sub

    <Fact>
    Public Sub BezOIBaIzdavatelja_IzvozOdbijenINistaNijeZapisano()
        ' An empty issuer OIB must stop the export before anything reaches disk. The constructor
        ' restores the OIB for the next test.
        kOpcijeTvrtka.OIB = String.Empty
        Dim artikli() As DataRow = Nothing, porezi() As DataRow = Nothing
        Dim racun = RedoviRacuna(artikli, porezi)
        Dim datoteka = Path.Combine(mFolder, "bez-oib.xml")

        Dim exporter As New Exporter(1, mOpcije)
        Assert.False(exporter.ExportERacun(racun, artikli, porezi, datoteka, String.Empty, 1))
        Assert.Contains("OIB izdavatelja", exporter.ErrorMessage)
        Assert.False(File.Exists(datoteka))
    End Sub
End Class
