Imports System.Data.SQLite


Partial Public Class DatabaseSchemaInstaller
    ''' <summary>
    ''' Creates every table, index and view of a new local database and inserts its seed rows, using
    ''' a command whose connection must already be open. Each statement runs separately. A failing
    ''' statement is recorded and skipped, and the run goes on, so the return value is the only sign
    ''' of a partial result.
    ''' </summary>
    Private Function CreateDatabase(ByVal dbKomanda As SQLiteCommand) As String
        ' Stays empty when every statement succeeded. Otherwise it holds one block per failed
        ' statement: the statement text, its error message, and a blank line.
        Dim Greska As String = String.Empty

        ' Receives the pieces of the split script, one SQL statement each, usually with its
        ' leading comment line and surrounding whitespace.
        Dim CreateKomande() As String

        ' The whole script is cut into statements with Split(";"), so no statement may contain a
        ' semicolon anywhere, including inside a string literal, a default value, a trigger body
        ' or a comment. Any semicolon there splits that statement into pieces that fail on their
        ' own and are only reported in the returned text.
        CreateKomande = "CREATE TABLE IF NOT EXISTS Artikli (
    Cijena             DECIMAL,
    TBP                INTEGER,
    NabCijena          DECIMAL,
    ID                 INTEGER  PRIMARY KEY,
    Grupa              INTEGER,
    Kolicina           DECIMAL,
    Mjera              INTEGER,
    Dodatno            TEXT,
    Naziv              TEXT,
    Sifra              TEXT,
    Aktivan            INTEGER  NOT NULL
                                DEFAULT (1),
    IDSkladiste        INTEGER  NOT NULL
                                DEFAULT (0),
    PocetnoStanje      DECIMAL  DEFAULT (0),
    PocetnaNabavna     DECIMAL  DEFAULT (0),
    IDFond             INTEGER,
    IDDobavljac        INTEGER,
    Kataloski          TEXT,
    MaloprodajnaCijena DECIMAL  DEFAULT 0,
    KPD2025            TEXT,
    UpdatedAt          DATETIME
);-- Table: ArtikliCjenici

CREATE TABLE IF NOT EXISTS ArtikliCjenici (
    IDArtikal    INTEGER NOT NULL,
    IDPartner    INTEGER NOT NULL,
    CijenaRabat  DECIMAL NOT NULL,
    Vrsta        INTEGER NOT NULL
                         DEFAULT 0,
    CijenaPopust DECIMAL NOT NULL
                         DEFAULT (0) 
);-- Table: ArtikliDodatno

CREATE TABLE IF NOT EXISTS ArtikliDodatno (
    ID        INTEGER PRIMARY KEY
                      NOT NULL,
    Dodatno1  TEXT,
    Dodatno2  TEXT,
    Dodatno3  TEXT,
    Dodatno4  TEXT,
    Dodatno5  TEXT,
    Dodatno6  TEXT,
    Dodatno7  TEXT,
    Dodatno8  TEXT,
    Dodatno9  NUMERIC,
    Dodatno10 NUMERIC
);-- Table: ArtikliEuro

CREATE TABLE IF NOT EXISTS ArtikliEuro (
    IDArtikal             INTEGER PRIMARY KEY,
    CijenaKN              DECIMAL NOT NULL,
    MaloprodajnaCijenaKN  DECIMAL,
    CijenaEUR             DECIMAL,
    MaloprodajnaCijenaEUR DECIMAL
);-- Table: ArtikliFIFOLIFO

CREATE TABLE IF NOT EXISTS ArtikliFIFOLIFO (
    ID            INTEGER  PRIMARY KEY AUTOINCREMENT
                           NOT NULL,
    IDArtikal     INTEGER  NOT NULL,
    IDDokument    INTEGER  NOT NULL,
    VrstaDokument INTEGER  NOT NULL,
    Datum         DATETIME NOT NULL,
    Kolicina      DECIMAL  NOT NULL,
    Stanje        DECIMAL  NOT NULL,
    NabCijenaFIFO DECIMAL  NOT NULL,
    NabCijenaLIFO DECIMAL  NOT NULL
);-- Table: ArtikliSlike

CREATE TABLE IF NOT EXISTS ArtikliSlike (
    IDArtikal INTEGER NOT NULL
                      CONSTRAINT SLIKE_ARTIKLI REFERENCES Artikli (ID) ON DELETE CASCADE,
    Slika     IMAGE   NOT NULL,
    SlikaFile TEXT    NOT NULL
                      DEFAULT ''
);-- Table: AvansRacun

CREATE TABLE IF NOT EXISTS AvansRacun (
    ID              INTEGER  PRIMARY KEY AUTOINCREMENT
                             NOT NULL,
    IDPonuda        INTEGER  NOT NULL,
    Datum           DATETIME NOT NULL,
    Broj            INTEGER  NOT NULL,
    BrojDodatno     TEXT,
    Ukupno          DECIMAL  NOT NULL,
    Porez           DECIMAL  NOT NULL,
    Sveukupno       DECIMAL  NOT NULL,
    Jedinica        DECIMAL  NOT NULL
                             DEFAULT (1),
    Tecaj           DECIMAL  NOT NULL
                             DEFAULT (1),
    IDNacPlac       INTEGER  NOT NULL,
    IspisJezik      INTEGER  NOT NULL
                             DEFAULT (0),
    IDValuta        INTEGER,
    IDOperater      INTEGER,
    Izradio         TEXT,
    Model           TEXT,
    PozivBroj       TEXT,
    Komentar        TEXT,
    Storno          INTEGER  NOT NULL
                             DEFAULT 0,
    StornoDatum     DATETIME,
    StornoRazlog    TEXT,
    IDFaktura       INTEGER,
    FakturaSustav   INTEGER,
    IDFiskalizacija INTEGER,
    StornoREF       INTEGER,
    MailCheck       DATETIME
);-- Table: AvansRacunPorezi

CREATE TABLE IF NOT EXISTS AvansRacunPorezi (
    ID       INTEGER PRIMARY KEY AUTOINCREMENT
                     NOT NULL,
    IDAvans  INTEGER NOT NULL,
    IDPorez  INTEGER NOT NULL,
    Stopa    DECIMAL NOT NULL,
    Osnovica DECIMAL NOT NULL,
    Iznos    DECIMAL NOT NULL
);-- Table: AvansRacunPrivitci

CREATE TABLE IF NOT EXISTS AvansRacunPrivitci (
    ID           INTEGER NOT NULL
                         PRIMARY KEY AUTOINCREMENT,
    IDAvansRacun INTEGER NOT NULL
                         CONSTRAINT rel_AvansRacun_privitak REFERENCES AvansRacun (ID) ON DELETE CASCADE,
    FileName     TEXT    NOT NULL,
    File         TEXT    NOT NULL
);-- Table: AWB

CREATE TABLE IF NOT EXISTS AWB (
    Id               INTEGER  PRIMARY KEY AUTOINCREMENT,
    Name             TEXT     UNIQUE
                              NOT NULL,
    ImportDate       DATETIME NOT NULL,
    IDPartner        INTEGER,
    IDOtpremnica     INTEGER,
    OtpremnicaSustav INTEGER,
    OriginalRecived  INTEGER  NOT NULL
                              DEFAULT (0),
    DateRecived      DATETIME,
    Booking          TEXT
);-- Table: AWBNew

CREATE TABLE IF NOT EXISTS AWBNew (
    Id         INTEGER  PRIMARY KEY AUTOINCREMENT,
    ImportDate DATETIME NOT NULL,
    IDPartner  INTEGER  NOT NULL,
    Name       TEXT     UNIQUE,
    Komentar   TEXT,
    RateToHigh INTEGER  NOT NULL
                        DEFAULT (0),
    TTService  INTEGER  NOT NULL
                        DEFAULT (0),
    NoService  INTEGER  NOT NULL
                        DEFAULT (0),
    Booking    TEXT,
    Weight     DECIMAL
);-- Table: BankaIzvodi

CREATE TABLE IF NOT EXISTS BankaIzvodi (
    ID            INTEGER  NOT NULL
                           PRIMARY KEY,
    IDZirac       INTEGER  NOT NULL
                           CONSTRAINT IZVODI_ZIRAC REFERENCES Zirac (ID) ON DELETE CASCADE,
    RedniBroj     INTEGER  NOT NULL,
    DatumUnosa    DATETIME NOT NULL,
    DatumIzvadka  DATETIME NOT NULL,
    BrojRacun     TEXT     NOT NULL,
    PocetnoStanje DECIMAL  NOT NULL,
    ZavrsnoStanje DECIMAL  NOT NULL,
    UkupnoUplata  DECIMAL  NOT NULL,
    UkupnoIsplata DECIMAL  NOT NULL
);-- Table: BankaIzvodiPrometi

CREATE TABLE IF NOT EXISTS BankaIzvodiPrometi (
    ID                INTEGER        NOT NULL
                                     PRIMARY KEY,
    IDIzvod           INTEGER        NOT NULL
                                     CONSTRAINT PROMETI_IZVODI REFERENCES BankaIzvodi (ID) ON DELETE CASCADE,
    OznakaTransakcije TEXT (2)       NOT NULL,
    PartnerRacun      TEXT (18)      NOT NULL,
    PartnerNaziv      TEXT (35)      NOT NULL,
    Iznos             DECIMAL (0, 2) NOT NULL,
    BrojZaduzenje     TEXT (24)      NOT NULL,
    BrojOdobrenje     TEXT (24)      NOT NULL,
    Opis              TEXT (36)      NOT NULL,
    Referenca         TEXT (32)      NOT NULL,
    DatumValute       DATETIME       NOT NULL,
    rbr               INTEGER        NOT NULL
);-- Table: BankaIzvodiPrometiNovi

CREATE TABLE IF NOT EXISTS BankaIzvodiPrometiNovi (
    ID                INTEGER  PRIMARY KEY
                               NOT NULL,
    IDIzvod           INTEGER  NOT NULL,
    OznakaTransakcije TEXT     NOT NULL,
    PartnerRacun      TEXT     NOT NULL
                               DEFAULT (''),
    PartnerNaziv      TEXT     NOT NULL
                               DEFAULT (''),
    PartnerAdresa     TEXT     NOT NULL
                               DEFAULT (''),
    PartnerSjediste   TEXT     NOT NULL
                               DEFAULT (''),
    DatumValute       DATETIME NOT NULL,
    DatumIzvrsenje    DATETIME NOT NULL,
    Valuta            TEXT,
    IznosValuta       DECIMAL,
    Tecaj             DECIMAL,
    Iznos             DECIMAL  NOT NULL,
    PozivPlatitelj    TEXT,
    PozivPrimatelj    TEXT,
    SifraNamjene      TEXT,
    Opis              TEXT,
    FINAIdent         TEXT,
    BankaIdent        TEXT     NOT NULL,
    rbr               INTEGER  NOT NULL
                               DEFAULT 0
);-- Table: BankaIzvodiPrometVeze

CREATE TABLE IF NOT EXISTS BankaIzvodiPrometVeze (
    ID              INTEGER NOT NULL
                            PRIMARY KEY
                            CONSTRAINT FK_BankaIzvodiPrometi_Veze REFERENCES BankaIzvodiPrometi (ID) ON DELETE CASCADE,
    VrstaDokumenta  INTEGER NOT NULL
                            DEFAULT ( -1),
    IDDokument      INTEGER NOT NULL
                            DEFAULT ( -1),
    IDRacunPlacanje INTEGER NOT NULL
                            DEFAULT ( -1),
    IDZiracPromet   INTEGER NOT NULL
);-- Table: BankaIzvodiPrometVezeNovi

CREATE TABLE IF NOT EXISTS BankaIzvodiPrometVezeNovi (
    ID              INTEGER NOT NULL
                            PRIMARY KEY
                            CONSTRAINT FK_BankaIzvodiPrometiNovi_Veze REFERENCES BankaIzvodiPrometiNovi (ID) ON DELETE CASCADE,
    VrstaDokumenta  INTEGER NOT NULL
                            DEFAULT ( -1),
    IDDokument      INTEGER NOT NULL
                            DEFAULT ( -1),
    IDRacunPlacanje INTEGER NOT NULL
                            DEFAULT ( -1),
    IDZiracPromet   INTEGER NOT NULL
);-- Table: Blagajna

CREATE TABLE IF NOT EXISTS Blagajna (
    ID                 INTEGER  PRIMARY KEY AUTOINCREMENT
                                NOT NULL,
    Naziv              TEXT     NOT NULL
                                UNIQUE,
    DatumOtvoren       DATETIME NOT NULL,
    PocetnoStanje      DECIMAL  NOT NULL
                                DEFAULT 0,
    Stanje             DECIMAL  DEFAULT 0,
    IDValuta           INTEGER  NOT NULL,
    NumeriranjeZajedno INTEGER  DEFAULT (0) 
);-- Table: BlagajnaPrometi

CREATE TABLE IF NOT EXISTS BlagajnaPrometi (
    ID         INTEGER  PRIMARY KEY AUTOINCREMENT
                        NOT NULL
                        UNIQUE,
    IDBlagajna INTEGER  NOT NULL,
    Broj       INTEGER  NOT NULL,
    Datum      DATETIME NOT NULL,
    Iznos      DECIMAL  NOT NULL,
    Opis       TEXT,
    Subjekt    TEXT     NOT NULL,
    Blagajnik  TEXT,
    Vrsta      INTEGER  NOT NULL,
    Stavka     TEXT,
    Konto      TEXT
);-- Table: DostavnicaArtikli

CREATE TABLE IF NOT EXISTS DostavnicaArtikli (
    artikal      INTEGER,
    rbr          INTEGER,
    Mjera        INTEGER,
    Ukupno       DECIMAL,
    PorezIznos   DECIMAL,
    PorezStopa   DECIMAL,
    TBP          INTEGER,
    Cijena       DECIMAL,
    Rabat        DECIMAL,
    RabatPosto   DECIMAL,
    NabCijena    DECIMAL,
    CijenaNabava DECIMAL,
    Kolicina     DECIMAL,
    Naziv        TEXT,
    Sifra        TEXT,
    ID           INTEGER PRIMARY KEY,
    IDArtikal    INTEGER,
    IDDostavnica INTEGER,
    DodatniTekst TEXT,
    Skonto       DECIMAL DEFAULT 0,
    SkontoPosto  DECIMAL DEFAULT 0
);-- Table: DostavnicaArtikliDodatno

CREATE TABLE IF NOT EXISTS DostavnicaArtikliDodatno (
    ID        INTEGER PRIMARY KEY
                      NOT NULL,
    Dodatno1  TEXT,
    Dodatno2  TEXT,
    Dodatno3  TEXT,
    Dodatno4  TEXT,
    Dodatno5  TEXT,
    Dodatno6  TEXT,
    Dodatno7  TEXT,
    Dodatno8  TEXT,
    Dodatno9  NUMERIC,
    Dodatno10 NUMERIC
);-- Table: DostavnicaDobavljacaPrivitci

CREATE TABLE IF NOT EXISTS DostavnicaDobavljacaPrivitci (
    ID           INTEGER NOT NULL
                         PRIMARY KEY AUTOINCREMENT,
    IDDostavnica INTEGER NOT NULL
                         CONSTRAINT rel_dostavnicadobavljaca_privitak REFERENCES DostavniceDobavljaca (ID) ON DELETE CASCADE,
    FileName     TEXT    NOT NULL,
    File         TEXT    NOT NULL
);-- Table: DostavnicaMaloArtikli

CREATE TABLE IF NOT EXISTS DostavnicaMaloArtikli (
    artikal      INTEGER,
    rbr          INTEGER,
    Mjera        INTEGER,
    Ukupno       DECIMAL,
    PorezIznos   DECIMAL,
    PorezStopa   DECIMAL,
    TBP          INTEGER,
    Cijena       DECIMAL,
    Rabat        DECIMAL,
    RabatPosto   DECIMAL,
    NabCijena    DECIMAL,
    CijenaNabava DECIMAL,
    Kolicina     DECIMAL,
    Naziv        TEXT,
    Sifra        TEXT,
    ID           INTEGER PRIMARY KEY,
    IDArtikal    INTEGER,
    IDDostavnica INTEGER,
    DodatniTekst TEXT,
    Skonto       DECIMAL DEFAULT 0,
    SkontoPosto  DECIMAL DEFAULT 0
);-- Table: DostavnicaMaloArtikliDodatno

CREATE TABLE IF NOT EXISTS DostavnicaMaloArtikliDodatno (
    ID        INTEGER PRIMARY KEY
                      NOT NULL,
    Dodatno1  TEXT,
    Dodatno2  TEXT,
    Dodatno3  TEXT,
    Dodatno4  TEXT,
    Dodatno5  TEXT,
    Dodatno6  TEXT,
    Dodatno7  TEXT,
    Dodatno8  TEXT,
    Dodatno9  NUMERIC,
    Dodatno10 NUMERIC
);-- Table: DostavnicaMaloNormativ

CREATE TABLE IF NOT EXISTS DostavnicaMaloNormativ (
    IDDostavnicaArtikli INTEGER NOT NULL,
    IDDostavnica        INTEGER NOT NULL,
    IDArtikal           INTEGER NOT NULL,
    Kolicina            DECIMAL NOT NULL,
    Artikal             INTEGER NOT NULL,
    rbr                 INTEGER NOT NULL,
    NormativNabCijena   DECIMAL
);-- Table: DostavnicaMaloPrivitci

CREATE TABLE IF NOT EXISTS DostavnicaMaloPrivitci (
    ID           INTEGER NOT NULL
                         PRIMARY KEY AUTOINCREMENT,
    IDDostavnica INTEGER NOT NULL
                         CONSTRAINT rel_dostavnicamalo_privitak REFERENCES DostavniceMalo (ID) ON DELETE CASCADE,
    FileName     TEXT    NOT NULL,
    File         TEXT    NOT NULL
);-- Table: DostavnicaNormativ

CREATE TABLE IF NOT EXISTS DostavnicaNormativ (
    IDDostavnicaArtikli INTEGER NOT NULL,
    IDDostavnica        INTEGER NOT NULL,
    IDArtikal           INTEGER NOT NULL,
    Kolicina            DECIMAL NOT NULL,
    Artikal             INTEGER NOT NULL,
    rbr                 INTEGER NOT NULL,
    NormativNabCijena   DECIMAL
);-- Table: DostavnicaPrivitci

CREATE TABLE IF NOT EXISTS DostavnicaPrivitci (
    ID           INTEGER NOT NULL
                         PRIMARY KEY AUTOINCREMENT,
    IDDostavnica INTEGER NOT NULL
                         CONSTRAINT rel_dostavnica_privitak REFERENCES Dostavnice (ID) ON DELETE CASCADE,
    FileName     TEXT    NOT NULL,
    File         TEXT    NOT NULL
);-- Table: Dostavnice

CREATE TABLE IF NOT EXISTS Dostavnice (
    storno       INTEGER,
    Datum        DATETIME,
    ID           INTEGER  PRIMARY KEY,
    Iznos        DECIMAL,
    Odgoda       INTEGER,
    Partner      INTEGER,
    Porez        DECIMAL,
    Sveukupno    DECIMAL,
    Ukupno       DECIMAL,
    Broj         INTEGER,
    Rabat        DECIMAL,
    Placeno      INTEGER  DEFAULT (0),
    PlacenoDatum DATETIME,
    BrojDodatno  TEXT,
    IDFaktura    INTEGER,
    Komentar     TEXT,
    IspisJezik   INTEGER  NOT NULL
                          DEFAULT (0),
    IDValuta     INTEGER,
    Jedinica     DECIMAL  NOT NULL
                          DEFAULT (1),
    Tecaj        DECIMAL  NOT NULL
                          DEFAULT (1),
    IDPonuda     INTEGER,
    Kvacica      INTEGER  NOT NULL
                          DEFAULT (0),
    IDDostavljac INTEGER  DEFAULT ( -1),
    IDOperater   INTEGER  DEFAULT ( -1),
    Izradio      TEXT,
    IDKontakt    INTEGER  DEFAULT ( -1),
    IDVozilo     INTEGER  DEFAULT ( -1),
    Skonto       DECIMAL  DEFAULT 0,
    MailCheck    DATETIME
);-- Table: DostavniceDobavljaca

CREATE TABLE IF NOT EXISTS DostavniceDobavljaca (
    ID            INTEGER  PRIMARY KEY,
    Broj          INTEGER,
    Datum         DATETIME,
    Partner       INTEGER,
    Odgoda        INTEGER,
    storno        INTEGER,
    DobavljacBroj TEXT,
    Kupovni       DECIMAL,
    Rabat         DECIMAL,
    Ukupno        DECIMAL,
    Porez         DECIMAL,
    Sveukupno     DECIMAL,
    ProdajaUkupno DECIMAL,
    IDUFaktura    INTEGER,
    Komentar      TEXT,
    IDValuta      INTEGER,
    Jedinica      DECIMAL  NOT NULL
                           DEFAULT (1),
    Tecaj         DECIMAL  NOT NULL
                           DEFAULT (1),
    Kvacica       INTEGER  NOT NULL
                           DEFAULT (0),
    Ovisni        DECIMAL  DEFAULT (0),
    IDOperater    INTEGER  DEFAULT ( -1),
    Skonto        DECIMAL  DEFAULT 0
);-- Table: DostavniceDobavljacaArtikli

CREATE TABLE IF NOT EXISTS DostavniceDobavljacaArtikli (
    ID                 INTEGER  PRIMARY KEY,
    IDArtikal          INTEGER,
    IDDostavnica       INTEGER,
    Sifra              TEXT,
    Naziv              TEXT,
    Kolicina           DECIMAL,
    Kupovna            DECIMAL,
    Rabat              DECIMAL,
    RabatPosto         DECIMAL,
    NabCijena          DECIMAL,
    ProdCijena         DECIAMAL,
    Grupa              INTEGER,
    Mjera              INTEGER,
    rbr                INTEGER,
    tbp                INTEGER,
    TBPNabava          INTEGER,
    PorezNabava        DECIMAL,
    PorezStopaNabava   DECIMAL,
    Ovisni             DECIMAL  DEFAULT (0),
    DodatniTekst       TEXT,
    IDSkladiste        INTEGER,
    Skonto             DECIMAL  DEFAULT 0,
    SkontoPosto        DECIMAL  DEFAULT 0,
    MaloprodajnaCijena DECIMAL  DEFAULT 0
);-- Table: DostavniceDobavljacaArtikliDodatno

CREATE TABLE IF NOT EXISTS DostavniceDobavljacaArtikliDodatno (
    ID        INTEGER PRIMARY KEY
                      NOT NULL,
    Dodatno1  TEXT,
    Dodatno2  TEXT,
    Dodatno3  TEXT,
    Dodatno4  TEXT,
    Dodatno5  TEXT,
    Dodatno6  TEXT,
    Dodatno7  TEXT,
    Dodatno8  TEXT,
    Dodatno9  NUMERIC,
    Dodatno10 NUMERIC
);-- Table: DostavniceMalo

CREATE TABLE IF NOT EXISTS DostavniceMalo (
    storno       INTEGER,
    Datum        DATETIME,
    ID           INTEGER  PRIMARY KEY,
    Iznos        DECIMAL,
    Odgoda       INTEGER,
    Partner      INTEGER,
    Porez        DECIMAL,
    Sveukupno    DECIMAL,
    Ukupno       DECIMAL,
    Broj         INTEGER,
    Rabat        DECIMAL,
    Placeno      INTEGER  DEFAULT (0),
    PlacenoDatum DATETIME,
    BrojDodatno  TEXT,
    IDFaktura    INTEGER,
    Komentar     TEXT,
    IspisJezik   INTEGER  NOT NULL
                          DEFAULT (0),
    IDValuta     INTEGER,
    Jedinica     DECIMAL  NOT NULL
                          DEFAULT (1),
    Tecaj        DECIMAL  NOT NULL
                          DEFAULT (1),
    IDPonuda     INTEGER,
    Kvacica      INTEGER  NOT NULL
                          DEFAULT (0),
    IDDostavljac INTEGER  DEFAULT ( -1),
    IDOperater   INTEGER  DEFAULT ( -1),
    Izradio      TEXT,
    IDKontakt    INTEGER  DEFAULT ( -1),
    IDVozilo     INTEGER  DEFAULT ( -1),
    Skonto       DECIMAL  DEFAULT 0,
    MailCheck    DATETIME
);-- Table: EPlatiPayments

CREATE TABLE IF NOT EXISTS EPlatiPayments (
    Id                     INTEGER  PRIMARY KEY AUTOINCREMENT,
    Datum                  DATETIME NOT NULL
                                    DEFAULT (DATETIME('now') ),
    VrstaDokument          INTEGER  NOT NULL,
    IDDokument             INTEGER  NOT NULL,
    IDZiro                 INTEGER  NOT NULL,
    merERPPaymentId        TEXT     NOT NULL,
    endToEndIdentification TEXT,
    DEBTCurrency           TEXT,
    DEBTAccount            TEXT     NOT NULL,
    CREDCurrency           TEXT,
    CREDAccount            TEXT     NOT NULL,
    CREDName               TEXT     NOT NULL,
    transactionStatus      TEXT     NOT NULL,
    merPaymentId           TEXT     NOT NULL,
    merChangeTime          DATETIME NOT NULL,
    scaRedirect            TEXT,
    paymentAmount          DECIMAL  NOT NULL,
    paymentCurrency        TEXT     NOT NULL,
    IsBulk                 INTEGER  NOT NULL
                                    DEFAULT (0) 
);-- Table: EPlatiTransactions

CREATE TABLE IF NOT EXISTS EPlatiTransactions (
    ID                                INTEGER  PRIMARY KEY AUTOINCREMENT,
    Datum                             DATETIME NOT NULL
                                               DEFAULT (DATETIME('now') ),
    transactionId                     TEXT,
    entryReference                    TEXT,
    endToEndId                        TEXT,
    batchIndicator                    INTEGER,
    batchNumberOfTransactions         INTEGER,
    mandateId                         TEXT,
    checkId                           TEXT,
    creditorId                        TEXT,
    bookingDate                       DATETIME,
    valueDate                         DATETIME,
    transactionAmount                 DECIMAL  NOT NULL,
    transactionAmountCurrency         TEXT     NOT NULL,
    creditorName                      TEXT,
    creditorIBAN                      TEXT,
    ultimateCreditor                  TEXT,
    debtorName                        TEXT,
    debtorIBAN                        TEXT,
    ultimateDebtor                    TEXT,
    remittanceInformationUnstructured TEXT,
    remittanceInformationStructured   TEXT,
    balanceAfterTransaction           DECIMAL,
    merChangeTime                     DATETIME NOT NULL,
    entryReferenceInt                 INTEGER  AS (CAST (entryReference AS INTEGER) ) 
);-- Table: ERacuni

CREATE TABLE IF NOT EXISTS ERacuni (
    ID              INTEGER  PRIMARY KEY AUTOINCREMENT,
    VrstaDokumenta  INTEGER  NOT NULL,
    ElectronicID    TEXT     NOT NULL,
    StatusDokumenta INTEGER  NOT NULL,
    DatumObrade     DATETIME NOT NULL,
    NazivSender     TEXT,
    OIBSender       TEXT,
    MailSender      TEXT,
    NazivPrimatelj  TEXT,
    OIBPrimatelj    TEXT,
    MailPrimatelj   TEXT,
    BrojDokumenta   TEXT,
    DatumDokumenta  DATETIME,
    FileName        TEXT     NOT NULL,
    Privitci        TEXT,
    IDDokument      INTEGER  NOT NULL
                             DEFAULT ( -1),
    Iznos           DECIMAL,
    Valuta          TEXT,
    eProvider       TEXT,
    CopyIndicator      TEXT
);-- Table: ERacuniDodatno

CREATE TABLE IF NOT EXISTS ERacuniDodatno (
    ID              INTEGER  PRIMARY KEY AUTOINCREMENT
                             UNIQUE
                             NOT NULL,
    IDDokument      INTEGER  NOT NULL,
    VrstaDokument   INTEGER  NOT NULL,
    SifraFina       TEXT,
    RefNarudzbenica TEXT,
    RefOtpremnica   TEXT,
    RefPonuda       TEXT,
    RefUgovor       TEXT,
    RefPrimka       TEXT,
    RefProjekt      TEXT,
    RefKupac        TEXT,
    RefDatum        DATETIME,
    DeliveryID      TEXT,
    DeliveryCity    TEXT,
    DeliveryAdress  TEXT,
    ProfileID       TEXT,
    InvoiceTypeCode TEXT,
    HRObracunPDVPoNaplati TEXT
);-- Table: FakturaArtikli

CREATE TABLE IF NOT EXISTS FakturaArtikli (
    artikal      INTEGER,
    rbr          INTEGER,
    Mjera        INTEGER,
    Ukupno       DECIMAL,
    PorezIznos   DECIMAL,
    PorezStopa   DECIMAL,
    TBP          INTEGER,
    Cijena       DECIMAL,
    Rabat        DECIMAL,
    RabatPosto   DECIMAL,
    NabCijena    DECIMAL,
    CijenaNabava DECIMAL,
    Kolicina     DECIMAL,
    Naziv        TEXT,
    Sifra        TEXT,
    ID           INTEGER PRIMARY KEY,
    IDArtikal    INTEGER,
    IDFaktura    INTEGER,
    DodatniTekst TEXT,
    Skonto       DECIMAL DEFAULT 0,
    SkontoPosto  DECIMAL DEFAULT 0
);-- Table: FakturaArtikliDodatno

CREATE TABLE IF NOT EXISTS FakturaArtikliDodatno (
    ID        INTEGER PRIMARY KEY
                      NOT NULL,
    Dodatno1  TEXT,
    Dodatno2  TEXT,
    Dodatno3  TEXT,
    Dodatno4  TEXT,
    Dodatno5  TEXT,
    Dodatno6  TEXT,
    Dodatno7  TEXT,
    Dodatno8  TEXT,
    Dodatno9  NUMERIC,
    Dodatno10 NUMERIC
);-- Table: FakturaArtikliIno

CREATE TABLE IF NOT EXISTS FakturaArtikliIno (
    IDFaktura        INTEGER NOT NULL,
    IDFakturaArtikal INTEGER NOT NULL,
    Naziv            TEXT    NOT NULL,
    DodatniTekst     TEXT
);-- Table: FakturaArtikliMalo

CREATE TABLE IF NOT EXISTS FakturaArtikliMalo (
    artikal      INTEGER,
    rbr          INTEGER,
    Mjera        INTEGER,
    Ukupno       DECIMAL,
    PorezIznos   DECIMAL,
    PorezStopa   DECIMAL,
    TBP          INTEGER,
    Cijena       DECIMAL,
    Rabat        DECIMAL,
    RabatPosto   DECIMAL,
    NabCijena    DECIMAL,
    CijenaNabava DECIMAL,
    Kolicina     DECIMAL,
    Naziv        TEXT,
    Sifra        TEXT,
    ID           INTEGER PRIMARY KEY,
    IDArtikal    INTEGER,
    IDFaktura    INTEGER,
    DodatniTekst TEXT,
    Skonto       DECIMAL DEFAULT 0,
    SkontoPosto  DECIMAL DEFAULT 0
);-- Table: FakturaArtikliMaloDodatno

CREATE TABLE IF NOT EXISTS FakturaArtikliMaloDodatno (
    ID        INTEGER PRIMARY KEY
                      NOT NULL,
    Dodatno1  TEXT,
    Dodatno2  TEXT,
    Dodatno3  TEXT,
    Dodatno4  TEXT,
    Dodatno5  TEXT,
    Dodatno6  TEXT,
    Dodatno7  TEXT,
    Dodatno8  TEXT,
    Dodatno9  NUMERIC,
    Dodatno10 NUMERIC
);-- Table: FakturaArtikliMaloIno

CREATE TABLE IF NOT EXISTS FakturaArtikliMaloIno (
    IDFaktura        INTEGER NOT NULL,
    IDFakturaArtikal INTEGER NOT NULL,
    Naziv            TEXT    NOT NULL,
    DodatniTekst     TEXT
);-- Table: FakturaArtikliMaloProlazni

CREATE TABLE IF NOT EXISTS FakturaArtikliMaloProlazni (
    ID              INTEGER NOT NULL
                            PRIMARY KEY AUTOINCREMENT,
    IDFaktura       INTEGER NOT NULL,
    Naziv           TEXT,
    DodatniTekst    TEXT,
    NabCijena       DECIMAL,
    Rabat           DECIMAL,
    RabatPosto      DECIMAL,
    Kolicina        DECIMAL,
    Cijena          DECIMAL,
    Mjera           TEXT,
    Skonto          DECIMAL,
    SkontoPosto     DECIMAL,
    TBP             INTEGER,
    PorezStopa      DECIMAL,
    PorezIznos      DECIMAL,
    Ukupno          DECIMAL,
    NazivIno        TEXT,
    DodatniTekstIno TEXT,
    KPD2025         TEXT,
    rbr             INTEGER
);-- Table: FakturaArtikliMaloProlazniDodatno

CREATE TABLE IF NOT EXISTS FakturaArtikliMaloProlazniDodatno (
    ID        INTEGER PRIMARY KEY
                      NOT NULL,
    Dodatno1  TEXT,
    Dodatno2  TEXT,
    Dodatno3  TEXT,
    Dodatno4  TEXT,
    Dodatno5  TEXT,
    Dodatno6  TEXT,
    Dodatno7  TEXT,
    Dodatno8  TEXT,
    Dodatno9  NUMERIC,
    Dodatno10 NUMERIC
);-- Table: FakturaArtikliProlazni

CREATE TABLE IF NOT EXISTS FakturaArtikliProlazni (
    ID              INTEGER NOT NULL
                            PRIMARY KEY AUTOINCREMENT,
    IDFaktura       INTEGER NOT NULL,
    Naziv           TEXT,
    DodatniTekst    TEXT,
    NabCijena       DECIMAL,
    Rabat           DECIMAL,
    RabatPosto      DECIMAL,
    Kolicina        DECIMAL,
    Cijena          DECIMAL,
    Mjera           TEXT,
    Skonto          DECIMAL,
    SkontoPosto     DECIMAL,
    TBP             INTEGER,
    PorezStopa      DECIMAL,
    PorezIznos      DECIMAL,
    Ukupno          DECIMAL,
    NazivIno        TEXT,
    DodatniTekstIno TEXT,
    KPD2025         TEXT,
    rbr             INTEGER
);-- Table: FakturaArtikliProlazniDodatno

CREATE TABLE IF NOT EXISTS FakturaArtikliProlazniDodatno (
    ID        INTEGER PRIMARY KEY
                      NOT NULL,
    Dodatno1  TEXT,
    Dodatno2  TEXT,
    Dodatno3  TEXT,
    Dodatno4  TEXT,
    Dodatno5  TEXT,
    Dodatno6  TEXT,
    Dodatno7  TEXT,
    Dodatno8  TEXT,
    Dodatno9  NUMERIC,
    Dodatno10 NUMERIC
);-- Table: FakturaDostavnice

CREATE TABLE IF NOT EXISTS FakturaDostavnice (
    IDFaktura    INTEGER NOT NULL,
    IDDostavnica INTEGER NOT NULL,
    rbr          INTEGER NOT NULL
);-- Table: FakturaMaloDostavnice

CREATE TABLE IF NOT EXISTS FakturaMaloDostavnice (
    IDFaktura    INTEGER NOT NULL,
    IDDostavnica INTEGER NOT NULL,
    rbr          INTEGER NOT NULL
);-- Table: FakturaMaloNormativ

CREATE TABLE IF NOT EXISTS FakturaMaloNormativ (
    IDFakturaArtikli  INTEGER NOT NULL,
    IDFaktura         INTEGER NOT NULL,
    IDArtikal         INTEGER NOT NULL,
    Kolicina          DECIMAL NOT NULL,
    Artikal           INTEGER NOT NULL,
    rbr               INTEGER NOT NULL,
    NormativNabCijena DECIMAL
);-- Table: FakturaNormativ

CREATE TABLE IF NOT EXISTS FakturaNormativ (
    IDFakturaArtikli  INTEGER NOT NULL,
    IDFaktura         INTEGER NOT NULL,
    IDArtikal         INTEGER NOT NULL,
    Kolicina          DECIMAL NOT NULL,
    Artikal           INTEGER NOT NULL,
    rbr               INTEGER NOT NULL,
    NormativNabCijena DECIMAL
);-- Table: Fakture

CREATE TABLE IF NOT EXISTS Fakture (
    IDPonuda        INTEGER,
    storno          INTEGER,
    Datum           DATETIME,
    ID              INTEGER  PRIMARY KEY,
    Iznos           DECIMAL,
    Odgoda          INTEGER,
    Partner         INTEGER,
    Porez           DECIMAL,
    Sveukupno       DECIMAL,
    Ukupno          DECIMAL,
    Broj            INTEGER,
    Rabat           DECIMAL,
    Placeno         INTEGER  DEFAULT (0),
    PlacenoDatum    DATETIME,
    BrojDodatno     TEXT,
    Komentar        TEXT,
    IDNacPlac       INTEGER  DEFAULT (0),
    IspisJezik      INTEGER  NOT NULL
                             DEFAULT (0),
    IDValuta        INTEGER,
    Jedinica        DECIMAL  NOT NULL
                             DEFAULT (1),
    Tecaj           DECIMAL  NOT NULL
                             DEFAULT (1),
    DatumOtpreme    DATETIME,
    IDOperater      INTEGER  DEFAULT ( -1),
    Izradio         TEXT,
    Model           TEXT,
    PozivBroj       TEXT,
    Skonto          DECIMAL  DEFAULT 0,
    Prolazna        INTEGER  DEFAULT 0,
    MailCheck       DATETIME,
    IDFiskalizacija INTEGER,
    StornoREF       INTEGER
);-- Table: FaktureMalo

CREATE TABLE IF NOT EXISTS FaktureMalo (
    IDPonuda        INTEGER,
    storno          INTEGER,
    Datum           DATETIME,
    ID              INTEGER  PRIMARY KEY,
    Iznos           DECIMAL,
    Odgoda          INTEGER,
    Partner         INTEGER,
    Porez           DECIMAL,
    Sveukupno       DECIMAL,
    Ukupno          DECIMAL,
    Broj            INTEGER,
    Rabat           DECIMAL,
    Placeno         INTEGER  DEFAULT (0),
    PlacenoDatum    DATETIME,
    BrojDodatno     TEXT,
    Komentar        TEXT,
    IDNacPlac       INTEGER  DEFAULT (0),
    IspisJezik      INTEGER  NOT NULL
                             DEFAULT (0),
    IDValuta        INTEGER,
    Jedinica        DECIMAL  NOT NULL
                             DEFAULT (1),
    Tecaj           DECIMAL  NOT NULL
                             DEFAULT (1),
    DatumOtpreme    DATETIME,
    IDOperater      INTEGER  DEFAULT ( -1),
    Izradio         TEXT,
    Model           TEXT,
    PozivBroj       TEXT,
    Skonto          DECIMAL  DEFAULT 0,
    Prolazna        INTEGER  DEFAULT 0,
    MailCheck       DATETIME,
    IDFiskalizacija INTEGER,
    StornoREF       INTEGER
);-- Table: FaktureMaloPlacanje

CREATE TABLE IF NOT EXISTS FaktureMaloPlacanje (
    ID             INTEGER  PRIMARY KEY
                            NOT NULL,
    IDFakture      INTEGER  NOT NULL,
    Datum          DATETIME NOT NULL,
    Iznos          DECIMAL  NOT NULL,
    rbr            INTEGER  NOT NULL,
    entryReference TEXT
);-- Table: FaktureMaloPorezi

CREATE TABLE IF NOT EXISTS FaktureMaloPorezi (
    ID        INTEGER PRIMARY KEY AUTOINCREMENT
                      NOT NULL,
    IDFaktura INTEGER NOT NULL,
    IDPorez   INTEGER NOT NULL,
    Stopa     DECIMAL NOT NULL,
    Osnovica  DECIMAL NOT NULL,
    Iznos     DECIMAL NOT NULL
);-- Table: FaktureMaloPrivitci

CREATE TABLE IF NOT EXISTS FaktureMaloPrivitci (
    ID        INTEGER NOT NULL
                      PRIMARY KEY AUTOINCREMENT,
    IDFaktura INTEGER NOT NULL,
    FileName  TEXT    NOT NULL,
    File      TEXT    NOT NULL
);-- Table: FakturePlacanje

CREATE TABLE IF NOT EXISTS FakturePlacanje (
    ID             INTEGER  PRIMARY KEY
                            NOT NULL,
    IDFakture      INTEGER  NOT NULL,
    Datum          DATETIME NOT NULL,
    Iznos          DECIMAL  NOT NULL,
    rbr            INTEGER  NOT NULL,
    entryReference TEXT
);-- Table: FakturePorezi

CREATE TABLE IF NOT EXISTS FakturePorezi (
    ID        INTEGER PRIMARY KEY AUTOINCREMENT
                      NOT NULL,
    IDFaktura INTEGER NOT NULL,
    IDPorez   INTEGER NOT NULL,
    Stopa     DECIMAL NOT NULL,
    Osnovica  DECIMAL NOT NULL,
    Iznos     DECIMAL NOT NULL
);-- Table: FakturePrivitci

CREATE TABLE IF NOT EXISTS FakturePrivitci (
    ID        INTEGER NOT NULL
                      PRIMARY KEY AUTOINCREMENT,
    IDFaktura INTEGER NOT NULL,
    FileName  TEXT    NOT NULL,
    File      TEXT    NOT NULL
);-- Table: FiskalizacijaPoslovneJedinicePrijave

CREATE TABLE IF NOT EXISTS FiskalizacijaPoslovneJedinicePrijave (
    ID                       INTEGER  PRIMARY KEY
                                      NOT NULL,
    IDPrijava                INTEGER  NOT NULL,
    VrstaPoslovna            INTEGER  NOT NULL,
    PoslovnaOznaka           TEXT     NOT NULL,
    PoreznaOdgovor           TEXT,
    DatumPrijave             DATETIME NOT NULL,
    OznakaZatvaranja         TEXT,
    DatumZatvaranje          DATETIME,
    PoreznaOdgovorZatvaranje TEXT,
    Demo                     INT      DEFAULT 0
);-- Table: FiskalizacijaPrijave

CREATE TABLE IF NOT EXISTS FiskalizacijaPrijave (
    ID           INTEGER  PRIMARY KEY AUTOINCREMENT
                          NOT NULL,
    Postavke     TEXT     NOT NULL,
    DatumPrijave DATETIME NOT NULL,
    DatumOdjave  DATETIME,
    Demo         INT      DEFAULT 0
);-- Table: FiskalizacijaRacuni

CREATE TABLE IF NOT EXISTS FiskalizacijaRacuni (
    ID               INTEGER  PRIMARY KEY AUTOINCREMENT
                              NOT NULL,
    IDRacun          INTEGER  NOT NULL,
    VrstaRacun       INTEGER  NOT NULL,
    BrojRacun        INTEGER  NOT NULL,
    DatumRacun       DATETIME NOT NULL,
    OIBOperater      TEXT     NOT NULL,
    PoslovnaJedinica TEXT,
    NaplatniUredjaj  TEXT,
    NaknadnaDostava  TEXT     NOT NULL,
    JIR              TEXT,
    ZK               TEXT,
    OdgovorPorezna   TEXT,
    DatumOdgovor     DATETIME
);-- Table: Fondovi

CREATE TABLE IF NOT EXISTS Fondovi (
    ID            INTEGER  PRIMARY KEY
                           NOT NULL,
    Naziv         NVARCHAR NOT NULL,
    IDPorez       INTEGER,
    Posto         DECIMAL,
    IDFondParent  INTEGER,
    RbrFondParent INTEGER  DEFAULT (0),
    Sustav        INTEGER  NOT NULL
                           DEFAULT ( -1),
    Aktivan       INTEGER  NOT NULL
                           DEFAULT (1),
    Uvjetan       INTEGER  NOT NULL
                           DEFAULT (1) 
);-- Table: FondoviPrometi

CREATE TABLE IF NOT EXISTS FondoviPrometi (
    ID             INTEGER  PRIMARY KEY
                            NOT NULL,
    IDFond         INTEGER  NOT NULL,
    IDDokument     INTEGER  NOT NULL
                            DEFAULT ( -1),
    VrstaDokument  INTEGER  NOT NULL
                            DEFAULT ( -1),
    Datum          DATETIME NOT NULL,
    Iznos          DECIMAL  NOT NULL,
    Komentar       TEXT,
    IDPrometParent INTEGER
);-- Table: GotoviProizvodiSkladiste

CREATE TABLE IF NOT EXISTS GotoviProizvodiSkladiste (
    ID       INTEGER PRIMARY KEY AUTOINCREMENT
                     UNIQUE
                     NOT NULL,
    Sifra    TEXT    UNIQUE
                     NOT NULL,
    Naziv    TEXT    NOT NULL,
    Dodatno  TEXT,
    Dodatni1 TEXT,
    Dodatni2 TEXT,
    Dodatni3 TEXT,
    Dodatni4 TEXT,
    Dodatni5 TEXT,
    Dodatni6 TEXT,
    Kolicina DECIMAL NOT NULL
                     DEFAULT (0),
    Aktivan  INTEGER NOT NULL
                     DEFAULT (1),
    IDMjera  INTEGER NOT NULL
                     DEFAULT ( -1),
    IDPorez  INTEGER NOT NULL
                     DEFAULT ( -1) 
);-- Table: Grupe

CREATE TABLE IF NOT EXISTS Grupe (
    ID    INTEGER PRIMARY KEY,
    Naziv TEXT
);-- Table: GrupePartnera

CREATE TABLE IF NOT EXISTS GrupePartnera (
    ID    INTEGER PRIMARY KEY AUTOINCREMENT
                  NOT NULL
                  UNIQUE,
    Naziv TEXT    NOT NULL
                  UNIQUE
);-- Table: Inventure

CREATE TABLE IF NOT EXISTS Inventure (
    ID                 INTEGER  NOT NULL
                                PRIMARY KEY AUTOINCREMENT,
    Broj               INTEGER  NOT NULL,
    Datum              DATETIME NOT NULL,
    Zakljucena         INTEGER  NOT NULL
                                DEFAULT (0),
    NabavnaVrijednost  DECIMAL  NOT NULL
                                DEFAULT (0),
    ProdajnaVrijednost DECIMAL  NOT NULL
                                DEFAULT (0),
    NabavnaRazlika     DECIMAL,
    ProdajnaRazlika    DECIMAL,
    BrojArtikala       INTEGER  NOT NULL
                                DEFAULT (0),
    Komentar           TEXT
);-- Table: InventureArtikli

CREATE TABLE IF NOT EXISTS InventureArtikli (
    ID            INTEGER NOT NULL
                          PRIMARY KEY AUTOINCREMENT,
    IDInventure   INTEGER NOT NULL,
    IDArtikal     INTEGER ,
    KolicinaStara DECIMAL NOT NULL,
    KolicinaNova  DECIMAL,
    NabCijena     DECIMAL NOT NULL,
    ProdCijena    DECIMAL NOT NULL,
    rbr           INTEGER NOT NULL
);-- Table: mail_adrese

CREATE TABLE IF NOT EXISTS mail_adrese (
    ID     INTEGER NOT NULL
                   PRIMARY KEY AUTOINCREMENT,
    adresa TEXT    NOT NULL,
    naziv  TEXT    NULL
);-- Table: mail_poruke

CREATE TABLE IF NOT EXISTS mail_poruke (
    ID     INTEGER NOT NULL
                   PRIMARY KEY AUTOINCREMENT,
    poruka TEXT    NOT NULL,
    naslov TEXT    NULL
);-- Table: Mjere

CREATE TABLE IF NOT EXISTS Mjere (
    ID        INTEGER PRIMARY KEY,
    Naziv,
    XMLOznaka TEXT
);-- Table: NacinPlacanja

CREATE TABLE IF NOT EXISTS NacinPlacanja (
    ID      INTEGER PRIMARY KEY AUTOINCREMENT
                    NOT NULL,
    Naziv   TEXT    NOT NULL,
    Oznaka  TEXT,
    Osnovni INTEGER NOT NULL
                    DEFAULT 0
);-- Table: Narudzbenica

CREATE TABLE IF NOT EXISTS Narudzbenica (
    ID                     INTEGER  PRIMARY KEY
                                    NOT NULL,
    IDPartner              INTEGER  NOT NULL,
    IDPartnerKontakt       INTEGER,
    Datum                  DATETIME NOT NULL,
    Broj                   INTEGER  NOT NULL,
    BrojDodatno            TEXT,
    TekstPrije             TEXT,
    TekstPoslije           TEXT,
    Vrijednost             DECIMAL  NOT NULL
                                    DEFAULT (0),
    Storno                 INTEGER  DEFAULT (0),
    Komentar               TEXT,
    VrijediDana            INTEGER  NOT NULL
                                    DEFAULT (0),
    IDUFaktura             INTEGER,
    IDNabavnaAkcija        INTEGER,
    IDDostavnicaDobavljaca INTEGER,
    Kvacica                INTEGER  NOT NULL
                                    DEFAULT (0),
    IDOperater             INTEGER  DEFAULT ( -1),
    Izradio                TEXT
);-- Table: NarudzbenicaArtikli

CREATE TABLE IF NOT EXISTS NarudzbenicaArtikli (
    IDNarudzbenica INTEGER NOT NULL,
    IDArtikal      INTEGER NOT NULL
                           DEFAULT ( -1),
    Sifra          TEXT,
    Naziv          TEXT    NOT NULL,
    Kolicina       DECIMAL NOT NULL,
    NabCijena      DECIMAL,
    DodatniTekst   TEXT,
    rbr            INTEGER,
    Mjera          TEXT
);-- Table: NarudzbenicaArtikliDodatno

CREATE TABLE IF NOT EXISTS NarudzbenicaArtikliDodatno (
    ID        INTEGER PRIMARY KEY
                      NOT NULL,
    Dodatno1  TEXT,
    Dodatno2  TEXT,
    Dodatno3  TEXT,
    Dodatno4  TEXT,
    Dodatno5  TEXT,
    Dodatno6  TEXT,
    Dodatno7  TEXT,
    Dodatno8  TEXT,
    Dodatno9  NUMERIC,
    Dodatno10 NUMERIC
);-- Table: NarudzbenicaPrivitci

CREATE TABLE IF NOT EXISTS NarudzbenicaPrivitci (
    ID            INTEGER NOT NULL
                          PRIMARY KEY AUTOINCREMENT,
    IDNaruzbenica INTEGER NOT NULL,
    FileName      TEXT    NOT NULL,
    File          TEXT    NOT NULL
);-- Table: Normativ

CREATE TABLE IF NOT EXISTS Normativ (
    ID    INTEGER PRIMARY KEY
                  NOT NULL,
    Sifra TEXT    NOT NULL,
    Naziv TEXT    NOT NULL
);-- Table: NormativArtikli

CREATE TABLE IF NOT EXISTS NormativArtikli (
    ID         INTEGER PRIMARY KEY
                       NOT NULL,
    IDNormativ INTEGER NOT NULL,
    IDArtikal  INTEGER NOT NULL,
    Artikal    INTEGER NOT NULL,
    Kolicina   DECIMAL NOT NULL,
    Rabat      DECIMAL NOT NULL,
    rbr        INTEGER NOT NULL
);-- Table: NormativiPraviCjenici

CREATE TABLE IF NOT EXISTS NormativiPraviCjenici (
    IDNormativ   INTEGER NOT NULL,
    IDPartner    INTEGER NOT NULL,
    CijenaRabat  DECIMAL NOT NULL,
    Vrsta        INTEGER NOT NULL
                         DEFAULT 0,
    CijenaPopust DECIMAL NOT NULL
                         DEFAULT (0) 
);-- Table: NormativPravi

CREATE TABLE IF NOT EXISTS NormativPravi (
    ID                 INTEGER  PRIMARY KEY
                                NOT NULL,
    Sifra              TEXT     NOT NULL,
    Naziv              TEXT     NOT NULL,
    IDPorez            INTEGER  NOT NULL,
    IDMjera            INTEGER  NOT NULL,
    Cijena             DECIMAL  NOT NULL,
    IDFond             INTEGER,
    MaloprodajnaCijena DECIMAL  DEFAULT 0,
    KPD2025          TEXT,
    UpdatedAt          DATETIME
);-- Table: NormativPraviArtikli

CREATE TABLE IF NOT EXISTS NormativPraviArtikli (
    ID         INTEGER PRIMARY KEY
                       NOT NULL,
    IDNormativ INTEGER NOT NULL,
    IDArtikal  INTEGER NOT NULL,
    Artikal    INTEGER NOT NULL,
    Kolicina   DECIMAL NOT NULL,
    rbr        INTEGER NOT NULL
);-- Table: NormativPraviEuro

CREATE TABLE IF NOT EXISTS NormativPraviEuro (
    IDNormativ            INTEGER PRIMARY KEY,
    CijenaKN              DECIMAL NOT NULL,
    MaloprodajnaCijenaKN  DECIMAL,
    CijenaEUR             DECIMAL,
    MaloprodajnaCijenaEUR DECIMAL
);-- Table: NormativPraviSlike

CREATE TABLE IF NOT EXISTS NormativPraviSlike (
    IDNormativ INTEGER NOT NULL,
    Slika      IMAGE   NOT NULL,
    SlikaFile  TEXT    NOT NULL
                       DEFAULT ''
);-- Table: Operateri

CREATE TABLE IF NOT EXISTS Operateri (
    ID       INTEGER PRIMARY KEY
                     NOT NULL,
    Ime      TEXT    NOT NULL,
    Sifra    TEXT    NOT NULL,
    Lozinka  TEXT    NOT NULL,
    Mail     TEXT,
    Telefon  TEXT,
    Mail1    TEXT,
    Telefon1 TEXT,
    Ovlasti  TEXT,
    Ovlast   INTEGER DEFAULT (1),
    Aktivan  INTEGER DEFAULT (1),
    OIB      TEXT,
    Osnovni  INTEGER NOT NULL
                     DEFAULT 0
);-- Table: Partneri

CREATE TABLE IF NOT EXISTS Partneri (
    ID               INTEGER     PRIMARY KEY,
    Rabat            DECIMAL,
    Adresa           TEXT,
    Kontakt          TEXT,
    mail             TEXT,
    MB               TEXT,
    Mjesto           TEXT,
    Naziv            TEXT,
    Posta            TEXT,
    Tel              TEXT,
    Tel1             TEXT,
    Ziro             TEXT,
    OIB              TEXT,
    Dodatno          TEXT,
    WebAdresa        TEXT,
    Drzava           TEXT,
    IDGrupa          INTEGER,
    IBAN             TEXT,
    SWIFT            TEXT,
    OdgodaPlacanja   INTEGER     DEFAULT 0,
    PorezniBroj      TEXT,
    Aktivan          INTEGER     NOT NULL
                                 DEFAULT 1,
    GDRP             INTEGER     NOT NULL
                                 DEFAULT 0,
    GDRPDatum        DATETIME,
    GDRPVrijedi      DATETIME,
    GDRPZasticen     INTEGER     NOT NULL
                                 DEFAULT (0),
    GLN              TEXT,
    EracunMail       TEXT,
    SifraFina        TEXT,
    PartyCountryCode TEXT,
    PartyTaxScheme   TEXT,
    IsCompany INTEGER
);-- Table: PartneriKontakti

CREATE TABLE IF NOT EXISTS PartneriKontakti (
    ID        INTEGER PRIMARY KEY
                      NOT NULL,
    Ime       TEXT    NOT NULL,
    Email     TEXT,
    Telefoni  TEXT,
    IDPartner INTEGER NOT NULL
);-- Table: PartneriPrivitci

CREATE TABLE IF NOT EXISTS PartneriPrivitci (
    ID        INTEGER NOT NULL
                      PRIMARY KEY AUTOINCREMENT,
    IDPartner INTEGER NOT NULL,
    FileName  TEXT    NOT NULL,
    File      TEXT    NOT NULL
);-- Table: PartneriSlike

CREATE TABLE IF NOT EXISTS PartneriSlike (
    IDPartner INTEGER NOT NULL,
    Slika     IMAGE   NOT NULL,
    SlikaFile TEXT    NOT NULL
                      DEFAULT ''
);-- Table: Periodicni

CREATE TABLE IF NOT EXISTS Periodicni (
    ID                  INTEGER  PRIMARY KEY
                                 NOT NULL,
    Datum               DATETIME NOT NULL,
    BrojIzvrsiti        INTEGER  NOT NULL,
    OpcijaRate          INTEGER  NOT NULL,
    SDUM                INTEGER  NOT NULL,
    SBD                 INTEGER  NOT NULL,
    SBDV                INTEGER  NOT NULL,
    SDUMK               INTEGER  NOT NULL,
    SDUMD               INTEGER  NOT NULL,
    BoolArtikliTekst    INTEGER  NOT NULL
                                 DEFAULT (0),
    DodatniTekstArtikli TEXT,
    DatumDo             DATETIME,
    TrenutniStatus      INTEGER  NOT NULL
                                 DEFAULT (1),
    PutaIzvrsen         INTEGER  NOT NULL
                                 DEFAULT (1),
    OpcijaZavrsetak     INTEGER  NOT NULL
                                 DEFAULT (0),
    IDOperater          INTEGER  DEFAULT ( -1) 
);-- Table: PeriodicniIzvrseno

CREATE TABLE IF NOT EXISTS PeriodicniIzvrseno (
    ID             INTEGER  PRIMARY KEY AUTOINCREMENT
                            NOT NULL
                            DEFAULT 1,
    IDPeriodicni   INTEGER  NOT NULL,
    IDDokument     INTEGER  NOT NULL,
    VrstaDokumenta INTEGER  NOT NULL,
    Datum          DATETIME NOT NULL
);-- Table: PeriodOsnovni

CREATE TABLE IF NOT EXISTS PeriodOsnovni (
    ID             INTEGER  PRIMARY KEY
                            NOT NULL,
    IDPeriod       INTEGER  NOT NULL
                            DEFAULT ( -1),
    IDPartner      INTEGER  NOT NULL,
    Odgoda         INTEGER  NOT NULL,
    DatumIzvrsen   DATETIME NOT NULL,
    IDDokument     INTEGER,
    VrstaDokumenta INTEGER  NOT NULL
);-- Table: PeriodOsnovniArtikli

CREATE TABLE IF NOT EXISTS PeriodOsnovniArtikli (
    ID              INTEGER PRIMARY KEY
                            NOT NULL,
    IDPeriodOsnovni INTEGER NOT NULL,
    IDArtikal       INTEGER NOT NULL,
    artikal         INTEGER NOT NULL,
    Kolicina        DECIMAL NOT NULL,
    RabatPosto      DECIMAL NOT NULL,
    rbr             INTEGER NOT NULL,
    DodatniTekst    TEXT,
    SkontoPosto     DECIMAL DEFAULT 0
);-- Table: Planer

CREATE TABLE IF NOT EXISTS Planer (
    ID      INTEGER  PRIMARY KEY
                     NOT NULL,
    DatumOd DATETIME NOT NULL,
    DatumDo DATETIME NOT NULL,
    Tekst   TEXT,
    A       INTEGER,
    R       INTEGER,
    G       INTEGER,
    B       INTEGER,
    Vrsta   INTEGER  NOT NULL
                     DEFAULT (0) 
);-- Table: PonudaArtikli

CREATE TABLE IF NOT EXISTS PonudaArtikli (
    artikal      INTEGER,
    rbr          INTEGER,
    Mjera        INTEGER,
    Ukupno       DECIMAL,
    PorezIznos   DECIMAL,
    PorezStopa   DECIMAL,
    TBP          INTEGER,
    Cijena       DECIMAL,
    Rabat        DECIMAL,
    RabatPosto   DECIMAL,
    NabCijena    DECIMAL,
    CijenaNabava DECIMAL,
    Kolicina     DECIMAL,
    Naziv        TEXT,
    Sifra        TEXT,
    ID           INTEGER PRIMARY KEY,
    IDArtikal    INTEGER,
    IDPonuda     INTEGER,
    DodatniTekst TEXT,
    Skonto       DECIMAL DEFAULT 0,
    SkontoPosto  DECIMAL DEFAULT 0
);-- Table: PonudaArtikliDodatno

CREATE TABLE IF NOT EXISTS PonudaArtikliDodatno (
    ID        INTEGER PRIMARY KEY
                      NOT NULL,
    Dodatno1  TEXT,
    Dodatno2  TEXT,
    Dodatno3  TEXT,
    Dodatno4  TEXT,
    Dodatno5  TEXT,
    Dodatno6  TEXT,
    Dodatno7  TEXT,
    Dodatno8  TEXT,
    Dodatno9  NUMERIC,
    Dodatno10 NUMERIC
);-- Table: PonudaArtikliIno

CREATE TABLE IF NOT EXISTS PonudaArtikliIno (
    IDPonuda        INTEGER NOT NULL,
    IDPonudaArtikal INTEGER NOT NULL,
    Naziv           TEXT    NOT NULL,
    DodatniTekst    TEXT
);-- Table: PonudaArtikliProlazni

CREATE TABLE IF NOT EXISTS PonudaArtikliProlazni (
    ID              INTEGER NOT NULL
                            PRIMARY KEY AUTOINCREMENT,
    IDPonuda        INTEGER NOT NULL,
    Naziv           TEXT,
    DodatniTekst    TEXT,
    NabCijena       DECIMAL,
    Rabat           DECIMAL,
    RabatPosto      DECIMAL,
    Kolicina        DECIMAL,
    Cijena          DECIMAL,
    Mjera           TEXT,
    Skonto          DECIMAL,
    SkontoPosto     DECIMAL,
    TBP             INTEGER,
    PorezStopa      DECIMAL,
    PorezIznos      DECIMAL,
    Ukupno          DECIMAL,
    NazivIno        TEXT,
    DodatniTekstIno TEXT,
    KPD2025         TEXT,
    rbr             INTEGER
);-- Table: PonudaArtikliProlazniDodatno

CREATE TABLE IF NOT EXISTS PonudaArtikliProlazniDodatno (
    ID        INTEGER PRIMARY KEY
                      NOT NULL,
    Dodatno1  TEXT,
    Dodatno2  TEXT,
    Dodatno3  TEXT,
    Dodatno4  TEXT,
    Dodatno5  TEXT,
    Dodatno6  TEXT,
    Dodatno7  TEXT,
    Dodatno8  TEXT,
    Dodatno9  NUMERIC,
    Dodatno10 NUMERIC
);-- Table: PonudaDostavnice

CREATE TABLE IF NOT EXISTS PonudaDostavnice (
    IDPonuda     INTEGER NOT NULL,
    IDDostavnica INTEGER NOT NULL,
    rbr          INTEGER NOT NULL
);-- Table: Ponude

CREATE TABLE IF NOT EXISTS Ponude (
    storno      INTEGER,
    Datum       DATETIME,
    ID          INTEGER  PRIMARY KEY,
    Iznos       DECIMAL,
    Odgoda      INTEGER,
    Partner     INTEGER,
    Porez       DECIMAL,
    Sveukupno   DECIMAL,
    Ukupno      DECIMAL,
    Broj        INTEGER,
    Rabat       DECIMAL,
    BrojDodatno TEXT,
    Komentar    TEXT,
    IspisJezik  INTEGER  NOT NULL
                         DEFAULT (0),
    IDValuta    INTEGER,
    Jedinica    DECIMAL  NOT NULL
                         DEFAULT (1),
    Tecaj       DECIMAL  NOT NULL
                         DEFAULT (1),
    Kvacica     INTEGER  NOT NULL
                         DEFAULT (0),
    IDOperater  INTEGER  DEFAULT ( -1),
    Izradio     TEXT,
    Model       TEXT,
    PozivBroj   TEXT,
    Skonto      DECIMAL  DEFAULT 0,
    Prolazna    INTEGER  DEFAULT 0
);-- Table: PonudePorezi

CREATE TABLE IF NOT EXISTS PonudePorezi (
    ID       INTEGER PRIMARY KEY AUTOINCREMENT
                     NOT NULL,
    IDPonuda INTEGER NOT NULL,
    IDPorez  INTEGER NOT NULL,
    Stopa    DECIMAL NOT NULL,
    Osnovica DECIMAL NOT NULL,
    Iznos    DECIMAL NOT NULL
);-- Table: PonudePrivitci

CREATE TABLE IF NOT EXISTS PonudePrivitci (
    ID       INTEGER NOT NULL
                     PRIMARY KEY AUTOINCREMENT,
    IDPonuda INTEGER NOT NULL,
    FileName TEXT    NOT NULL,
    File     TEXT    NOT NULL
);-- Table: Porezi

CREATE TABLE IF NOT EXISTS Porezi (
    ID        INTEGER PRIMARY KEY,
    Naziv     TEXT,
    Stopa     DECIMAL,
    Stopa1    DECIMAL NOT NULL
                      DEFAULT (0),
    Osnovni   INTEGER NOT NULL
                      DEFAULT 0,
    Vrsta     INTEGER,
    XMLOznaka TEXT,
    XMLReason TEXT
);-- Table: Povijest

CREATE TABLE IF NOT EXISTS Povijest (
    ID         INTEGER  PRIMARY KEY AUTOINCREMENT
                        NOT NULL,
    IDOperater INTEGER  NOT NULL,
    Datum      DATETIME NOT NULL,
    Radnja     INTEGER  NOT NULL,
    Dodatno    TEXT,
    XmlOpis    TEXT,
    sustav     INTEGER  DEFAULT -1,
    RefID      INTEGER  DEFAULT -1,
    FOREIGN KEY (
        IDOperater
    )
    REFERENCES Operateri (ID) ON DELETE RESTRICT
);-- Table: PovratDobavljaciArtikli

CREATE TABLE IF NOT EXISTS PovratDobavljaciArtikli (
    ProdCijena DECIMAL,
    NabCijena  DECIMAL,
    Kolicina   DECIMAL,
    ID         INTEGER PRIMARY KEY,
    IDArtikal  INTEGER,
    IDPovrat   INTEGER,
    Mjera      INTEGER,
    Naziv      TEXT,
    rbr        INTEGER,
    Sifra      TEXT
);-- Table: PovratDobavljacima

CREATE TABLE IF NOT EXISTS PovratDobavljacima (
    NabavaUkupno  DECIMAL,
    ProdajaUkupno DECIMAL,
    Broj          INTEGER,
    Datum         DATETIME,
    ID            INTEGER  PRIMARY KEY,
    Partner       INTEGER,
    storno        INTEGER,
    IDOperater    INTEGER  DEFAULT ( -1) 
);-- Table: PovratDobavljacimaPrivitci

CREATE TABLE IF NOT EXISTS PovratDobavljacimaPrivitci (
    ID       INTEGER NOT NULL
                     PRIMARY KEY AUTOINCREMENT,
    IDPovrat INTEGER NOT NULL
                     CONSTRAINT rel_povratdobavljaci_privitak REFERENCES PovratDobavljacima (ID) ON DELETE CASCADE,
    FileName TEXT    NOT NULL,
    File     TEXT    NOT NULL
);-- Table: PovratKupciArtikli

CREATE TABLE IF NOT EXISTS PovratKupciArtikli (
    ProdCijena      DECIMAL,
    NabCijena       DECIMAL,
    Kolicina        DECIMAL,
    ID              INTEGER PRIMARY KEY,
    IDArtikal       INTEGER,
    IDPovrat        INTEGER,
    Mjera           INTEGER,
    Naziv           TEXT,
    rbr             INTEGER,
    Sifra           TEXT,
    ArtikalVrsta    INTEGER NOT NULL
                            DEFAULT (1),
    IDArtikalTemelj INTEGER NOT NULL
                            DEFAULT ( -1) 
);-- Table: PovratKupciArtikliNormativ

CREATE TABLE IF NOT EXISTS PovratKupciArtikliNormativ (
    IDArtikal       INTEGER NOT NULL,
    IDPovratArtikal INTEGER NOT NULL,
    Kolicina        DECIMAL NOT NULL
);-- Table: PovratKupcima

CREATE TABLE IF NOT EXISTS PovratKupcima (
    DatumFaktura  DATETIME,
    BrojFaktura   TEXT,
    IDFaktura     INTEGER,
    NabavaUkupno  DECIMAL,
    ProdajaUkupno DECIMAL,
    Broj          INTEGER,
    Datum         DATETIME,
    ID            INTEGER  PRIMARY KEY,
    Partner       INTEGER,
    storno        INTEGER,
    Temelj        INTEGER  DEFAULT (0),
    IDOperater    INTEGER  DEFAULT ( -1),
    Posto         DECIMAL  DEFAULT 0,
    Ukupno        DECIMAL  DEFAULT 0,
    Porez         DECIMAL  DEFAULT 0,
    Sveukupno     DECIMAL  DEFAULT 0,
    IDPorez       INTEGER  DEFAULT -1,
    RacunUkupno   DECIMAL  DEFAULT 0
);-- Table: PovratKupcimaPrivitci

CREATE TABLE IF NOT EXISTS PovratKupcimaPrivitci (
    ID       INTEGER NOT NULL
                     PRIMARY KEY AUTOINCREMENT,
    IDPovrat INTEGER NOT NULL
                     CONSTRAINT rel_povratkupci_privitak REFERENCES PovratKupcima (ID) ON DELETE CASCADE,
    FileName TEXT    NOT NULL,
    File     TEXT    NOT NULL
);-- Table: PredlosciKomentari

CREATE TABLE IF NOT EXISTS PredlosciKomentari (
    ID        INTEGER PRIMARY KEY AUTOINCREMENT
                      NOT NULL,
    Naziv     TEXT    NOT NULL,
    Predlozak TEXT    NOT NULL
);-- Table: ProdajaRate

CREATE TABLE IF NOT EXISTS ProdajaRate (
    ID                  INTEGER  PRIMARY KEY
                                 NOT NULL,
    Datum               DATETIME NOT NULL,
    BrojRata            INTEGER  NOT NULL,
    OpcijaRate          INTEGER  NOT NULL,
    SDUM                INTEGER  NOT NULL,
    SBD                 INTEGER  NOT NULL,
    SBDV                INTEGER  NOT NULL,
    SDUMK               INTEGER  NOT NULL,
    SDUMD               INTEGER  NOT NULL,
    BoolArtikliTekst    INTEGER  NOT NULL
                                 DEFAULT (0),
    DodatniTekstArtikli TEXT,
    UvecanjePosto       DECIMAL  NOT NULL
                                 DEFAULT (0),
    VrstaDokumenta      INTEGER  NOT NULL
                                 DEFAULT (0),
    TrenutniStatus      INTEGER  NOT NULL
                                 DEFAULT (1),
    IDOperater          INTEGER  DEFAULT ( -1) 
);-- Table: PromCijena

CREATE TABLE IF NOT EXISTS PromCijena (
    Id    INTEGER  PRIMARY KEY AUTOINCREMENT,
    Datum DATETIME NOT NULL,
    Vrsta INTEGER  NOT NULL
);-- Table: PromCijenaArtikli

CREATE TABLE IF NOT EXISTS PromCijenaArtikli (
    IdPromCijena           INTEGER NOT NULL,
    IdStavka               INTEGER NOT NULL,
    StaraCijena            DECIMAL NOT NULL,
    StaraCijenaMaloprodaja DECIMAL NOT NULL,
    NovaCijena             DECIMAL NOT NULL,
    NovaCijenaMaloprodaja  DECIMAL NOT NULL
);-- Table: RadniNalog

CREATE TABLE IF NOT EXISTS RadniNalog (
    ID           INTEGER  NOT NULL
                          PRIMARY KEY AUTOINCREMENT,
    Broj         INTEGER  NOT NULL,
    Datum        DATETIME NOT NULL,
    IDOperater   INTEGER  NOT NULL
                          DEFAULT -1,
    NalogStatus  INTEGER  NOT NULL
                          DEFAULT -1,
    Napomena     TEXT,
    Komentar     TEXT,
    Storno       INTEGER  NOT NULL
                          DEFAULT 0,
    DatumZavrsen DATETIME,
    IDPartner    INTEGER  NOT NULL
                          DEFAULT ( -2),
    RobaSkinuta  INTEGER  NOT NULL
                          DEFAULT (0),
    IDValuta     INTEGER
);-- Table: RadniNalogProizvodi

CREATE TABLE IF NOT EXISTS RadniNalogProizvodi (
    ID           INTEGER NOT NULL
                         PRIMARY KEY AUTOINCREMENT,
    IDRadniNalog INTEGER REFERENCES RadniNalog (ID) ON DELETE CASCADE
                         NOT NULL,
    IDProizvod   INTEGER NOT NULL
                         DEFAULT -1,
    Sifra        TEXT,
    Naziv        TEXT,
    Kolicina     DECIMAL NOT NULL,
    Rbr          INTEGER NOT NULL,
    Komentar     TEXT,
    Napomena     TEXT,
    Dodatno1     TEXT,
    Dodatno2     TEXT,
    Dodatno3     TEXT,
    Dodatno4     TEXT,
    Dodatno5     TEXT,
    Dodatno6     TEXT,
    IDMjera      INTEGER NOT NULL
                         DEFAULT ( -1),
    IDPorez      INTEGER NOT NULL
                         DEFAULT ( -1),
    Dodatni1     TEXT,
    Dodatni2     TEXT,
    Dodatni3     TEXT,
    Dodatni4     TEXT,
    Dodatni5     TEXT,
    Dodatni6     TEXT
);-- Table: RadniNalogRoba

CREATE TABLE IF NOT EXISTS RadniNalogRoba (
    ID              INTEGER PRIMARY KEY AUTOINCREMENT
                            NOT NULL,
    IDNalogProizvod INTEGER REFERENCES RadniNalogProizvodi (ID) ON DELETE CASCADE,
    IDArtikal       INTEGER REFERENCES Artikli (ID) ON DELETE RESTRICT,
    Kolicina        DECIMAL NOT NULL
                            DEFAULT (1),
    NabCijena       DECIMAL NOT NULL
                            DEFAULT (0),
    Cijena          DECIMAL NOT NULL
                            DEFAULT (0),
    Rbr             INTEGER NOT NULL
);-- Table: RadniNalogUsluge

CREATE TABLE IF NOT EXISTS RadniNalogUsluge (
    ID              INTEGER PRIMARY KEY AUTOINCREMENT
                            NOT NULL,
    IDNalogProizvod INTEGER NOT NULL
                            REFERENCES RadniNalogProizvodi (ID) ON DELETE CASCADE,
    IDUsluga        INTEGER NOT NULL
                            REFERENCES Usluge (ID) ON DELETE RESTRICT,
    Kolicina        DECIMAL NOT NULL
                            DEFAULT (1),
    Cijena          DECIMAL NOT NULL
                            DEFAULT (0),
    Rbr             INTEGER NOT NULL
);-- Table: RadniNalogVeza

CREATE TABLE IF NOT EXISTS RadniNalogVeza (
    ID               INTEGER PRIMARY KEY
                             UNIQUE
                             NOT NULL,
    IDPonuda         INTEGER,
    IDOtpremnica     INTEGER,
    SustavOtpremnica INTEGER,
    IDFaktura        INTEGER,
    SustavFaktura    INTEGER
);-- Table: Rate

CREATE TABLE IF NOT EXISTS Rate (
    ID             INTEGER  PRIMARY KEY
                            NOT NULL
                            DEFAULT (1),
    IDProdajaRate  INTEGER  NOT NULL,
    Rata           INTEGER  NOT NULL,
    DatumZadan     DATETIME NOT NULL,
    DatumIzvrsen   DATETIME,
    IDDokument     INTEGER,
    Iznos          DECIMAL  NOT NULL,
    VrstaDokumenta INTEGER  NOT NULL
);-- Table: RateOsnovni

CREATE TABLE IF NOT EXISTS RateOsnovni (
    ID            INTEGER PRIMARY KEY
                          NOT NULL,
    IDProdajaRate INTEGER NOT NULL
                          DEFAULT ( -1),
    IDPartner     INTEGER NOT NULL,
    Iznos         DECIMAL NOT NULL,
    Rabat         DECIMAL NOT NULL,
    Ukupno        DECIMAL NOT NULL,
    Porez         DECIMAL NOT NULL,
    Sveukupno     DECIMAL NOT NULL,
    Odgoda        NUERIC  NOT NULL
);-- Table: RateOsnovniArtikli

CREATE TABLE IF NOT EXISTS RateOsnovniArtikli (
    ID            INTEGER PRIMARY KEY
                          NOT NULL,
    IDRateOsnovni INTEGER NOT NULL,
    IDArtikal     INTEGER NOT NULL,
    artikal       INTEGER NOT NULL,
    CijenaNabava  DECIMAL NOT NULL,
    NabCijena     DECIMAL NOT NULL,
    Kolicina      DECIMAL NOT NULL,
    Rabat         DECIMAL NOT NULL,
    RabatPosto    DECIMAL NOT NULL,
    Cijena        DECIMAL NOT NULL,
    TBP           INTEGER NOT NULL,
    PorezPosto    DECIMAL NOT NULL,
    PorezIznos    DECIMAL NOT NULL,
    Ukupno        DECIMAL NOT NULL,
    rbr           INTEGER NOT NULL,
    DodatniTekst  TEXT,
    SkontoPosto   DECIMAL DEFAULT 0,
    Skonto        DECIMAL DEFAULT 0
);-- Table: RateOsnovniArtikliNormativ

CREATE TABLE IF NOT EXISTS RateOsnovniArtikliNormativ (
    IDRateOsnovniArtikli INTEGER NOT NULL,
    IDArtikal            INTEGER NOT NULL,
    Kolicina             DECIMAL NOT NULL,
    artikal              INTEGER NOT NULL,
    rbr                  INTEGER NOT NULL,
    NormativNabCijena    DECIMAL
);-- Table: ServisGrupe

CREATE TABLE IF NOT EXISTS ServisGrupe (
    ID      INTEGER    PRIMARY KEY AUTOINCREMENT
                       UNIQUE
                       NOT NULL,
    IDGrupa INTEGER    NOT NULL
                       DEFAULT ( -1),
    Naziv   TEXT (150) NOT NULL
);-- Table: ServisOtpremnice

CREATE TABLE IF NOT EXISTS ServisOtpremnice (
    ID         INTEGER  PRIMARY KEY AUTOINCREMENT
                        NOT NULL,
    Broj       INTEGER  NOT NULL,
    Datum      DATETIME NOT NULL,
    IDOperater INTEGER  NOT NULL
                        DEFAULT ( -1),
    IDPartner  INTEGER  NOT NULL,
    IDKontakt  INTEGER  REFERENCES PartneriKontakti (ID) ON DELETE RESTRICT
                        NOT NULL
                        DEFAULT ( -1),
    IDPrimka   INTEGER  NOT NULL
                        REFERENCES ServisPrimke (ID) ON DELETE RESTRICT,
    Komentar   TEXT,
    Storno     INTEGER  NOT NULL
                        DEFAULT (0),
    Isporuceno INTEGER  NOT NULL
                        DEFAULT (0) 
);-- Table: ServisOtpremniceArtikli

CREATE TABLE IF NOT EXISTS ServisOtpremniceArtikli (
    ID           INTEGER PRIMARY KEY AUTOINCREMENT
                         NOT NULL,
    IDOtpremnica INTEGER REFERENCES ServisOtpremnice (ID) ON DELETE CASCADE
                         NOT NULL,
    IDArtikal    INTEGER REFERENCES ServisPrimkeArtikli (ID) ON DELETE RESTRICT
                         NOT NULL,
    Kolicina     DECIMAL NOT NULL
                         DEFAULT (1),
    Komentar     TEXT
);-- Table: ServisPrimke

CREATE TABLE IF NOT EXISTS ServisPrimke (
    ID         INTEGER  PRIMARY KEY AUTOINCREMENT
                        NOT NULL,
    Broj       INTEGER  NOT NULL,
    Datum      DATETIME NOT NULL,
    IDPartner  INTEGER  NOT NULL,
    IDOperater INTEGER  NOT NULL
                        DEFAULT ( -1),
    Storno     INTEGER  NOT NULL
                        DEFAULT (0),
    IDKontakt  INTEGER  NOT NULL
                        DEFAULT ( -1) 
                        REFERENCES PartneriKontakti (ID) ON DELETE RESTRICT,
    Komentar   TEXT
);-- Table: ServisPrimkeArtikli

CREATE TABLE IF NOT EXISTS ServisPrimkeArtikli (
    ID        INTEGER PRIMARY KEY AUTOINCREMENT
                      NOT NULL,
    IDPrimka  INTEGER NOT NULL
                      CONSTRAINT CS_ServisPrimke_Artikli REFERENCES ServisPrimke (ID) ON DELETE CASCADE,
    Naziv     TEXT    NOT NULL,
    OpisKvara TEXT    NOT NULL,
    Komentar  TEXT,
    Kolicina  DECIMAL NOT NULL
                      DEFAULT (1),
    IDGrupa   INTEGER REFERENCES ServisGrupe (ID) ON DELETE RESTRICT
                      NOT NULL,
    IDMjera   INTEGER NOT NULL
                      DEFAULT ( -1),
    Dodatno1  TEXT,
    Dodatno2  TEXT,
    Dodatno3  TEXT,
    Dodatno4  TEXT,
    Dodatno5  TEXT,
    Dodatno6  TEXT,
    Rbr       INTEGER NOT NULL
);-- Table: ServisPrimkeArtikliPrivitak

CREATE TABLE IF NOT EXISTS ServisPrimkeArtikliPrivitak (
    ID        INTEGER PRIMARY KEY AUTOINCREMENT
                      NOT NULL,
    IDArtikal INTEGER REFERENCES ServisPrimkeArtikli (ID) ON DELETE CASCADE
                      NOT NULL,
    FileName  TEXT    NOT NULL,
    File      TEXT    NOT NULL
);-- Table: ServisPrimkePeriod

CREATE TABLE IF NOT EXISTS ServisPrimkePeriod (
    ID                INTEGER  PRIMARY KEY AUTOINCREMENT
                               NOT NULL,
    IDPrimka          INTEGER  UNIQUE
                               REFERENCES ServisPrimke (ID) ON DELETE CASCADE
                               NOT NULL,
    PonavljanjeBroj   INTEGER  NOT NULL,
    PonavljanjeValuta INTEGER  NOT NULL,
    Zavrsetak         INTEGER  NOT NULL,
    ZavrsetakDatum    DATETIME,
    PonavljajPuta     INTEGER  NOT NULL
                               DEFAULT (0),
    IzvrsenoPuta      INTEGER  NOT NULL
                               DEFAULT (1),
    Zavrseno          INTEGER  NOT NULL
                               DEFAULT (0) 
);-- Table: ServisPrimkePeriodIzvrseno

CREATE TABLE IF NOT EXISTS ServisPrimkePeriodIzvrseno (
    IDPrimka INTEGER PRIMARY KEY
                     REFERENCES ServisPrimke (ID) ON DELETE CASCADE
                     UNIQUE
                     NOT NULL,
    IDPeriod INTEGER NOT NULL
                     REFERENCES ServisPrimkePeriod (ID) ON DELETE CASCADE
);-- Table: ServisRacuni

CREATE TABLE IF NOT EXISTS ServisRacuni (
    ID            INTEGER PRIMARY KEY AUTOINCREMENT
                          NOT NULL,
    IDPrimka      INTEGER NOT NULL
                          REFERENCES ServisPrimke (ID) ON DELETE CASCADE,
    IDPonuda      INTEGER NOT NULL
                          DEFAULT ( -1),
    IDFakture     INTEGER NOT NULL
                          DEFAULT ( -1),
    IDFaktureMalo INTEGER NOT NULL
                          DEFAULT ( -1) 
);-- Table: ServisRadniNalog

CREATE TABLE IF NOT EXISTS ServisRadniNalog (
    ID            INTEGER  PRIMARY KEY AUTOINCREMENT
                           NOT NULL,
    IDPrimka      INTEGER  REFERENCES ServisPrimke (ID) ON DELETE RESTRICT
                           NOT NULL,
    IDOperater    INTEGER  NOT NULL
                           DEFAULT ( -1),
    Datum         DATETIME NOT NULL,
    Broj          INTEGER  NOT NULL,
    Status        INTEGER  NOT NULL
                           DEFAULT (0),
    Storno        INTEGER  NOT NULL
                           DEFAULT (0),
    ZadnjaIzmjena DATETIME NOT NULL,
    Prioritet     INTEGER  NOT NULL
                           DEFAULT (0),
    Komentar      TEXT
);-- Table: ServisRadniNalogArtikli

CREATE TABLE IF NOT EXISTS ServisRadniNalogArtikli (
    IDArtikal    INTEGER REFERENCES ServisPrimkeArtikli (ID) ON DELETE RESTRICT
                         NOT NULL,
    IDRadniNalog INTEGER REFERENCES ServisRadniNalog (ID) ON DELETE CASCADE
                         NOT NULL,
    Status       INTEGER NOT NULL
                         DEFAULT (0),
    Komentar     TEXT,
    Dodatno1     TEXT,
    Dodatno2     TEXT,
    Dodatno3     TEXT,
    Dodatno4     TEXT,
    Dodatno5     TEXT,
    Dodatno6     TEXT
);-- Table: ServisRadniNalogRoba

CREATE TABLE IF NOT EXISTS ServisRadniNalogRoba (
    ID        INTEGER PRIMARY KEY AUTOINCREMENT
                      NOT NULL,
    IDNalog   INTEGER REFERENCES ServisRadniNalog (ID) ON DELETE CASCADE,
    IDArtikal INTEGER REFERENCES Artikli (ID) ON DELETE RESTRICT,
    Kolicina  DECIMAL NOT NULL
                      DEFAULT (1),
    Rbr       INTEGER NOT NULL,
    NabCijena DECIMAL,
    Cijena    DECIMAL
);-- Table: ServisRadniNalogUsluge

CREATE TABLE IF NOT EXISTS ServisRadniNalogUsluge (
    ID       INTEGER PRIMARY KEY AUTOINCREMENT
                     NOT NULL,
    IDNalog  INTEGER NOT NULL
                     REFERENCES ServisRadniNalog (ID) ON DELETE CASCADE,
    IDUsluga INTEGER NOT NULL
                     REFERENCES Usluge (ID) ON DELETE RESTRICT,
    Kolicina DECIMAL NOT NULL
                     DEFAULT (1),
    Rbr      INTEGER NOT NULL,
    Cijena   DECIMAL
);-- Table: Skladista

CREATE TABLE IF NOT EXISTS Skladista (
    ID    INTEGER PRIMARY KEY AUTOINCREMENT
                  NOT NULL
                  UNIQUE,
    Naziv TEXT    NOT NULL
                  UNIQUE
);-- Table: Smjene

CREATE TABLE IF NOT EXISTS Smjene (
    ID         INTEGER  PRIMARY KEY AUTOINCREMENT
                        NOT NULL,
    IDOperater INTEGER  NOT NULL,
    DatumOd    DATETIME NOT NULL,
    DatumDo    DATETIME
);-- Table: Tecaj

CREATE TABLE IF NOT EXISTS Tecaj (
    ID       INTEGER  PRIMARY KEY
                      NOT NULL,
    IDValuta INTEGER  NOT NULL,
    Datum    DATETIME NOT NULL,
    Jedinica DECIMAL  NOT NULL,
    Iznos    DECIMAL  NOT NULL
);-- Table: UFakture

CREATE TABLE IF NOT EXISTS UFakture (
    Rabat                  DECIMAL,
    Kupovni                DECIMAL,
    ProdajaUkupno          DECIMAL,
    DobavljacBroj          TEXT,
    Broj                   INTEGER,
    Datum                  DATETIME,
    ID                     INTEGER  PRIMARY KEY,
    Odgoda                 INTEGER,
    Partner                INTEGER,
    storno                 INTEGER,
    Sveukupno              DECIMAL,
    Placeno                INTEGER  DEFAULT (0),
    PlacenoDatum           DATETIME,
    Komentar               TEXT,
    Ukupno                 DECIMAL,
    Porez                  DECIMAL,
    IDValuta               INTEGER,
    Jedinica               DECIMAL  NOT NULL
                                    DEFAULT (1),
    Tecaj                  DECIMAL  NOT NULL
                                    DEFAULT (1),
    IDNacPlac              INTEGER  DEFAULT (0),
    IDDostavnicaDobavljaca INTEGER,
    IDOperater             INTEGER  DEFAULT ( -1),
    Ovisni                 DECIMAL  DEFAULT (0),
    Izradio                TEXT,
    Model                  TEXT,
    PozivBroj              TEXT,
    Skonto                 DECIMAL  DEFAULT 0
);-- Table: UFaktureArtikli

CREATE TABLE IF NOT EXISTS UFaktureArtikli (
    Rabat              DECIMAL,
    RabatPosto         DECIMAL,
    Kupovna            DECIMAL,
    ProdCijena         DECIMAL,
    NabCijena          DECIMAL,
    Kolicina           DECIMAL,
    Grupa              INTEGER,
    ID                 INTEGER PRIMARY KEY,
    IDArtikal          INTEGER,
    IDUFaktura         INTEGER,
    Mjera              INTEGER,
    Naziv              TEXT,
    rbr                INTEGER,
    Sifra              TEXT,
    tbp                INTEGER,
    artikal            INTEGER DEFAULT (1),
    TBPNabava          INTEGER,
    PorezNabava        DECIMAL,
    PorezStopaNabava   DECIMAL,
    Ovisni             DECIMAL DEFAULT (0),
    IDSkladiste        INTEGER,
    Skonto             DECIMAL DEFAULT 0,
    SkontoPosto        DECIMAL DEFAULT 0,
    MaloprodajnaCijena DECIMAL DEFAULT 0,
    KPD2025           TEXT
);-- Table: UFaktureArtikliDodatno

CREATE TABLE IF NOT EXISTS UFaktureArtikliDodatno (
    ID        INTEGER PRIMARY KEY
                      NOT NULL,
    Dodatno1  TEXT,
    Dodatno2  TEXT,
    Dodatno3  TEXT,
    Dodatno4  TEXT,
    Dodatno5  TEXT,
    Dodatno6  TEXT,
    Dodatno7  TEXT,
    Dodatno8  TEXT,
    Dodatno9  NUMERIC,
    Dodatno10 NUMERIC
);-- Table: UFakturePlacanje

CREATE TABLE IF NOT EXISTS UFakturePlacanje (
    ID             INTEGER PRIMARY KEY
                           NOT NULL,
    IDUFakture     INTEGER NOT NULL,
    Datum          DATETIM NOT NULL,
    Iznos          DECIMAL NOT NULL,
    rbr            INTEGER NOT NULL,
    merPaymentId   TEXT,
    Finished       INTEGER NOT NULL
                           DEFAULT (1),
    entryReference TEXT
);-- Table: UFakturePrivitci

CREATE TABLE IF NOT EXISTS UFakturePrivitci (
    ID         INTEGER PRIMARY KEY
                       NOT NULL,
    IDUFaktura INTEGER NOT NULL,
    FileName   TEXT    NOT NULL,
    File       TEXT    NOT NULL
);-- Table: Usluge

CREATE TABLE IF NOT EXISTS Usluge (
    Cijena             DECIMAL,
    Grupa              INTEGER,
    ID                 INTEGER  PRIMARY KEY,
    Mjera              INTEGER,
    Naziv              TEXT,
    Sifra              TEXT,
    tbp                INTEGER,
    Dodatno            TEXT,
    IDFond             INTEGER,
    Kataloski          TEXT,
    MaloprodajnaCijena DECIMAL  DEFAULT 0,
    Aktivan            INTEGER  NOT NULL
                                DEFAULT 1,
    KPD2025            TEXT,
    UpdatedAt          DATETIME
);-- Table: UslugeCjenici

CREATE TABLE IF NOT EXISTS UslugeCjenici (
    IDUsluga     INTEGER NOT NULL,
    IDPartner    INTEGER NOT NULL,
    CijenaRabat  DECIMAL NOT NULL,
    Vrsta        INTEGER NOT NULL
                         DEFAULT 0,
    CijenaPopust DECIMAL NOT NULL
                         DEFAULT (0) 
);-- Table: UslugeDodatno

CREATE TABLE IF NOT EXISTS UslugeDodatno (
    ID        INTEGER PRIMARY KEY
                      NOT NULL,
    Dodatno1  TEXT,
    Dodatno2  TEXT,
    Dodatno3  TEXT,
    Dodatno4  TEXT,
    Dodatno5  TEXT,
    Dodatno6  TEXT,
    Dodatno7  TEXT,
    Dodatno8  TEXT,
    Dodatno9  NUMERIC,
    Dodatno10 NUMERIC
);-- Table: UslugeEuro

CREATE TABLE IF NOT EXISTS UslugeEuro (
    IDUsluga              INTEGER PRIMARY KEY,
    CijenaKN              DECIMAL NOT NULL,
    MaloprodajnaCijenaKN  DECIMAL,
    CijenaEUR             DECIMAL,
    MaloprodajnaCijenaEUR DECIMAL
);-- Table: UslugeSlike

CREATE TABLE IF NOT EXISTS UslugeSlike (
    IDUsluga  INTEGER NOT NULL
                      CONSTRAINT SLIKE_USLUGE REFERENCES Usluge (ID) ON DELETE CASCADE,
    Slika     IMAGE   NOT NULL,
    SlikaFile TEXT    NOT NULL
                      DEFAULT ''
);-- Table: Valute

CREATE TABLE IF NOT EXISTS Valute (
    ID                   INTEGER PRIMARY KEY
                                 NOT NULL,
    Sifra                TEXT    NOT NULL,
    Naziv                TEXT    NOT NULL,
    Oznaka               TEXT    NOT NULL,
    Osnovna              INTEGER NOT NULL
                                 DEFAULT (0),
    NazivIspis           TEXT    NOT NULL
                                 DEFAULT (''),
    PodNazivIspis        TEXT    NOT NULL
                                 DEFAULT (''),
    NazivIspisMnozina    TEXT    NOT NULL
                                 DEFAULT (''),
    PodNazivIspisMnozina TEXT    NOT NULL
                                 DEFAULT (''),
    JeManjaOdOsnovne     INTEGER NOT NULL
                                 DEFAULT 0,
    Stara                INTEGER NOT NULL
                                 DEFAULT 0
);-- Table: Verzije

CREATE TABLE IF NOT EXISTS Verzije (
    ID      INTEGER  PRIMARY KEY AUTOINCREMENT,
    Verzija INTEGER  NOT NULL,
    Datum   DATETIME NOT NULL
);-- Table: Vozila

CREATE TABLE IF NOT EXISTS Vozila (
    ID    INTEGER PRIMARY KEY AUTOINCREMENT
                  NOT NULL,
    Naziv TEXT    NOT NULL
);-- Table: Zabiljeske

CREATE TABLE IF NOT EXISTS Zabiljeske (
    ID         INTEGER  PRIMARY KEY
                        NOT NULL,
    Rtf        TEXT     NOT NULL,
    Datum      DATETIME,
    IDPartner  INTEGER,
    Vrsta      INTEGER  NOT NULL
                        DEFAULT (0),
    IDOperater INTEGER  DEFAULT ( -1) 
);-- Table: Zirac

CREATE TABLE IF NOT EXISTS Zirac (
    ID                    INTEGER  NOT NULL
                                   PRIMARY KEY,
    Ziro                  TEXT     NOT NULL,
    Pocetno               DECIMAL  NOT NULL
                                   DEFAULT ('0'),
    Banka                 TEXT,
    DatumOtvoren          DATETIME,
    IBAN                  TEXT,
    IDValuta              INTEGER  NOT NULL
                                   DEFAULT -1,
    Osnovni               INTEGER,
    GetTrasactionsEnabled INTEGER  NOT NULL
                                   DEFAULT (1) 
);-- Table: ZiracPromet

CREATE TABLE IF NOT EXISTS ZiracPromet (
    ID             INTEGER PRIMARY KEY
                           NOT NULL,
    Datum          DATE    NOT NULL,
    Iznos          DECIMAL NOT NULL,
    IDDokument     INTEGER,
    Vrsta          INTEGER,
    Komentar       TEXT,
    IDZirac        INTEGER NOT NULL,
    VrstaDokumenta INTEGER NOT NULL
                           DEFAULT (0) 
);-- Index: IDX_ARTIKLI_NAZIV

CREATE INDEX IF NOT EXISTS IDX_ARTIKLI_NAZIV ON Artikli (
    Naziv ASC
);-- Index: IDX_ARTIKLI_SIFRA

CREATE INDEX IF NOT EXISTS IDX_ARTIKLI_SIFRA ON Artikli (
    Sifra ASC
);-- Index: idx_AvansRacun

CREATE INDEX IF NOT EXISTS idx_AvansRacun ON AvansRacun (
    IDPonuda ASC,
    Datum ASC,
    Broj ASC
);-- Index: IDX_DOSTAVNICAARTIKLI_IDARTIKAL

CREATE INDEX IF NOT EXISTS IDX_DOSTAVNICAARTIKLI_IDARTIKAL ON DostavnicaArtikli (
    IDArtikal ASC
);-- Index: IDX_DOSTAVNICAARTIKLI_IDDOSTAVNICA

CREATE INDEX IF NOT EXISTS IDX_DOSTAVNICAARTIKLI_IDDOSTAVNICA ON DostavnicaArtikli (
    IDDostavnica ASC
);-- Index: IDX_DOSTAVNICAARTIKLI_SIFRA

CREATE INDEX IF NOT EXISTS IDX_DOSTAVNICAARTIKLI_SIFRA ON DostavnicaArtikli (
    Sifra ASC
);-- Index: IDX_DOSTAVNICE_BROJ

CREATE INDEX IF NOT EXISTS IDX_DOSTAVNICE_BROJ ON Dostavnice (
    Broj ASC
);-- Index: IDX_DOSTAVNICE_DATUM

CREATE INDEX IF NOT EXISTS IDX_DOSTAVNICE_DATUM ON Dostavnice (
    Datum ASC
);-- Index: IDX_FAKTURAARTIKLI_IDARTIKAL

CREATE INDEX IF NOT EXISTS IDX_FAKTURAARTIKLI_IDARTIKAL ON FakturaArtikli (
    IDArtikal ASC
);-- Index: IDX_FAKTURAARTIKLI_IDFAKTURA

CREATE INDEX IF NOT EXISTS IDX_FAKTURAARTIKLI_IDFAKTURA ON FakturaArtikli (
    IDFaktura ASC
);-- Index: IDX_FAKTURAARTIKLI_SIFRA

CREATE INDEX IF NOT EXISTS IDX_FAKTURAARTIKLI_SIFRA ON FakturaArtikli (
    Sifra ASC
);-- Index: IDX_FAKTURAARTIKLIMALO_ARTIKAL

CREATE INDEX IF NOT EXISTS IDX_FAKTURAARTIKLIMALO_ARTIKAL ON FakturaArtikliMalo (
    artikal ASC
);-- Index: IDX_FAKTURAARTIKLIMALO_IDARTIKAL

CREATE INDEX IF NOT EXISTS IDX_FAKTURAARTIKLIMALO_IDARTIKAL ON FakturaArtikliMalo (
    IDArtikal ASC
);-- Index: IDX_FAKTURAARTIKLIMALO_IDFAKTURA

CREATE INDEX IF NOT EXISTS IDX_FAKTURAARTIKLIMALO_IDFAKTURA ON FakturaArtikliMalo (
    IDFaktura ASC
);-- Index: IDX_FAKTURAARTIKLIMALO_RBR

CREATE INDEX IF NOT EXISTS IDX_FAKTURAARTIKLIMALO_RBR ON FakturaArtikliMalo (
    rbr ASC
);-- Index: IDX_FAKTURAARTIKLIMALO_SIFRA

CREATE INDEX IF NOT EXISTS IDX_FAKTURAARTIKLIMALO_SIFRA ON FakturaArtikliMalo (
    Sifra ASC
);-- Index: IDX_FAKTURADOSTAVNICE_IDDostavnica

CREATE INDEX IF NOT EXISTS IDX_FAKTURADOSTAVNICE_IDDostavnica ON FakturaDostavnice (
    IDDostavnica ASC
);-- Index: IDX_FAKTURADOSTAVNICE_IDFaktura

CREATE INDEX IF NOT EXISTS IDX_FAKTURADOSTAVNICE_IDFaktura ON FakturaDostavnice (
    IDFaktura ASC
);-- Index: IDX_FAKTURAMALODOSTAVNICE_IDDostavnica

CREATE INDEX IF NOT EXISTS IDX_FAKTURAMALODOSTAVNICE_IDDostavnica ON FakturaMaloDostavnice (
    IDDostavnica ASC
);-- Index: IDX_FAKTURAMALODOSTAVNICE_IDFaktura

CREATE INDEX IF NOT EXISTS IDX_FAKTURAMALODOSTAVNICE_IDFaktura ON FakturaMaloDostavnice (
    IDFaktura ASC
);-- Index: IDX_FAKTURE_BROJ

CREATE INDEX IF NOT EXISTS IDX_FAKTURE_BROJ ON Fakture (
    Broj ASC
);-- Index: IDX_FAKTURE_DATUM

CREATE INDEX IF NOT EXISTS IDX_FAKTURE_DATUM ON Fakture (
    Datum ASC
);-- Index: IDX_FAKTURE_PARTNER

CREATE INDEX IF NOT EXISTS IDX_FAKTURE_PARTNER ON Fakture (
    Partner ASC
);-- Index: IDX_FAKTURE_STORNO

CREATE INDEX IF NOT EXISTS IDX_FAKTURE_STORNO ON Fakture (
    storno ASC
);-- Index: IDX_FAKTUREMALO_BROJ

CREATE INDEX IF NOT EXISTS IDX_FAKTUREMALO_BROJ ON FaktureMalo (
    Broj ASC
);-- Index: IDX_FAKTUREMALO_DATUM

CREATE INDEX IF NOT EXISTS IDX_FAKTUREMALO_DATUM ON FaktureMalo (
    Datum ASC
);-- Index: IDX_FAKTUREMALO_PARTNER

CREATE INDEX IF NOT EXISTS IDX_FAKTUREMALO_PARTNER ON FaktureMalo (
    Partner ASC
);-- Index: IDX_FAKTUREMALO_STORNO

CREATE INDEX IF NOT EXISTS IDX_FAKTUREMALO_STORNO ON FaktureMalo (
    storno ASC
);-- Index: IDX_GRUPE_MJERE

CREATE UNIQUE INDEX IF NOT EXISTS IDX_GRUPE_MJERE ON Mjere (
    Naziv ASC
);-- Index: IDX_GRUPE_NAZIV

CREATE UNIQUE INDEX IF NOT EXISTS IDX_GRUPE_NAZIV ON Grupe (
    Naziv ASC
);-- Index: IDX_PONUDAARTIKLI_ARTIKAL

CREATE INDEX IF NOT EXISTS IDX_PONUDAARTIKLI_ARTIKAL ON PonudaArtikli (
    artikal ASC
);-- Index: IDX_PONUDAARTIKLI_IDARTIKAL

CREATE INDEX IF NOT EXISTS IDX_PONUDAARTIKLI_IDARTIKAL ON PonudaArtikli (
    IDArtikal ASC
);-- Index: IDX_PONUDAARTIKLI_IDPONUDA

CREATE INDEX IF NOT EXISTS IDX_PONUDAARTIKLI_IDPONUDA ON PonudaArtikli (
    IDPonuda ASC
);-- Index: IDX_PONUDAARTIKLI_RBR

CREATE INDEX IF NOT EXISTS IDX_PONUDAARTIKLI_RBR ON PonudaArtikli (
    rbr ASC
);-- Index: IDX_PONUDAARTIKLI_SIFRA

CREATE INDEX IF NOT EXISTS IDX_PONUDAARTIKLI_SIFRA ON PonudaArtikli (
    Sifra ASC
);-- Index: IDX_PONUDADOSTAVNICE_IDDOSTAVNICA

CREATE INDEX IF NOT EXISTS IDX_PONUDADOSTAVNICE_IDDOSTAVNICA ON PonudaDostavnice (
    IDDostavnica ASC
);-- Index: IDX_PONUDADOSTAVNICE_IDPONUDA

CREATE INDEX IF NOT EXISTS IDX_PONUDADOSTAVNICE_IDPONUDA ON PonudaDostavnice (
    IDPonuda ASC
);-- Index: IDX_PONUDE_BROJ

CREATE INDEX IF NOT EXISTS IDX_PONUDE_BROJ ON Ponude (
    Broj ASC
);-- Index: IDX_PONUDE_DATUM

CREATE INDEX IF NOT EXISTS IDX_PONUDE_DATUM ON Ponude (
    Datum ASC
);-- Index: IDX_PONUDE_PARTNER

CREATE INDEX IF NOT EXISTS IDX_PONUDE_PARTNER ON Ponude (
    Partner ASC
);-- Index: IDX_PONUDE_STORNO

CREATE INDEX IF NOT EXISTS IDX_PONUDE_STORNO ON Ponude (
    storno ASC
);-- Index: IDX_POVRATDOBAVLJACIARTIKLI_IDARTIKAL

CREATE INDEX IF NOT EXISTS IDX_POVRATDOBAVLJACIARTIKLI_IDARTIKAL ON PovratDobavljaciArtikli (
    IDArtikal ASC
);-- Index: IDX_POVRATDOBAVLJACIARTIKLI_IDPOVRAT

CREATE INDEX IF NOT EXISTS IDX_POVRATDOBAVLJACIARTIKLI_IDPOVRAT ON PovratDobavljaciArtikli (
    IDPovrat ASC
);-- Index: IDX_POVRATDOBAVLJACIARTIKLI_RBR

CREATE INDEX IF NOT EXISTS IDX_POVRATDOBAVLJACIARTIKLI_RBR ON PovratDobavljaciArtikli (
    rbr ASC
);-- Index: IDX_POVRATDOBAVLJACIMA_BROJ

CREATE INDEX IF NOT EXISTS IDX_POVRATDOBAVLJACIMA_BROJ ON PovratDobavljacima (
    Broj ASC
);-- Index: IDX_POVRATDOBAVLJACIMA_DATUM

CREATE INDEX IF NOT EXISTS IDX_POVRATDOBAVLJACIMA_DATUM ON PovratDobavljacima (
    Datum ASC
);-- Index: IDX_POVRATDOBAVLJACIMA_PARTNER

CREATE INDEX IF NOT EXISTS IDX_POVRATDOBAVLJACIMA_PARTNER ON PovratDobavljacima (
    Partner ASC
);-- Index: IDX_POVRATDOBAVLJACIMA_STORNO

CREATE INDEX IF NOT EXISTS IDX_POVRATDOBAVLJACIMA_STORNO ON PovratDobavljacima (
    storno ASC
);-- Index: IDX_POVRATKUPCIARTIKLI_IDARTIKAL

CREATE INDEX IF NOT EXISTS IDX_POVRATKUPCIARTIKLI_IDARTIKAL ON PovratKupciArtikli (
    IDArtikal ASC
);-- Index: IDX_POVRATKUPCIARTIKLI_IDPOVRAT

CREATE INDEX IF NOT EXISTS IDX_POVRATKUPCIARTIKLI_IDPOVRAT ON PovratKupciArtikli (
    IDPovrat ASC
);-- Index: IDX_POVRATKUPCIARTIKLI_RBR

CREATE INDEX IF NOT EXISTS IDX_POVRATKUPCIARTIKLI_RBR ON PovratKupciArtikli (
    rbr ASC
);-- Index: IDX_POVRATKUPCIMA_BROJ

CREATE INDEX IF NOT EXISTS IDX_POVRATKUPCIMA_BROJ ON PovratKupcima (
    Broj ASC
);-- Index: IDX_POVRATKUPCIMA_DATUM

CREATE INDEX IF NOT EXISTS IDX_POVRATKUPCIMA_DATUM ON PovratKupcima (
    Datum ASC
);-- Index: IDX_POVRATKUPCIMA_PARTNER

CREATE INDEX IF NOT EXISTS IDX_POVRATKUPCIMA_PARTNER ON PovratKupcima (
    Partner ASC
);-- Index: IDX_POVRATKUPCIMA_STORNO

CREATE INDEX IF NOT EXISTS IDX_POVRATKUPCIMA_STORNO ON PovratKupcima (
    storno ASC
);-- Index: IDX_UFAKTURE_BROJ

CREATE INDEX IF NOT EXISTS IDX_UFAKTURE_BROJ ON UFakture (
    Broj ASC
);-- Index: IDX_UFAKTURE_DATUM

CREATE INDEX IF NOT EXISTS IDX_UFAKTURE_DATUM ON UFakture (
    Datum ASC
);-- Index: IDX_UFAKTURE_PARTNER

CREATE INDEX IF NOT EXISTS IDX_UFAKTURE_PARTNER ON UFakture (
    Partner ASC
);-- Index: IDX_UFAKTURE_STORNO

CREATE INDEX IF NOT EXISTS IDX_UFAKTURE_STORNO ON UFakture (
    storno ASC
);-- Index: IDX_UFAKTUREARTIKLI_ARTIKAL

CREATE INDEX IF NOT EXISTS IDX_UFAKTUREARTIKLI_ARTIKAL ON UFaktureArtikli (
    artikal ASC
);-- Index: IDX_UFAKTUREARTIKLI_IDARTIKAL

CREATE INDEX IF NOT EXISTS IDX_UFAKTUREARTIKLI_IDARTIKAL ON UFaktureArtikli (
    IDArtikal ASC
);-- Index: IDX_UFAKTUREARTIKLI_IDUFAKTURA

CREATE INDEX IF NOT EXISTS IDX_UFAKTUREARTIKLI_IDUFAKTURA ON UFaktureArtikli (
    IDUFaktura ASC
);-- Index: IDX_UFAKTUREARTIKLI_RBR

CREATE INDEX IF NOT EXISTS IDX_UFAKTUREARTIKLI_RBR ON UFaktureArtikli (
    rbr ASC
);-- Index: IDX_USLUGE_NAZIV

CREATE INDEX IF NOT EXISTS IDX_USLUGE_NAZIV ON Usluge (
    Naziv ASC
);-- Index: IDX_USLUGE_SIFRA

CREATE INDEX IF NOT EXISTS IDX_USLUGE_SIFRA ON Usluge (
    Sifra ASC
);-- Index: IDX_ZIRACPROMET_DATUM

CREATE INDEX IF NOT EXISTS IDX_ZIRACPROMET_DATUM ON ZiracPromet (
    Datum ASC
);-- Index: IDX_ZIRACPROMET_IDZIRAC

CREATE INDEX IF NOT EXISTS IDX_ZIRACPROMET_IDZIRAC ON ZiracPromet (
    IDZirac ASC
);-- Index: IX_DOSTAVNICA_NORMATIV

CREATE INDEX IF NOT EXISTS IX_DOSTAVNICA_NORMATIV ON DostavnicaNormativ (
    IDDostavnica ASC,
    IDArtikal ASC,
    Artikal ASC
);-- Index: IX_DOSTAVNICA_NORMATIV_1

CREATE INDEX IF NOT EXISTS IX_DOSTAVNICA_NORMATIV_1 ON DostavnicaNormativ (
    IDDostavnicaArtikli ASC
);-- Index: IX_DOSTAVNICA_NORMATIV_1_MALO

CREATE INDEX IF NOT EXISTS IX_DOSTAVNICA_NORMATIV_1_MALO ON DostavnicaMaloNormativ (
    IDDostavnicaArtikli ASC
);-- Index: IX_DOSTAVNICA_NORMATIV_MALO

CREATE INDEX IF NOT EXISTS IX_DOSTAVNICA_NORMATIV_MALO ON DostavnicaMaloNormativ (
    IDDostavnica ASC,
    IDArtikal ASC,
    Artikal ASC
);-- Index: IX_FAKTURA_NORMATIV_1

CREATE INDEX IF NOT EXISTS IX_FAKTURA_NORMATIV_1 ON FakturaNormativ (
    IDFakturaArtikli ASC
);-- Index: IX_FAKTURA_NORMATIV_1_MALO

CREATE INDEX IF NOT EXISTS IX_FAKTURA_NORMATIV_1_MALO ON FakturaMaloNormativ (
    IDFakturaArtikli ASC
);-- Index: IX_FAKTURA_NORMATIV_MALO

CREATE INDEX IF NOT EXISTS IX_FAKTURA_NORMATIV_MALO ON FakturaMaloNormativ (
    IDFaktura ASC,
    IDArtikal ASC,
    Artikal ASC
);-- Index: IX_FaktureMaloPlacanje_Datum

CREATE INDEX IF NOT EXISTS IX_FaktureMaloPlacanje_Datum ON FaktureMaloPlacanje (
    Datum ASC
);-- Index: IX_FaktureMaloPlacanje_IDFakture

CREATE INDEX IF NOT EXISTS IX_FaktureMaloPlacanje_IDFakture ON FaktureMaloPlacanje (
    IDFakture ASC
);-- Index: IX_FakturePlacanje_Datum

CREATE INDEX IF NOT EXISTS IX_FakturePlacanje_Datum ON FakturePlacanje (
    Datum ASC
);-- Index: IX_FakturePlacanje_IDFakture

CREATE INDEX IF NOT EXISTS IX_FakturePlacanje_IDFakture ON FakturePlacanje (
    IDFakture ASC
);-- Index: IX_Fondovi_FondParent

CREATE INDEX IF NOT EXISTS IX_Fondovi_FondParent ON Fondovi (
    IDFondParent ASC
);-- Index: IX_FondoviPrometi_IDFond

CREATE INDEX IF NOT EXISTS IX_FondoviPrometi_IDFond ON FondoviPrometi (
    IDFond ASC
);-- Index: IX_Narudzbenica_Datum

CREATE INDEX IF NOT EXISTS IX_Narudzbenica_Datum ON Narudzbenica (
    Datum
);-- Index: IX_Narudzbenica_IDPartner

CREATE INDEX IF NOT EXISTS IX_Narudzbenica_IDPartner ON Narudzbenica (
    IDPartner
);-- Index: IX_NarudzbenicaArtikli_IDNarudzbenica

CREATE INDEX IF NOT EXISTS IX_NarudzbenicaArtikli_IDNarudzbenica ON NarudzbenicaArtikli (
    IDNarudzbenica
);-- Index: IX_Normativ_Naziv

CREATE INDEX IF NOT EXISTS IX_Normativ_Naziv ON Normativ (
    Naziv ASC
);-- Index: IX_NORMATIV_PRAVI

CREATE INDEX IF NOT EXISTS IX_NORMATIV_PRAVI ON NormativPraviArtikli (
    IDNormativ ASC,
    IDArtikal ASC,
    Artikal ASC
);-- Index: IX_Normativ_Sifra

CREATE UNIQUE INDEX IF NOT EXISTS IX_Normativ_Sifra ON Normativ (
    Sifra ASC
);-- Index: IX_NormativArtikli_Artikal

CREATE INDEX IF NOT EXISTS IX_NormativArtikli_Artikal ON NormativArtikli (
    Artikal ASC
);-- Index: IX_NormativArtikli_IDArtikal

CREATE INDEX IF NOT EXISTS IX_NormativArtikli_IDArtikal ON NormativArtikli (
    IDArtikal ASC
);-- Index: IX_NormativArtikli_IDNormativ

CREATE INDEX IF NOT EXISTS IX_NormativArtikli_IDNormativ ON NormativArtikli (
    IDNormativ ASC
);-- Index: IX_NormativArtikli_rbr

CREATE INDEX IF NOT EXISTS IX_NormativArtikli_rbr ON NormativArtikli (
    rbr ASC
);-- Index: IX_PERIODCINIIZVRSENO_IDDOKUMENT

CREATE INDEX IF NOT EXISTS IX_PERIODCINIIZVRSENO_IDDOKUMENT ON PeriodicniIzvrseno (
    IDDokument ASC
);-- Index: IX_PERIODICNI_STATUS

CREATE INDEX IF NOT EXISTS IX_PERIODICNI_STATUS ON Periodicni (
    TrenutniStatus ASC
);-- Index: IX_PERIODICNIIZVRSENO_IDPERIODCNI

CREATE INDEX IF NOT EXISTS IX_PERIODICNIIZVRSENO_IDPERIODCNI ON PeriodicniIzvrseno (
    IDPeriodicni ASC
);-- Index: IX_PERIODOSNOVNI_IDPERIOD

CREATE UNIQUE INDEX IF NOT EXISTS IX_PERIODOSNOVNI_IDPERIOD ON PeriodOsnovni (
    IDPeriod ASC
);-- Index: IX_PERIODOSNOVNIARTIKLI_IDARTIKAL

CREATE INDEX IF NOT EXISTS IX_PERIODOSNOVNIARTIKLI_IDARTIKAL ON PeriodOsnovniArtikli (
    IDArtikal ASC
);-- Index: IX_PERIODOSNOVNIARTIKLI_IDPERIODOSNOVNI

CREATE INDEX IF NOT EXISTS IX_PERIODOSNOVNIARTIKLI_IDPERIODOSNOVNI ON PeriodOsnovniArtikli (
    IDPeriodOsnovni ASC
);-- Index: IX_Planer_DatumDo

CREATE INDEX IF NOT EXISTS IX_Planer_DatumDo ON Planer (
    DatumDo ASC
);-- Index: IX_Planer_DatumOd

CREATE INDEX IF NOT EXISTS IX_Planer_DatumOd ON Planer (
    DatumOd ASC
);-- Index: IX_PRODAJARATE_Datum

CREATE INDEX IF NOT EXISTS IX_PRODAJARATE_Datum ON ProdajaRate (
    Datum ASC
);-- Index: IX_RATE_IDProdajaRate

CREATE INDEX IF NOT EXISTS IX_RATE_IDProdajaRate ON Rate (
    IDProdajaRate ASC
);-- Index: IX_RATEOSNOVNI_IDPartner

CREATE INDEX IF NOT EXISTS IX_RATEOSNOVNI_IDPartner ON RateOsnovni (
    IDPartner ASC
);-- Index: IX_RATEOSNOVNI_IDProdajaRate

CREATE UNIQUE INDEX IF NOT EXISTS IX_RATEOSNOVNI_IDProdajaRate ON RateOsnovni (
    IDProdajaRate ASC
);-- Index: IX_RATEOSNOVNIARTIKLI_IDArtikal

CREATE INDEX IF NOT EXISTS IX_RATEOSNOVNIARTIKLI_IDArtikal ON RateOsnovniArtikli (
    IDArtikal ASC
);-- Index: IX_RATEOSNOVNIARTIKLI_IDRateOsnovni

CREATE INDEX IF NOT EXISTS IX_RATEOSNOVNIARTIKLI_IDRateOsnovni ON RateOsnovniArtikli (
    IDRateOsnovni ASC
);-- Index: IX_RATEOSNOVNIARTIKLINORMATIVI_IDRateOSnovniArtikli

CREATE INDEX IF NOT EXISTS IX_RATEOSNOVNIARTIKLINORMATIVI_IDRateOSnovniArtikli ON RateOsnovniArtikliNormativ (
    IDRateOsnovniArtikli ASC,
    IDArtikal ASC
);-- Index: IX_UFakturePlacanje_Datum

CREATE INDEX IF NOT EXISTS IX_UFakturePlacanje_Datum ON UFakturePlacanje (
    Datum ASC
);-- Index: IX_UFakturePlacanje_IDUFakture

CREATE INDEX IF NOT EXISTS IX_UFakturePlacanje_IDUFakture ON UFakturePlacanje (
    IDUFakture ASC
);-- Index: IX_UFakturePlacanje_rbr

CREATE INDEX IF NOT EXISTS IX_UFakturePlacanje_rbr ON UFakturePlacanje (
    rbr ASC
);-- View: ArtikalDnevnikNovi

CREATE VIEW IF NOT EXISTS ArtikalDnevnikNovi AS
    SELECT t1.ID AS ID,
           Datum,
           Broj,
           0 - Kolicina AS Kolicina,
           0 AS VrstaDokumenta,
           t3.Naziv AS PartnerNaziv,
           IDArtikal,
           0 Broji
      FROM Ponude t1
           LEFT OUTER JOIN
           PonudaArtikli t2 ON t1.ID = t2.IDPonuda
           LEFT OUTER JOIN
           Partneri t3 ON t1.Partner = t3.ID
     WHERE artikal = 1 AND
           storno = 0
    UNION ALL
    SELECT t1.ID AS ID,
           Datum,
           Broj,
           0 - Kolicina AS Kolicina,
           1 AS VrstaDokumenta,
           t3.Naziv AS PartnerNaziv,
           IDArtikal,
           CASE WHEN (
                         SELECT COUNT( * ) 
                           FROM Dostavnice
                          WHERE IDFaktura = t1.ID AND
                                storno = 0
                     )
>              0 THEN 0 ELSE 1 END AS Broji
      FROM Fakture t1
           LEFT OUTER JOIN
           FakturaArtikli t2 ON t1.ID = t2.IDFaktura
           LEFT OUTER JOIN
           Partneri t3 ON t1.Partner = t3.ID
     WHERE artikal = 1 AND
           storno = 0
    UNION ALL
    SELECT t1.ID AS ID,
           Datum,
           Broj,
           0 - (Kolicina * (
                               SELECT Kolicina
                                 FROM FakturaArtikli
                                WHERE ID = FakturaNormativ.IDFakturaArtikli
                           )
               ) AS Kolicina,
           1 AS VrstaDokumenta,
           t3.Naziv AS PartnerNaziv,
           IDArtikal,
           CASE WHEN (
                         SELECT COUNT( * ) 
                           FROM Dostavnice
                          WHERE IDFaktura = t1.ID AND
                                storno = 0
                     )
>              0 THEN 0 ELSE 1 END AS Broji
      FROM FakturaNormativ
           LEFT OUTER JOIN
           Fakture t1 ON IDFaktura = t1.ID
           LEFT OUTER JOIN
           Partneri t3 ON t1.Partner = t3.ID
     WHERE Artikal = 1 AND
           storno = 0
    UNION ALL
    SELECT t1.ID AS ID,
           Datum,
           Broj,
           0 - Kolicina AS Kolicina,
           2 AS VrstaDokumenta,
           t3.Naziv AS PartnerNaziv,
           IDArtikal,
           CASE WHEN (
                         SELECT COUNT( * ) 
                           FROM DostavniceMalo
                          WHERE IDFaktura = t1.ID AND
                                storno = 0
                     )
>              0 THEN 0 ELSE 1 END AS Broji
      FROM FaktureMalo t1
           LEFT OUTER JOIN
           FakturaArtikliMalo t2 ON t1.ID = t2.IDFaktura
           LEFT OUTER JOIN
           Partneri t3 ON t1.Partner = t3.ID
     WHERE artikal = 1 AND
           storno = 0
    UNION ALL
    SELECT t1.ID AS ID,
           Datum,
           Broj,
           0 - (Kolicina * (
                               SELECT Kolicina
                                 FROM FakturaArtikliMalo
                                WHERE ID = FakturaMaloNormativ.IDFakturaArtikli
                           )
               ) AS Kolicina,
           2 AS VrstaDokumenta,
           t3.Naziv AS PartnerNaziv,
           IDArtikal,
           CASE WHEN (
                         SELECT COUNT( * ) 
                           FROM DostavniceMalo
                          WHERE IDFaktura = t1.ID AND
                                storno = 0
                     )
>              0 THEN 0 ELSE 1 END AS Broji
      FROM FakturaMaloNormativ
           LEFT OUTER JOIN
           FaktureMalo t1 ON IDFaktura = t1.ID
           LEFT OUTER JOIN
           Partneri t3 ON t1.Partner = t3.ID
     WHERE Artikal = 1 AND
           storno = 0
    UNION ALL
    SELECT t1.ID AS ID,
           Datum,
           Broj,
           0 - Kolicina AS Kolicina,
           3 AS VrstaDokumenta,
           t3.Naziv AS PartnerNaziv,
           IDArtikal,
           1 AS Broji
      FROM Dostavnice t1
           LEFT OUTER JOIN
           DostavnicaArtikli t2 ON t1.ID = t2.IDDostavnica
           LEFT OUTER JOIN
           Partneri t3 ON t1.Partner = t3.ID
     WHERE artikal = 1 AND
           storno = 0
    UNION ALL
    SELECT t1.ID AS ID,
           Datum,
           Broj,
           0 - (Kolicina * (
                               SELECT Kolicina
                                 FROM DostavnicaArtikli
                                WHERE ID = DostavnicaNormativ.IDDostavnicaArtikli
                           )
               ) AS Kolicina,
           3 AS VrstaDokumenta,
           t3.Naziv AS PartnerNaziv,
           IDArtikal,
           1 AS Broji
      FROM DostavnicaNormativ
           LEFT OUTER JOIN
           Dostavnice t1 ON IDDostavnica = t1.ID
           LEFT OUTER JOIN
           Partneri t3 ON t1.Partner = t3.ID
     WHERE Artikal = 1 AND
           storno = 0
    UNION ALL
    SELECT t1.ID AS ID,
           Datum,
           Broj,
           0 - Kolicina AS Kolicin,
           4 AS VrstaDokumenta,
           t3.Naziv AS PartnerNaziv,
           IDArtikal,
           1 AS Broji
      FROM DostavniceMalo t1
           LEFT OUTER JOIN
           DostavnicaMaloArtikli t2 ON t1.ID = t2.IDDostavnica
           LEFT OUTER JOIN
           Partneri t3 ON t1.Partner = t3.ID
     WHERE artikal = 1 AND
           storno = 0
    UNION ALL
    SELECT t1.ID AS ID,
           Datum,
           Broj,
           0 - (Kolicina * (
                               SELECT Kolicina
                                 FROM DostavnicaMaloArtikli
                                WHERE ID = DostavnicaMaloNormativ.IDDostavnicaArtikli
                           )
               ) AS Kolicina,
           4 AS VrstaDokumenta,
           t3.Naziv AS PartnerNaziv,
           IDArtikal,
           1 AS Broji
      FROM DostavnicaMaloNormativ
           LEFT OUTER JOIN
           DostavniceMalo t1 ON IDDostavnica = t1.ID
           LEFT OUTER JOIN
           Partneri t3 ON t1.Partner = t3.ID
     WHERE Artikal = 1 AND
           storno = 0
    UNION ALL
    SELECT t1.ID AS ID,
           Datum,
           Broj,
           Kolicina,
           5 AS VrstaDokumenta,
           t3.Naziv AS PartnerNaziv,
           IDArtikal,
           1 AS Broji
      FROM PovratKupcima t1
           LEFT OUTER JOIN
           PovratKupciArtikli t2 ON t1.ID = t2.IDPovrat
           LEFT OUTER JOIN
           Partneri t3 ON t1.Partner = t3.ID
     WHERE storno = 0
    UNION ALL
    SELECT t1.ID,
           Datum,
           Broj,
           Kolicina,
           6 AS VrstaDokumenta,
           t3.Naziv AS PartnerNaziv,
           IDArtikal,
           0 AS Broji
      FROM Narudzbenica t1
           LEFT OUTER JOIN
           NarudzbenicaArtikli t2 ON t1.ID = T2.IDNarudzbenica
           LEFT OUTER JOIN
           Partneri t3 ON t1.IDPartner = t3.ID
     WHERE storno = 0
    UNION ALL
    SELECT t1.ID,
           Datum,
           Broj,
           Kolicina,
           7 AS VrstaDokumenta,
           t3.Naziv AS PartnerNaziv,
           IDArtikal,
           1 AS Broji
      FROM DostavniceDobavljaca t1
           LEFT OUTER JOIN
           DostavniceDobavljacaArtikli t2 ON t1.ID = t2.IDDostavnica
           LEFT OUTER JOIN
           Partneri t3 ON t1.Partner = t3.ID
     WHERE storno = 0
    UNION ALL
    SELECT t1.ID,
           Datum,
           Broj,
           Kolicina,
           8 AS VrstaDokumenta,
           t3.Naziv AS PartnerNaziv,
           IDArtikal,
           CASE WHEN (
                         SELECT COUNT( * ) 
                           FROM DostavniceDobavljaca
                          WHERE IDUFaktura = t1.ID AND
                                storno = 0
                     )
>              0 THEN 0 ELSE 1 END AS Broji
      FROM UFakture t1
           LEFT OUTER JOIN
           UFaktureArtikli t2 ON t1.ID = t2.IDUFaktura
           LEFT OUTER JOIN
           Partneri t3 ON t1.Partner = t3.ID
     WHERE storno = 0
    UNION ALL
    SELECT t1.ID,
           Datum,
           Broj,
           0 - Kolicina AS Kolicina,
           9 AS VrstaDokumenta,
           t3.Naziv AS PartnerNaziv,
           IDArtikal,
           1 AS Broji
      FROM PovratDobavljacima t1
           LEFT OUTER JOIN
           PovratDobavljaciArtikli t2 ON t1.ID = t2.IDPovrat
           LEFT OUTER JOIN
           Partneri t3 ON t1.Partner = t3.ID
     WHERE storno = 0
    UNION ALL
    SELECT t1.ID,
           Datum,
           Broj,
           KolicinaNova AS Kolicina,
           10 AS VrstaDokumenta,
           NULL AS PartnerNaziv,
           IDArtikal,
           2 AS Broji
      FROM Inventure t1
           LEFT OUTER JOIN
           InventureArtikli t2 ON t1.ID = t2.IDInventure;-- View: banke_izvodi_prometi

CREATE VIEW IF NOT EXISTS banke_izvodi_prometi AS
    SELECT T1.ID,
           IDZiracPromet,
           PartnerRacun,
           PartnerNaziv,
           BrojZaduzenje,
           BrojOdobrenje,
           Opis,
           CASE OznakaTransakcije WHEN '10' THEN Iznos ELSE NULL END AS Isplata,
           CASE OznakaTransakcije WHEN '20' THEN Iznos ELSE NULL END AS Uplata,
           DatumValute,
           rbr,
           IDDokument,
           VrstaDokumenta,
           CASE WHEN VrstaDokumenta = 0 THEN (
                   SELECT Datum
                     FROM Fakture
                    WHERE ID = IDDokument
               )
           WHEN VrstaDokumenta = 1 THEN (
                   SELECT Datum
                     FROM FaktureMalo
                    WHERE ID = IDDokument
               )
           WHEN VrstaDokumenta = 4 THEN (
                   SELECT Datum
                     FROM Ponude
                    WHERE ID = IDDokument
               )
           WHEN VrstaDokumenta = 5 THEN (
                   SELECT Datum
                     FROM UFakture
                    WHERE ID = IDDokument
               )
           ELSE NULL END AS DatumDokument,
           CASE WHEN VrstaDokumenta = 0 THEN (
                   SELECT Broj
                     FROM Fakture
                    WHERE ID = IDDokument
               )
           WHEN VrstaDokumenta = 1 THEN (
                   SELECT Broj
                     FROM FaktureMalo
                    WHERE ID = IDDokument
               )
           WHEN VrstaDokumenta = 4 THEN (
                   SELECT Broj
                     FROM Ponude
                    WHERE ID = IDDokument
               )
           WHEN VrstaDokumenta = 5 THEN (
                   SELECT Broj
                     FROM UFakture
                    WHERE ID = IDDokument
               )
           ELSE NULL END AS BrojDokument,
           IDIzvod
      FROM BankaIzvodiPrometi T1
           LEFT OUTER JOIN
           BankaIzvodiPrometVeze T2 ON T1.ID = T2.ID;-- View: banke_izvodi_prometi_novi

CREATE VIEW IF NOT EXISTS banke_izvodi_prometi_novi AS
    SELECT T1.ID,
           IDZiracPromet,
           PartnerRacun,
           PartnerNaziv,
           PozivPrimatelj,
           PozivPlatitelj,
           Opis,
           CASE OznakaTransakcije WHEN '10' THEN Iznos ELSE NULL END AS Isplata,
           CASE OznakaTransakcije WHEN '20' THEN Iznos ELSE NULL END AS Uplata,
           DatumValute,
           rbr,
           IDDokument,
           VrstaDokumenta,
           CASE WHEN VrstaDokumenta = 0 THEN (
                   SELECT Datum
                     FROM Fakture
                    WHERE ID = IDDokument
               )
           WHEN VrstaDokumenta = 1 THEN (
                   SELECT Datum
                     FROM FaktureMalo
                    WHERE ID = IDDokument
               )
           WHEN VrstaDokumenta = 4 THEN (
                   SELECT Datum
                     FROM Ponude
                    WHERE ID = IDDokument
               )
           WHEN VrstaDokumenta = 5 THEN (
                   SELECT Datum
                     FROM UFakture
                    WHERE ID = IDDokument
               )
           ELSE NULL END AS DatumDokument,
           CASE WHEN VrstaDokumenta = 0 THEN (
                   SELECT Broj
                     FROM Fakture
                    WHERE ID = IDDokument
               )
           WHEN VrstaDokumenta = 1 THEN (
                   SELECT Broj
                     FROM FaktureMalo
                    WHERE ID = IDDokument
               )
           WHEN VrstaDokumenta = 4 THEN (
                   SELECT Broj
                     FROM Ponude
                    WHERE ID = IDDokument
               )
           WHEN VrstaDokumenta = 5 THEN (
                   SELECT Broj
                     FROM UFakture
                    WHERE ID = IDDokument
               )
           ELSE NULL END AS BrojDokument,
           CASE WHEN VrstaDokumenta = 0 THEN (
                   SELECT BrojDodatno
                     FROM Fakture
                    WHERE ID = IDDokument
               )
           WHEN VrstaDokumenta = 1 THEN (
                   SELECT BrojDodatno
                     FROM FaktureMalo
                    WHERE ID = IDDokument
               )
           WHEN VrstaDokumenta = 4 THEN (
                   SELECT BrojDodatno
                     FROM Ponude
                    WHERE ID = IDDokument
               )
           ELSE NULL END AS BrojDodatnoDokument,
           IDIzvod
      FROM BankaIzvodiPrometiNovi T1
           LEFT OUTER JOIN
           BankaIzvodiPrometVezeNovi T2 ON T1.ID = T2.ID;-- View: ERacuniView

CREATE VIEW ERacuniView AS
                SELECT ID,
                   IDDokument,
                   VrstaDokumenta,
                   StatusDokumenta,
                   DatumObrade,
                   NazivSender,
                   OIBSender,
                   MailSender,
                   NazivPrimatelj,
                   OIBPrimatelj,
                   MailPrimatelj,
                   BrojDokumenta,
                   strftime('%Y-%m-%d', DatumDokumenta) AS DocumentDate,
                   strftime('%H:%M:%S', DatumDokumenta) AS DocumentTime,
                   FileName,
                   ElectronicID,
                   Privitci,
                   DatumDokumenta,
                   CASE WHEN VrstaDokumenta < 1 THEN NazivSender ELSE NazivPrimatelj END AS KolonaNaziv,
                   CASE WHEN VrstaDokumenta < 1 THEN OIBSender ELSE OIBPrimatelj END AS KolonaOIB,
                   CASE WHEN VrstaDokumenta < 1 THEN MailSender ELSE MailPrimatelj END AS KolonaMail,
                   Iznos,
                   Valuta,
                   CASE
                       WHEN UPPER(CopyIndicator) IN ('1', 'TRUE') THEN 1
                       ELSE 0
                   END AS CopyIndicator
            FROM ERacuni;

CREATE VIEW IF NOT EXISTS PartnerDnevnik AS
    SELECT ID,
           Datum,
           Broj,
           Sveukupno,
           0 AS VrstaDokumenta,
           Partner AS IDPartner
      FROM Ponude
     WHERE storno = 0
    UNION
    SELECT ID,
           Datum,
           Broj,
           Sveukupno,
           1 AS VrstaDokumenta,
           Partner AS IDPartner
      FROM Fakture
     WHERE storno = 0
    UNION
    SELECT ID,
           Datum,
           Broj,
           Sveukupno,
           2 AS VrstaDokumenta,
           Partner AS IDPartner
      FROM FaktureMalo
     WHERE storno = 0
    UNION
    SELECT ID,
           Datum,
           Broj,
           Sveukupno,
           3 AS VrstaDokumenta,
           Partner AS IDPartner
      FROM Dostavnice
     WHERE storno = 0
    UNION
    SELECT ID,
           Datum,
           Broj,
           Sveukupno,
           4 AS VrstaDokumenta,
           Partner AS IDPartner
      FROM DostavniceMalo
     WHERE storno = 0
    UNION
    SELECT ID,
           Datum,
           Broj,
           ProdajaUkupno AS Sveukupno,
           5 AS VrstaDokumenta,
           Partner AS IDPartner
      FROM PovratKupcima
     WHERE storno = 0
    UNION
    SELECT ID,
           Datum,
           Broj,
           Vrijednost AS Sveukupno,
           6 AS VrstaDokumenta,
           IDPartner
      FROM Narudzbenica
     WHERE storno = 0
    UNION
    SELECT ID,
           Datum,
           Broj,
           Sveukupno,
           7 AS VrstaDokumenta,
           Partner AS IDPartner
      FROM DostavniceDobavljaca
     WHERE storno = 0
    UNION
    SELECT ID,
           Datum,
           Broj,
           Sveukupno,
           8 AS VrstaDokumenta,
           Partner AS IDPartner
      FROM UFakture
     WHERE storno = 0
    UNION
    SELECT ID,
           Datum,
           Broj,
           NabavaUkupno AS Sveukupno,
           9 AS VrstaDokumenta,
           Partner AS IDPartner
      FROM PovratDobavljacima
     WHERE storno = 0;-- View: PartneriPlacanjeFakture

CREATE VIEW IF NOT EXISTS PartneriPlacanjeFakture AS
    SELECT Partner AS IDPartner,
           SUM(Sveukupno) AS Sveukupno
      FROM Fakture
     WHERE Storno = 0
     GROUP BY Partner;-- View: PartneriPlacanjeFaktureMalo

CREATE VIEW IF NOT EXISTS PartneriPlacanjeFaktureMalo AS
    SELECT Partner AS IDPartner,
           SUM(Sveukupno) AS Sveukupno
      FROM FaktureMalo
     WHERE Storno = 0
     GROUP BY Partner;-- View: PartneriPlacanjeFaktureMaloP

CREATE VIEW IF NOT EXISTS PartneriPlacanjeFaktureMaloP AS
    SELECT Partner AS IDPartner,
           SUM(FaktureMaloPlacanje.Iznos) AS Iznos
      FROM FaktureMaloPlacanje
           INNER JOIN
           FaktureMalo ON FaktureMaloPlacanje.IDFakture = FaktureMalo.ID
     WHERE Storno = 0
     GROUP BY Partner;-- View: PartneriPlacanjeFaktureP

CREATE VIEW IF NOT EXISTS PartneriPlacanjeFaktureP AS
    SELECT Partner AS IDPartner,
           SUM(FakturePlacanje.Iznos) AS Iznos
      FROM FakturePlacanje
           INNER JOIN
           Fakture ON FakturePlacanje.IDFakture = Fakture.ID
     WHERE Storno = 0
     GROUP BY Partner;-- View: PartneriPlacanjeUFakture

CREATE VIEW IF NOT EXISTS PartneriPlacanjeUFakture AS
    SELECT Partner AS IDPartner,
           SUM(Sveukupno) AS Sveukupno
      FROM UFakture
     WHERE Storno = 0
     GROUP BY Partner;-- View: PartneriPlacanjeUFaktureP

CREATE VIEW IF NOT EXISTS PartneriPlacanjeUFaktureP AS
    SELECT Partner AS IDPartner,
           SUM(UFakturePlacanje.Iznos) AS Iznos
      FROM UFakturePlacanje
           INNER JOIN
           UFakture ON UFakturePlacanje.IDUFakture = UFakture.ID
     WHERE Storno = 0
     GROUP BY Partner;-- View: UslugaDnevnik

CREATE VIEW IF NOT EXISTS UslugaDnevnik AS
    SELECT t1.ID AS ID,
           Datum,
           Broj,
           0 - Kolicina AS Kolicina,
           0 AS VrstaDokumenta,
           t3.Naziv AS PartnerNaziv,
           IDArtikal,
           0 Broji
      FROM Ponude t1
           LEFT OUTER JOIN
           PonudaArtikli t2 ON t1.ID = t2.IDPonuda
           LEFT OUTER JOIN
           Partneri t3 ON t1.Partner = t3.ID
     WHERE artikal = 0 AND
           storno = 0
    UNION ALL
    SELECT t1.ID AS ID,
           Datum,
           Broj,
           0 - Kolicina AS Kolicina,
           1 AS VrstaDokumenta,
           t3.Naziv AS PartnerNazivr,
           IDArtikal,
           CASE WHEN (
                         SELECT COUNT( * ) 
                           FROM Dostavnice
                          WHERE IDFaktura = t1.ID AND
                                storno = 0
                     )
>              0 THEN 0 ELSE 1 END AS Broji
      FROM Fakture t1
           LEFT OUTER JOIN
           FakturaArtikli t2 ON t1.ID = t2.IDFaktura
           LEFT OUTER JOIN
           Partneri t3 ON t1.Partner = t3.ID
     WHERE artikal = 0 AND
           storno = 0
    UNION ALL
    SELECT t1.ID AS ID,
           Datum,
           Broj,
           0 - Kolicina AS Kolicina,
           2 AS VrstaDokumenta,
           t3.Naziv AS PartnerNaziv,
           IDArtikal,
           CASE WHEN (
                         SELECT COUNT( * ) 
                           FROM DostavniceMalo
                          WHERE IDFaktura = t1.ID AND
                                storno = 0
                     )
>              0 THEN 0 ELSE 1 END AS Broji
      FROM FaktureMalo t1
           LEFT OUTER JOIN
           FakturaArtikliMalo t2 ON t1.ID = t2.IDFaktura
           LEFT OUTER JOIN
           Partneri t3 ON t1.Partner = t3.ID
     WHERE artikal = 0 AND
           storno = 0
    UNION ALL
    SELECT t1.ID AS ID,
           Datum,
           Broj,
           0 - Kolicina AS Kolicina,
           3 AS VrstaDokumenta,
           t3.Naziv AS PartnerNaziv,
           IDArtikal,
           1 AS Broji
      FROM Dostavnice t1
           LEFT OUTER JOIN
           DostavnicaArtikli t2 ON t1.ID = t2.IDDostavnica
           LEFT OUTER JOIN
           Partneri t3 ON t1.Partner = t3.ID
     WHERE artikal = 0 AND
           storno = 0
    UNION ALL
    SELECT t1.ID AS ID,
           Datum,
           Broj,
           0 - Kolicina AS Kolicin,
           4 AS VrstaDokumenta,
           t3.Naziv AS PartnerNaziv,
           IDArtikal,
           1 AS Broji
      FROM DostavniceMalo t1
           LEFT OUTER JOIN
           DostavnicaMaloArtikli t2 ON t1.ID = t2.IDDostavnica
           LEFT OUTER JOIN
           Partneri t3 ON t1.Partner = t3.ID
     WHERE artikal = 0 AND
           storno = 0;
INSERT INTO Fondovi (
                        ID,
                        Naziv,
                        IDPorez,
                        Posto,
                        IDFondParent,
                        RbrFondParent,
                        Sustav,
                        Aktivan,
                        Uvjetan
                    )
                    VALUES (
                        1,
                        'PDV 25%',
                        0,
                        25,
                        NULL,
                        0,
-                       1,
                        1,
                        0
                    );

INSERT INTO Fondovi (
                        ID,
                        Naziv,
                        IDPorez,
                        Posto,
                        IDFondParent,
                        RbrFondParent,
                        Sustav,
                        Aktivan,
                        Uvjetan
                    )
                    VALUES (
                        3,
                        'Nabava',
                        NULL,
                        100,
                        NULL,
                        0,
-                       1,
                        1,
-                       3
                    );

INSERT INTO Fondovi (
                        ID,
                        Naziv,
                        IDPorez,
                        Posto,
                        IDFondParent,
                        RbrFondParent,
                        Sustav,
                        Aktivan,
                        Uvjetan
                    )
                    VALUES (
                        4,
                        'Osnovni fond',
                        NULL,
                        100,
                        NULL,
                        0,
-                       1,
                        1,
-                       2
                    );

INSERT INTO Fondovi (
                        ID,
                        Naziv,
                        IDPorez,
                        Posto,
                        IDFondParent,
                        RbrFondParent,
                        Sustav,
                        Aktivan,
                        Uvjetan
                    )
                    VALUES (
                        5,
                        'Nepotpuna plaćanja',
                        NULL,
                        100,
                        NULL,
                        0,
-                       1,
                        1,
-                       1
                    );
INSERT INTO Grupe (
                      ID,
                      Naziv
                  )
                  VALUES (
                      0,
                      'Artikli'
                  );

INSERT INTO Grupe (
                      ID,
                      Naziv
                  )
                  VALUES (
                      1,
                      'Usluge'
                  );
INSERT INTO GrupePartnera (
                              ID,
                              Naziv
                          )
                          VALUES (
                              0,
                              'Kupci'
                          );
INSERT INTO GrupePartnera (
                              ID,
                              Naziv
                          )
                          VALUES (
                              1,
                              'Dobavljači'
                          );
INSERT INTO Mjere (
                      ID,
                      Naziv,
                      XMLOznaka
                  )
                  VALUES (
                      0,
                      'KOM',
                      'H87'
                  );
INSERT INTO Mjere (
                      ID,
                      Naziv,
                      XMLOznaka
                  )
                  VALUES (
                      1,
                      'SAT',
                      'HUR'
                  );
                  

INSERT INTO NacinPlacanja (
                              ID,
                              Naziv,
                              Oznaka,
                              Osnovni
                          )
                          VALUES (
                              0,
                              'Transakcijski račun',
                              'T',
                              1
                          );

INSERT INTO NacinPlacanja (
                              ID,
                              Naziv,
                              Oznaka,
                              Osnovni
                          )
                          VALUES (
                              1,
                              'Gotovina',
                              'G',
                              0
                          );

INSERT INTO NacinPlacanja (
                              ID,
                              Naziv,
                              Oznaka,
                              Osnovni
                          )
                          VALUES (
                              2,
                              'Kartica',
                              'K',
                              0
                          );

INSERT INTO NacinPlacanja (
                              ID,
                              Naziv,
                              Oznaka,
                              Osnovni
                          )
                          VALUES (
                              3,
                              'Ček',
                              'C',
                              0
                          );

INSERT INTO NacinPlacanja (
                              ID,
                              Naziv,
                              Oznaka,
                              Osnovni
                          )
                          VALUES (
                              4,
                              'Ostalo',
                              'O',
                              0
                          );
INSERT INTO Porezi (
                       ID,
                       Naziv,
                       Stopa,
                       Stopa1,
                       Osnovni,
                       Vrsta,
                       XMLOznaka,
                       XMLReason
                   )
                   VALUES (
                       0,
                       'PDV 25%',
                       25,
                       0,
                       1,
                       NULL,
                       'S',
                       NULL
                   );
INSERT INTO Skladista (
                          ID,
                          Naziv
                      )
                      VALUES (
                          0,
                          'Osnovno'
                      );
INSERT INTO Valute (
                       ID,
                       Sifra,
                       Naziv,
                       Oznaka,
                       Osnovna,
                       NazivIspis,
                       PodNazivIspis,
                       NazivIspisMnozina,
                       PodNazivIspisMnozina,
                       JeManjaOdOsnovne,
                       Stara
                   )
                   VALUES (
                       1,
                       'EUR',
                       'Euro',
                       '€',
                       1,
                       'euro',
                       'cent',
                       'euros',
                       'cents',
                       0,
                       0
                   );
INSERT INTO Valute (
                       ID,
                       Sifra,
                       Naziv,
                       Oznaka,
                       Osnovna,
                       NazivIspis,
                       PodNazivIspis,
                       NazivIspisMnozina,
                       PodNazivIspisMnozina,
                       JeManjaOdOsnovne,
                       Stara
                   )
                   VALUES (
                       2,
                       'USD',
                       'Američki dolar',
                       '$',
                       0,
                       'dollar',
                       'cent',
                       'dollars',
                       'cents',
                       0,
                       0
                   );
                   INSERT INTO Verzije (
                        Verzija,
                        Datum
                    )
                    VALUES (
                        1405,
                        DATETIME()
                    );".Split(";")

        ' The loop runs the pieces in script order: all tables first, then the indexes, then the
        ' views, and the seed INSERTs last. Each INSERT therefore meets a table that the same run
        ' has already tried to create. If a table's CREATE failed, its INSERTs fail too and are
        ' reported one by one. Moving an INSERT or CREATE INDEX above its table in the script
        ' would make it fail on an empty database, and the loop would carry on without stopping.
        For i = 0 To CreateKomande.Length - 1
            ' Pieces that are empty or contain only whitespace, such as the one after the final
            ' semicolon, are skipped. A piece that holds only a comment is not blank, and it would
            ' run as an empty statement.
            If CreateKomande(i).Trim <> String.Empty Then
                ' Each statement goes into the same command object, one after another. Parameters
                ' left on the command from earlier use are still attached; none of these
                ' statements refers to them.
                dbKomanda.CommandText = CreateKomande(i)
                ' The catch covers one statement only, so a failure never ends the loop. A table
                ' that fails to be created makes its indexes and seed rows fail too, and each of
                ' those is reported separately. If the Artikli CREATE fails, both Artikli indexes
                ' are listed as well.
                Try
                    ' For a CREATE ... IF NOT EXISTS on an existing object this succeeds and
                    ' changes nothing. For an INSERT with an ID that is already taken it throws,
                    ' and the error is recorded below.
                    dbKomanda.ExecuteNonQuery()
                Catch ex As Exception
                    ' Every exception type is caught, not only SQLite errors. If the connection is
                    ' closed, every remaining statement fails in turn and each one is added here,
                    ' so the text can grow to the full script.
                    Greska &= "Greška kod izvršavanja naredbe: " & vbCrLf & CreateKomande(i) & vbCrLf & "Opis greške: " & ex.Message & vbCrLf & vbCrLf
                End Try
            End If
        Next
        ' The caller has to check this value. An empty string means success, and any other value
        ' lists the statements that did not run, with the reasons.
        Return Greska
    End Function
End Class
