' Builds the schemas of the in-memory DataTables that this class keeps in its fields. For each
' table it sets column types, NOT NULL and unique constraints, defaults, auto-increment keys, and
' expression columns computed from other columns of the same row. Most tables start empty, and
' three lookup tables get fixed rows here. No relations are created, so integer links such as
' IDPorez, IDMjera or IDGrupa are not checked against the tables they name. Every run assigns new
' table objects, so views or controls bound to an earlier instance keep pointing at that earlier
' instance.
Imports System.ComponentModel
Imports System.Drawing

Partial Public Class Glavna
    Inherits KomentarHelper
    Implements IDisposable, INotifyPropertyChanged


#Region " Raspored Tablica u tablice  "
    ''' <summary>
    ''' Works through the tables one after another, each in its own block. Every block creates the
    ''' table, then adds its columns inside a With on its Columns collection. A constraint or
    ''' default that names a column by string or index must come after that column's Add, or the
    ''' lookup fails. Rows added before a constraint exists are not affected by this method, because
    ''' every table here is brand new.
    ''' </summary>
    Private Function InicijalizirajTablice() As Byte
        '------------------------ Fondovi --------------------
        _TablicaFondovi = New DataTable("Fondovi")

        With _TablicaFondovi.Columns
            .Add("ID", GetType(Integer))
            .Add("Naziv", GetType(String))
            .Item("Naziv").AllowDBNull = False      'postavljeno i NOT NULL 

            .Add("IDPorez", GetType(Integer))
            .Add("Posto", GetType(Decimal))
            .Add("IDFondParent", GetType(Integer))
            .Add("RbrFondParent", GetType(Integer))
            .Add("Sustav", GetType(Integer))
            .Add("Aktivan", GetType(Integer))
            ' DefaultValue is only used when a row is created without a value. Loaded rows that
            ' carry an explicit Aktivan keep that value.
            .Item("Aktivan").DefaultValue = 1
            .Add("Uvjetan", GetType(Integer))

            .Add("Isplata", GetType(Decimal))
            .Add("Uplata", GetType(Decimal))
            ' The value is computed and read-only, and it is re-evaluated when Uplata or Isplata
            ' changes. For example, Uplata 150 and Isplata 40 give 110. If either column is
            ' DBNull, the result is DBNull, not the other amount.
            .Add("Ukupno", GetType(Decimal), "Uplata - Isplata")

            ' Setting the default after other columns were added is fine, because Uvjetan already
            ' exists from its earlier Add.
            .Item("Uvjetan").DefaultValue = 0

        End With

        '------------------------ Vozila --------------------
        _TablicaVozila = New DataTable("Vozila")

        With _TablicaVozila.Columns
            .Add("ID", GetType(Integer))
            ' Unique adds a UniqueConstraint. Adding or changing a row so that its ID repeats an
            ' existing one raises a ConstraintException.
            .Item("ID").Unique = True
            .Add("Naziv", GetType(String))
            .Item("Naziv").AllowDBNull = False      'postavljeno i NOT NULL
            ' This table keeps the default CaseSensitive of false, so Naziv values that differ
            ' only in letter case, such as "abc" and "ABC", count as duplicates and the second one
            ' is rejected.
            .Item("Naziv").Unique = True
        End With

        '------------------------ Dostavljaci --------------------
        _TablicaDostavljaci = New DataTable("Dostavljaci")

        ' Ime is the only required column here. Osnovni and Aktivan have no default, so they stay
        ' DBNull unless a caller sets them.
        With _TablicaDostavljaci.Columns
            .Add("ID", GetType(Integer))
            .Item("ID").Unique = True
            .Add("Ime", GetType(String))
            .Item("Ime").AllowDBNull = False      'postavljeno i NOT NULL
            .Add("Telefon", GetType(String))
            .Add("Telefon1", GetType(String))
            .Add("Mail", GetType(String))
            .Add("Mail1", GetType(String))
            .Add("OIB", GetType(String))
            .Add("Osnovni", GetType(Integer))
            .Add("Aktivan", GetType(Integer))
        End With

        '------------------------ Grupe partnera --------------------
        _TablicaGrupePartnera = New DataTable("GrupePartnera")

        With _TablicaGrupePartnera.Columns
            .Add("ID", GetType(Integer))
            ' ID cannot be null but needs no caller value: AutoIncrement fills it. With the
            ' default seed of 0 and step 1, new rows get 0, 1, 2 and so on.
            .Item("ID").AllowDBNull = False
            .Item("ID").AutoIncrement = True
            .Item("ID").AutoIncrementStep = 1

            .Add("Naziv", GetType(String))
            .Item("Naziv").AllowDBNull = False
            ' A unique, non-null Naziv means every group name must be present and distinct,
            ' compared without regard to case under the table's default CaseSensitive of false.
            .Item("Naziv").Unique = True

        End With

        '------------------------ Skladišta --------------------
        _TablicaSkladista = New DataTable("Skladista")

        ' Skladista repeats the GrupePartnera pattern: a generated integer key plus a required,
        ' unique name.
        With _TablicaSkladista.Columns
            .Add("ID", GetType(Integer))
            .Item("ID").AllowDBNull = False
            .Item("ID").AutoIncrement = True
            .Item("ID").AutoIncrementStep = 1

            .Add("Naziv", GetType(String))
            .Item("Naziv").AllowDBNull = False
            .Item("Naziv").Unique = True

        End With

        '------------------------ Tablica To Do  --------------------
        _TablaToDo = New DataTable("TablaToDo")

        ' TablaToDo has no key, uniqueness or NOT NULL rules, so any combination of values,
        ' including fully empty rows, is accepted.
        With _TablaToDo.Columns
            .Add("ID", GetType(Integer))
            .Add("Vrsta", GetType(Integer))
            .Add("PodVrsta", GetType(Integer))
            .Add("Datum", GetType(Date))
            .Add("Rata", GetType(Integer))
            .Add("RataUkupno", GetType(Integer))
            .Add("Iznos", GetType(Decimal))
            .Add("IznosUkupno", GetType(Decimal))
            .Add("Opis", GetType(String))

            .Add("kTekst", GetType(String))
            .Add("k1Tekst", GetType(String))        'Kolona1Tekst

            ' The two defaults pre-fill every new row with the literal texts "PONUDA" and "RAČUN"
            ' unless a caller overrides them.
            .Item("kTekst").DefaultValue = "PONUDA"
            .Item("k1Tekst").DefaultValue = "RAČUN"

        End With

        '------------------------ Grupe --------------------
        _TablaGrupe = New DataTable("Grupe")
        With _TablaGrupe.Columns
            ' The table was just created, so Clear removes nothing. The lines below address
            ' columns by position, so ID must stay at index 0 and Naziv at index 1.
            .Clear()        'moja dopuna 
            .Add("ID", GetType(Integer))
            ' Item(0) refers to the column just added as ID. Inserting another column before it
            ' would silently move these settings onto the wrong column.
            .Item(0).AllowDBNull = False
            .Item(0).AutoIncrement = True
            .Item(0).AutoIncrementStep = 1

            .Add("Naziv", GetType(String))
            .Item(1).AllowDBNull = False
            .Item(1).Unique = True

        End With
        ' Turning on CaseSensitive makes the unique check on Naziv compare exactly. "abc" and
        ' "ABC" can then both exist here, unlike in Vozila or GrupePartnera.
        _TablaGrupe.CaseSensitive = True          'moja dopuna 

        '------------------------ Mjere --------------------

        _TablaMjere = New DataTable("Mjere")
        With _TablaMjere.Columns

            .Add("ID", GetType(Integer))
            .Item(0).AllowDBNull = False
            .Item(0).AutoIncrement = True
            .Item(0).AutoIncrementStep = 1

            .Add("Naziv", GetType(String))
            .Item(1).AllowDBNull = False
            .Item(1).Unique = True

            .Add("XMLOznaka", GetType(String))

        End With
        ' The same exact-case rule applies to Mjere, so unit names differing only in case are
        ' allowed as separate rows.
        _TablaMjere.CaseSensitive = True

        '--------------------------------------------------------

        _tablaZiro = New DataTable("Zirac")  'PROMJENA NAZIVA U KODU ; BIO JE "Ziro"
        With _tablaZiro.Columns

            .Add("ID", GetType(Integer))
            .Item(0).AllowDBNull = False
            .Item(0).AutoIncrement = True
            .Item(0).AutoIncrementStep = 1

            .Add("Ziro", GetType(String))
            ' Ziro is the only required text column. The Generirano expressions below rely on it
            ' never being DBNull for their fallback.
            .Item(1).AllowDBNull = False

            .Add("IBAN", GetType(String))

            .Add("Banka", GetType(String))

            .Add("Datum", GetType(Date))

            .Add("Pocetno", GetType(Decimal))

            .Add("IDValuta", GetType(Integer))
            ' IDValuta is required, so a new row must set it before being added, or the add throws
            ' a NoNullAllowedException.
            .Item("IDValuta").AllowDBNull = False

            .Add("Osnovni", GetType(Integer))

            .Add("Stanje", GetType(Decimal))
            .Add("ValutaString", GetType(String))
            ' In a DataColumn expression, concatenating with DBNull yields DBNull, and ISNULL then
            ' replaces that with an empty string. With Ziro "A" and IBAN "B", the result is "A
            ' (B)". With IBAN null, it is just "A".
            .Add("Generirano", GetType(String), "Ziro + ISNULL('  (' + IBAN + ')','')")
            ' vbCrLf is spliced into the quoted literal, so the expression holds a real line break
            ' between Ziro and IBAN. With Ziro "A", IBAN null and ValutaString "V", the result is
            ' "A (V)".
            .Add("Generirano1", GetType(String), "Ziro + ISNULL('" + vbCrLf + "' + IBAN ,'')+ ISNULL(' (' + ValutaString + ')', '')")

            ' ISNULL(IBAN, Ziro) prefers the IBAN and falls back to Ziro when the IBAN is missing.
            ' With IBAN null, Ziro "A" and ValutaString "V", the result is "A (V)".
            .Add("Generirano2", GetType(String), "ISNULL(IBAN ,Ziro) + ISNULL(' (' + ValutaString + ')', '')")


        End With

        '--------------------------------------------------------
        _TablaPorezi = New DataTable("Porezi")

        With _TablaPorezi.Columns

            .Add("ID", GetType(Integer))
            .Item("ID").AllowDBNull = False
            .Item("ID").AutoIncrement = True
            .Item("ID").AutoIncrementStep = 1

            .Add("Naziv", GetType(String))
            .Item("Naziv").AllowDBNull = False
            .Item("Naziv").Unique = True

            .Add("Stopa", GetType(Decimal))
            .Item("Stopa").AllowDBNull = False

            '--------DODATKA ZA NOVI IZNOS------------------
            .Add("Stopa1", GetType(Decimal))
            ' Stopa1 is required but defaults to 0, so rows with a single rate pass the NOT NULL
            ' check, and StopaUkupno equals Stopa.
            .Item("Stopa1").AllowDBNull = False
            .Item("Stopa1").DefaultValue = 0

            .Add("Osnovni", GetType(Integer))

            .Add("Vrsta", GetType(Integer))

            .Add("XMLOznaka", GetType(String))
            .Add("XMLReason", GetType(String))

            ' StopaUkupno is the sum of the two rates. For example, Stopa 13 and Stopa1 5 give 18,
            ' and Stopa 25 with the default Stopa1 of 0 gives 25.
            .Add("StopaUkupno", GetType(Decimal), "Stopa + Stopa1")


        End With
        '--------------------------------------------------------


        _TablaArtikli = New DataTable("Artikli")
        With _TablaArtikli.Columns

            .Add("ID", GetType(Integer))
            ' Artikli mixes index and name lookups. The indexes depend on this exact Add order: ID
            ' 0, Sifra 1, Naziv 2, Dodatno 3, IDMjera 4, IDGrupa 5, IDPorez 6.
            .Item(0).AllowDBNull = False
            .Item(0).AutoIncrement = True
            .Item(0).AutoIncrementStep = 1

            .Add("Sifra", GetType(String))
            .Item(1).AllowDBNull = False
            ' Sifra is the item's unique code. The check ignores letter case, because this table
            ' keeps CaseSensitive false.
            .Item(1).Unique = True

            .Add("Naziv", GetType(String))
            .Item(2).AllowDBNull = False


            .Add("Dodatno", GetType(String))

            .Add("IDMjera", GetType(Integer))
            ' Index 4 is IDMjera only because Dodatno was added at index 3. Adding a column
            ' anywhere above this line would shift these NOT NULL settings onto other columns.
            .Item(4).AllowDBNull = False

            .Add("IDGrupa", GetType(Integer))
            .Item(5).AllowDBNull = False

            .Add("IDPorez", GetType(Integer))
            .Item(6).AllowDBNull = False

            .Add("NabCijena", GetType(Decimal))
            ' NabCijena, Kolicina and Cijena are required with a default of 0. That keeps
            ' NabavniIznos and ProdajniIznos from becoming DBNull on new rows.
            .Item("NabCijena").AllowDBNull = False      'postavljeno i NOT NULL
            .Item("NabCijena").DefaultValue = 0

            .Add("Kolicina", GetType(Decimal))
            .Item("Kolicina").AllowDBNull = False
            .Item("Kolicina").DefaultValue = 0

            .Add("Cijena", GetType(Decimal))
            .Item("Cijena").AllowDBNull = False
            .Item("Cijena").DefaultValue = 0

            .Add("NabCijenaAVG", GetType(Decimal))
            ' The two average prices have no default and may be DBNull. The Prosjecni amounts
            ' below are then DBNull too.
            .Add("ProdCijenaAVG", GetType(Decimal))

            .Add("IDSkladiste", GetType(Integer))
            ' IDSkladiste is required with no default, so every item must name a warehouse ID
            ' before the row is added.
            .Item("IDSkladiste").AllowDBNull = False
            .Add("Aktivan", GetType(Integer))
            .Item("Aktivan").DefaultValue = 1

            .Add("PocetnoStanje", GetType(Decimal))
            .Add("PocetnaNabavna", GetType(Decimal))

            .Add("IDFond", GetType(Integer))
            .Add("Kataloski", GetType(String))
            .Add("MaloprodajnaCijena", GetType(Decimal))
            .Add("IDDobavljac", GetType(Integer))
            .Add("KPD2025", GetType(String))
            .Add("Slika", GetType(String))

            .Add("SlikaTMB", GetType(Image))

            'computed kolone
            .Add("NabavniIznos", GetType(Decimal), "NabCijena * Kolicina")
            .Add("ProdajniIznos", GetType(Decimal), "Cijena * Kolicina")
            .Add("ProsjecniNabavniIznos", GetType(Decimal), "NabCijenaAVG * Kolicina")
            .Add("ProsjecniProdajniIznos", GetType(Decimal), "ProdCijenaAVG * Kolicina")

        End With

        '------------------------------ Tablica usluga ------------------------------
        _TablaUsluge = New DataTable("Usluge")

        ' Usluge has the same shape as Artikli, minus stock and purchase fields. Its settings use
        ' column names, so the column order here can change safely.
        With _TablaUsluge.Columns

            .Add("ID", GetType(Integer))
            .Item("ID").AllowDBNull = False
            .Item("ID").AutoIncrement = True
            .Item("ID").AutoIncrementStep = 1

            .Add("Sifra", GetType(String))
            .Item("Sifra").AllowDBNull = False
            .Item("Sifra").Unique = True

            .Add("Naziv", GetType(String))
            .Item("Naziv").AllowDBNull = False

            .Add("IDMjera", GetType(Integer))
            .Item("IDMjera").AllowDBNull = False

            .Add("IDGrupa", GetType(Integer))
            .Item("IDGrupa").AllowDBNull = False

            .Add("IDPorez", GetType(Integer))
            .Item("IDPorez").AllowDBNull = False

            .Add("Cijena", GetType(Decimal))
            ' Cijena is required without a default. Unlike Artikli, a new service row must set
            ' Cijena explicitly, or adding it throws a NoNullAllowedException.
            .Item("Cijena").AllowDBNull = False

            .Add("Dodatno", GetType(String))

            .Add("IDFond", GetType(Integer))

            .Add("Kataloski", GetType(String))
            .Add("MaloprodajnaCijena", GetType(Decimal))
            .Add("Aktivan", GetType(Integer))
            .Add("KPD2025", GetType(String))
            .Add("Slika", GetType(String))

            .Add("SlikaTMB", GetType(Image))

            ' The Aktivan default is set after the other columns, which works because the column
            ' was added above.
            .Item("Aktivan").DefaultValue = 1

        End With

        '------------------------------ Tablica partnera --------------------
        _TablaPartneri = New DataTable("Partneri")
        With _TablaPartneri.Columns

            .Add("ID", GetType(Integer))
            .Item("ID").AllowDBNull = False
            .Item("ID").AutoIncrement = True
            .Item("ID").AutoIncrementStep = 1

            .Add("Naziv", GetType(String))
            .Item("Naziv").AllowDBNull = False

            .Add("Adresa", GetType(String))
            .Add("Mjesto", GetType(String))
            .Add("Posta", GetType(String))
            .Add("Kontakt", GetType(String))
            .Add("Telefon", GetType(String))
            .Add("Telefon1", GetType(String))
            .Add("Mail", GetType(String))
            .Add("Ziro", GetType(String))
            .Add("MB", GetType(String))

            .Add("Rabat", GetType(Decimal))
            ' Rabat is required with a default of 0, so partners without a discount still pass the
            ' NOT NULL check.
            .Item("Rabat").AllowDBNull = False
            .Item("Rabat").DefaultValue = 0

            .Add("OIB", GetType(String))
            .Add("Dodatno", GetType(String))
            .Add("WebAdresa", GetType(String))
            .Add("Duguje", GetType(Decimal))
            .Add("Potrazuje", GetType(Decimal))
            .Add("Drzava", GetType(String))
            .Add("IDGrupa", GetType(Integer))
            .Add("SWIFT", GetType(String))
            .Add("IBAN", GetType(String))
            .Add("Odgoda", GetType(Integer))
            .Add("PorezniBroj", GetType(String))
            .Add("Aktivan", GetType(Integer))
            .Item("Aktivan").DefaultValue = 1
            .Add("Slika", GetType(String))

            ' Duguje and Potrazuje become required with a default of 0 only here, after being
            ' added. Either way they end up non-null on new rows.
            .Item("Duguje").AllowDBNull = False
            .Item("Duguje").DefaultValue = 0
            .Item("Potrazuje").AllowDBNull = False
            .Item("Potrazuje").DefaultValue = 0
            .Item("Odgoda").DefaultValue = 0

            .Add("SlikaTMB", GetType(Image))

            'GDRP, GLN, ERACUN, SIFRA FINA i IsCompany
            .Add("GDRP", GetType(Integer))
            .Add("GDRPDatum", GetType(Date))
            .Add("GDRPVrijedi", GetType(Date))

            .Add("GLN", GetType(String))
            .Add("EracunMail", GetType(String))
            .Add("SifraFina", GetType(String))
            .Add("IsCompany", GetType(Integer))


            ' Posta plus a space is dropped when Posta is null, but a null Mjesto makes the whole
            ' result DBNull. With Posta "P" and Mjesto "M", the result is "P M".
            .Add("Sjediste", GetType(String), "ISNULL(Posta + ' ','') + Mjesto")
            ' This expression builds on the computed Sjediste. With Naziv "N", Adresa "A" and
            ' Sjediste "P M", the result is "N, A, P M". Any null part drops out together with its
            ' comma.
            .Add("NazivAdresaSjediste", GetType(String), "Naziv + ISNULL(', ' + Adresa,'') + ISNULL(', ' + Sjediste,'')")
            .Add("PopisPartnera", GetType(String),
                 "ISNULL(Adresa,'') + ISNULL(', ' + Sjediste,'')")
            ' GDRPBool is a plain column, not an expression. It does not follow GDRP, and it stays
            ' False unless code sets it.
            .Add("GDRPBool", GetType(Boolean))
            .Item("GDRPBool").DefaultValue = False

        End With

        '------------------------------------TABLICA NORMATIVI GRUPE, Prvo grupe normativa, pa normativi za definiranu grupu 
        _TablicaNormativiGrupe = New DataTable("Normativi")

        ' This table is named "Normativi" and holds the group headers. Sifra is unique and
        ' required, and ID is generated from 0 upward.
        With _TablicaNormativiGrupe.Columns
            .Add("ID", GetType(Integer))
            .Item("ID").AllowDBNull = False
            .Item("ID").AutoIncrement = True
            .Item("ID").AutoIncrementStep = 1

            .Add("Sifra", GetType(String))
            .Item("Sifra").AllowDBNull = False
            .Item("Sifra").Unique = True

            .Add("Naziv", GetType(String))
            .Item("Naziv").AllowDBNull = False

        End With


        '------------------------------------TABLICA NORMATIVI GRUPE ARTIKLI------------------------------


        _TablicaNormativiGrupeArtikli = New DataTable("TablicaNormativiArtikli")

        With _TablicaNormativiGrupeArtikli.Columns
            .Add("ID", GetType(Integer))
            .Item("ID").AllowDBNull = False
            .Item("ID").AutoIncrement = True
            .Item("ID").AutoIncrementStep = 1

            .Add("IDArtikal", GetType(Integer))         'ID normativa grupe 
            ' IDArtikal is required, so every line must be attached to a header ID. Nothing here
            ' checks that the header exists.
            .Item("IDArtikal").AllowDBNull = False

            .Add("Artikal", GetType(Integer))           'Id artikla, tj id koji se nalazi u normativu
            .Add("Sifra", GetType(String))
            .Item("Sifra").AllowDBNull = False

            .Add("Naziv", GetType(String))
            .Item("Naziv").AllowDBNull = False

            .Add("Kolicina", GetType(Decimal))
            .Item("Kolicina").AllowDBNull = False
            ' The quantity defaults to 1, so a line added without a quantity counts a single unit.
            .Item("Kolicina").DefaultValue = 1

            .Add("Cijena", GetType(Decimal))  'PROIZVODNA CIJENA
            .Item("Cijena").AllowDBNull = False

            .Add("Rabat", GetType(Decimal))
            .Item("Rabat").AllowDBNull = False
            .Item("Rabat").DefaultValue = 0

            .Add("RabatIznos", GetType(Decimal))
            .Item("RabatIznos").DefaultValue = 0

            ' Only RabatIznos is subtracted; the Rabat column does not enter the formula. For
            ' example, Kolicina 3, Cijena 10 and RabatIznos 5 give 25. RabatIznos defaults to 0
            ' but may be set to DBNull, which makes Iznos DBNull.
            .Add("Iznos", GetType(Decimal), "(Kolicina * Cijena) - RabatIznos")

            .Add("rbr", GetType(Integer))
            ' rbr is a second auto-increment column, running from 0 in steps of 1 alongside ID,
            ' which gives each new line its next sequence number.
            .Item("rbr").AutoIncrement = True

        End With


        ' NormativiPravi mirrors Artikli's catalogue fields without stock, with Sifra unique under
        ' case-insensitive comparison.
        _TablicaNormativiPravi = New DataTable("NormativiPravi")
        With _TablicaNormativiPravi.Columns
            .Add("ID", GetType(Integer))
            .Item("ID").AllowDBNull = False
            .Item("ID").AutoIncrement = True
            .Item("ID").AutoIncrementStep = 1

            .Add("Sifra", GetType(String))
            .Item("Sifra").AllowDBNull = False
            .Item("Sifra").Unique = True

            .Add("Naziv", GetType(String))
            .Item("Naziv").AllowDBNull = False

            .Add("IDMjera", GetType(Integer))
            .Item("IDMjera").AllowDBNull = False

            .Add("IDPorez", GetType(Integer))
            .Item("IDPorez").AllowDBNull = False

            .Add("Cijena", GetType(Decimal))  'PROIZVODNA CIJENA
            .Item("Cijena").AllowDBNull = False

            .Add("IDFond", GetType(Integer))
            .Add("MaloprodajnaCijena", GetType(Decimal))
            .Add("KPD2025", GetType(String))
            .Add("Slika", GetType(String))
            .Add("SlikaTMB", GetType(Image))

        End With

        ' These are the component lines for NormativiPravi. The structure matches
        ' TablicaNormativiArtikli, but without discount columns, and with separate purchase and
        ' sale amounts.
        _TablicaNormativiPraviArtikli = New DataTable("TablicaNormativiArtikliPravi")

        With _TablicaNormativiPraviArtikli.Columns
            .Add("ID", GetType(Integer))
            .Item("ID").AllowDBNull = False
            .Item("ID").AutoIncrement = True
            .Item("ID").AutoIncrementStep = 1

            .Add("IDArtikal", GetType(Integer))
            .Item("IDArtikal").AllowDBNull = False

            .Add("Artikal", GetType(Integer))
            .Add("Sifra", GetType(String))
            .Item("Sifra").AllowDBNull = False

            .Add("Naziv", GetType(String))
            .Item("Naziv").AllowDBNull = False

            .Add("Kolicina", GetType(Decimal))
            .Item("Kolicina").AllowDBNull = False
            .Item("Kolicina").DefaultValue = 1

            .Add("rbr", GetType(Integer))
            .Item("rbr").AutoIncrement = True

            .Add("Cijena", GetType(Decimal))  'PROIZVODNA CIJENA

            .Add("NabCijena", GetType(Decimal))  'VAŽNO SAMO ZA ARTIKLE

            ' NabCijena has no default, so Nabava stays DBNull until a purchase price is set. For
            ' example, Kolicina 2 and NabCijena 4.5 give 9.
            .Add("Nabava", GetType(Decimal), "Kolicina * NabCijena")
            .Add("Prodaja", GetType(Decimal), "Cijena * Kolicina")

            .Item("Nabava").DefaultValue = 0
            .Item("Prodaja").DefaultValue = 0


        End With

        '--------------------------------- Tablica nacin placanja --------------------------------------------------
        _TablicaNacinPlacanja = New DataTable("TablicaNacinPlacanja")

        With _TablicaNacinPlacanja.Columns
            .Add("ID", GetType(Integer))
            .Item("ID").AllowDBNull = False
            .Item("ID").AutoIncrement = True
            .Item("ID").AutoIncrementStep = 1

            .Add("Naziv", GetType(String))
            .Item("Naziv").AllowDBNull = False

            .Add("Oznaka", GetType(String))
            ' MaxLength 1 means assigning a longer string raises an ArgumentException, so Oznaka
            ' holds at most one character.
            .Item("Oznaka").MaxLength = 1

            .Add("Osnovni", GetType(Integer))
            .Item("Osnovni").DefaultValue = 0

        End With
        '-------------------------------- Tablica Valute ---------------------------------------------------

        _TablicaValute = New DataTable("Valute")

        ' Valute adds all columns first and then applies NOT NULL, length and unique rules by
        ' name. ID is unique but not generated, so callers must supply distinct IDs.
        With _TablicaValute.Columns

            .Add("ID", GetType(Integer))
            .Add("Sifra", GetType(String))
            .Add("Naziv", GetType(String))
            .Add("Oznaka", GetType(String))
            .Add("Osnovna", GetType(Byte))
            .Add("Stara", GetType(Byte))
            .Add("NazivIspis", GetType(String))
            .Add("PodNazivIspis", GetType(String))
            .Add("NazivIspisMnozina", GetType(String))
            .Add("PodNazivIspisMnozina", GetType(String))
            .Add("JeManjaOdOsnovne", GetType(Integer))

            .Item("Osnovna").AllowDBNull = False
            .Item("Osnovna").DefaultValue = 0
            .Item("JeManjaOdOsnovne").AllowDBNull = False
            .Item("JeManjaOdOsnovne").DefaultValue = 0

            .Item("Sifra").AllowDBNull = False
            .Item("Naziv").AllowDBNull = False
            .Item("Oznaka").AllowDBNull = False

            .Item("Sifra").MaxLength = 5
            .Item("Sifra").Unique = True
            .Item("Naziv").MaxLength = 50
            .Item("Oznaka").MaxLength = 5

            .Item("ID").Unique = True

            ' Naziv, Sifra and Oznaka are all required, so these expressions are never DBNull.
            ' With Naziv "N", Sifra "S" and Oznaka "O", Generirano gives "N (S  O)" with two
            ' spaces, and Generirano1 gives "N (O)".
            .Add("Generirano", GetType(String), "Naziv + ' (' + Sifra + '  ' + Oznaka + ')'")
            .Add("Generirano1", GetType(String), "Naziv + ' (' + Oznaka + ')'")

        End With

        '------------------------------------------- Tablica proizvodi --------------------------------------------------

        _TablicaGotoviProizvodi = New DataTable("TablaProizvodi")

        With _TablicaGotoviProizvodi.Columns
            ' The key column is named "Id" here. DataColumnCollection lookups ignore case when
            ' only one column matches, so "ID" still finds it.
            .Add("Id", GetType(Integer))
            .Add("Sifra", GetType(String))
            .Add("Naziv", GetType(String))
            .Add("Kolicina", GetType(Decimal))
            .Add("Aktivan", GetType(Integer))
            .Add("IDMjera", GetType(Integer))
            .Add("IDPorez", GetType(Integer))
            .Add("Dodatno", GetType(String))

            ' The loop adds six text columns named Dodatni1 through Dodatni6, in that order.
            For i As Integer = 1 To 6
                .Add("Dodatni" + i.ToString, GetType(String))
            Next

        End With

        '--------------------------------- Tablica Sifra namjene placanja --------------------------------------------------


        _TablicaSifraNamjenePlacanje = New DataTable("SifraPlacanje")


        ' This lookup table has no constraints, so a duplicate Sifra would be accepted without
        ' error.
        With _TablicaSifraNamjenePlacanje.Columns
            .Add("Sifra", GetType(String))
            .Add("Naziv", GetType(String))
        End With

        ' Rows.Add takes values in column order, Sifra first and Naziv second. The rows stay in
        ' the order they are added below.
        _TablicaSifraNamjenePlacanje.Rows.Add("AGRT", "Poljoprivredni transfer")
        _TablicaSifraNamjenePlacanje.Rows.Add("BEXP", "Poslovni troškovi")
        _TablicaSifraNamjenePlacanje.Rows.Add("COMC", "Komercijalno plaćanje")
        _TablicaSifraNamjenePlacanje.Rows.Add("CPYR", "Autorsko pravo")
        _TablicaSifraNamjenePlacanje.Rows.Add("GDDS", "Kupoprodaja roba")
        _TablicaSifraNamjenePlacanje.Rows.Add("GDSV", "Kupoprodaja roba i usluga")
        _TablicaSifraNamjenePlacanje.Rows.Add("LICF", "Naknada za licencu")
        _TablicaSifraNamjenePlacanje.Rows.Add("ROYA", "Tantijemi / Prihodi od autorskog prava")
        _TablicaSifraNamjenePlacanje.Rows.Add("SCVE", "Kupoprodaja usluga")
        _TablicaSifraNamjenePlacanje.Rows.Add("SUPP", "Plaćanje dobavljaču")
        _TablicaSifraNamjenePlacanje.Rows.Add("TRAD", "Trgovačke usluge")
        _TablicaSifraNamjenePlacanje.Rows.Add("CHAR", "Plaćanje u dobrotvorne svrhe")
        _TablicaSifraNamjenePlacanje.Rows.Add("CLPR", "Otplata glavnice kredita za automobil")
        _TablicaSifraNamjenePlacanje.Rows.Add("GOVI", "Državno osiguranje")
        _TablicaSifraNamjenePlacanje.Rows.Add("HLRP", "Otplata stambenog kredita")
        _TablicaSifraNamjenePlacanje.Rows.Add("INPC", "Premija osiguranja za vozilo")
        _TablicaSifraNamjenePlacanje.Rows.Add("INSU", "Premija osiguranja")
        _TablicaSifraNamjenePlacanje.Rows.Add("INTE", "Kamata")
        _TablicaSifraNamjenePlacanje.Rows.Add("LBRI", "Osiguranje od ozljede na radu")
        _TablicaSifraNamjenePlacanje.Rows.Add("LIFI", "Životno osiguranje")
        _TablicaSifraNamjenePlacanje.Rows.Add("LOAR", "Otplata zajma")
        _TablicaSifraNamjenePlacanje.Rows.Add("PPTI", "Osiguranje imovine")
        _TablicaSifraNamjenePlacanje.Rows.Add("RINP", "Obročno plaćanje")
        _TablicaSifraNamjenePlacanje.Rows.Add("TRFD", "Zaklada")
        _TablicaSifraNamjenePlacanje.Rows.Add("ADVA", "Predujam")
        _TablicaSifraNamjenePlacanje.Rows.Add("CBFF", "Kapitalna štednja")
        _TablicaSifraNamjenePlacanje.Rows.Add("CDBL", "Plaćanje troškova učinjenih kreditnom karticom")
        _TablicaSifraNamjenePlacanje.Rows.Add("CFEE", "Naknada za opoziv/storno")
        _TablicaSifraNamjenePlacanje.Rows.Add("COST", "Troškovi")
        _TablicaSifraNamjenePlacanje.Rows.Add("GOVT", "Plaćanje državi/države")
        _TablicaSifraNamjenePlacanje.Rows.Add("IHRP", "Plaćanje rate pri kupnji na otplatu")
        _TablicaSifraNamjenePlacanje.Rows.Add("INSM", "Rata")
        _TablicaSifraNamjenePlacanje.Rows.Add("MSVC", "Višenamjenske usluge")
        _TablicaSifraNamjenePlacanje.Rows.Add("NOWS", "Nenavedeno")
        _TablicaSifraNamjenePlacanje.Rows.Add("OTHR", "Ostalo")
        _TablicaSifraNamjenePlacanje.Rows.Add("RCPT", "Plaćanje potvrde")
        _TablicaSifraNamjenePlacanje.Rows.Add("REFU", "Povrat")
        _TablicaSifraNamjenePlacanje.Rows.Add("RENT", "Najam")
        _TablicaSifraNamjenePlacanje.Rows.Add("STDY", "Studiranje")
        _TablicaSifraNamjenePlacanje.Rows.Add("ANNI", "Anuitet")
        _TablicaSifraNamjenePlacanje.Rows.Add("CMDT", "Plaćanje roba")
        _TablicaSifraNamjenePlacanje.Rows.Add("DERI", "Derivativi (izvedenice)")
        _TablicaSifraNamjenePlacanje.Rows.Add("DIVD", "Dividenda")
        _TablicaSifraNamjenePlacanje.Rows.Add("FREX", "Kupoprodaja deviza")
        _TablicaSifraNamjenePlacanje.Rows.Add("HEDG", "Hedging")
        _TablicaSifraNamjenePlacanje.Rows.Add("PRME", "Plemeniti metali")
        _TablicaSifraNamjenePlacanje.Rows.Add("SAVG", "Štednja")
        _TablicaSifraNamjenePlacanje.Rows.Add("SECU", "Vrijednosni papiri")
        _TablicaSifraNamjenePlacanje.Rows.Add("ANTS", "Usluge anestezije")
        _TablicaSifraNamjenePlacanje.Rows.Add("CVCF", "Usluge skrbi za rekonvalescente")
        _TablicaSifraNamjenePlacanje.Rows.Add("DMEQ", "Medicinska oprema")
        _TablicaSifraNamjenePlacanje.Rows.Add("DNTS", "Zubarske usluge")
        _TablicaSifraNamjenePlacanje.Rows.Add("HLTC", "Kućna njega bolesnika")
        _TablicaSifraNamjenePlacanje.Rows.Add("HLTI", "Zdravstveno osiguranje")
        _TablicaSifraNamjenePlacanje.Rows.Add("HSPC", "Bolnička njega")
        _TablicaSifraNamjenePlacanje.Rows.Add("ICRF", "Ustanova socijalne skrbi")
        _TablicaSifraNamjenePlacanje.Rows.Add("LTCF", "Ustanova dugoročne zdravstvene skrbi")
        _TablicaSifraNamjenePlacanje.Rows.Add("MDCS", "Zdravstvene usluge")
        _TablicaSifraNamjenePlacanje.Rows.Add("VIEW", "Oftalmološke/okulističke usluge")
        _TablicaSifraNamjenePlacanje.Rows.Add("ALMY", "Plaćanje alimentacije")
        _TablicaSifraNamjenePlacanje.Rows.Add("BECH", "Dječji doplatak")
        _TablicaSifraNamjenePlacanje.Rows.Add("BENE", "Naknada za nezaposlenost/invaliditet")
        _TablicaSifraNamjenePlacanje.Rows.Add("BONU", "Novčana nagrada (bonus)")
        _TablicaSifraNamjenePlacanje.Rows.Add("COMM", "Provizija")
        _TablicaSifraNamjenePlacanje.Rows.Add("CASH", "Upravljanje sredstvima izvan banke")
        _TablicaSifraNamjenePlacanje.Rows.Add("DEPT", "Depozit")
        _TablicaSifraNamjenePlacanje.Rows.Add("LIMA", "Upravljanje likvidnošću")
        _TablicaSifraNamjenePlacanje.Rows.Add("INTC", "Plaćanje unutar Grupe")
        _TablicaSifraNamjenePlacanje.Rows.Add("SUBS", "Pretplata")
        _TablicaSifraNamjenePlacanje.Rows.Add("ACCT", "Upravljanje sredstvima unutar banke")
        _TablicaSifraNamjenePlacanje.Rows.Add("PAYR", "Platni spisak")
        _TablicaSifraNamjenePlacanje.Rows.Add("PENS", "Mirovine")
        _TablicaSifraNamjenePlacanje.Rows.Add("PRCP", "Plaćanje troškova")
        _TablicaSifraNamjenePlacanje.Rows.Add("SALA", "Plaće")
        _TablicaSifraNamjenePlacanje.Rows.Add("SSBE", "Socijalna pomoć")
        _TablicaSifraNamjenePlacanje.Rows.Add("ESTX", "Porez na nasljedstvo")
        _TablicaSifraNamjenePlacanje.Rows.Add("HSTX", "Porez na stambeni prostor")
        _TablicaSifraNamjenePlacanje.Rows.Add("INTX", "Porez na dohodak")
        _TablicaSifraNamjenePlacanje.Rows.Add("NITX", "Porez na neto dohodak")
        _TablicaSifraNamjenePlacanje.Rows.Add("TAXS", "Plaćanje poreza")
        _TablicaSifraNamjenePlacanje.Rows.Add("VATX", "Plaćanje poreza na dodanu vrijednost")
        _TablicaSifraNamjenePlacanje.Rows.Add("WHLD", "Porez po odbitku")
        _TablicaSifraNamjenePlacanje.Rows.Add("AIRB", "Zračni prijevoz")
        _TablicaSifraNamjenePlacanje.Rows.Add("BUSB", "Autobusni prijevoz")
        _TablicaSifraNamjenePlacanje.Rows.Add("FERB", "Trajektni prijevoz")
        _TablicaSifraNamjenePlacanje.Rows.Add("RLWY", "Željeznički prijevoz")
        _TablicaSifraNamjenePlacanje.Rows.Add("CBTV", "Račun za kabelsku TV")
        _TablicaSifraNamjenePlacanje.Rows.Add("ELEC", "Račun za električnu energiju")
        _TablicaSifraNamjenePlacanje.Rows.Add("ENRG", "Energija")
        _TablicaSifraNamjenePlacanje.Rows.Add("GASB", "Račun za plin")
        _TablicaSifraNamjenePlacanje.Rows.Add("NWCH", "Troškovi za mrežu")
        _TablicaSifraNamjenePlacanje.Rows.Add("NWCM", "Mrežna komunikacija")
        _TablicaSifraNamjenePlacanje.Rows.Add("OTLC", "Račun za ostale telekomunikacijske usluge")
        _TablicaSifraNamjenePlacanje.Rows.Add("PHON", "Račun za telefon")
        _TablicaSifraNamjenePlacanje.Rows.Add("WTER", "Račun za vodu")


        '--------------------------------- Tablica VBDI --------------------------------------------------


        _TablaBankeVBDI = New DataTable("TablaBankeVBDI")


        ' These are plain string columns with no key. Each row below lists Naziv, VBDI and SWIFT
        ' in that order.
        With _TablaBankeVBDI.Columns
            .Add("Naziv", GetType(String))
            .Add("VBDI", GetType(String))
            .Add("SWIFT", GetType(String))
        End With

        ' VBDI and SWIFT are kept as text exactly as written, including the spaces inside each
        ' SWIFT value. Comparing them with other forms needs matching spacing.
        _TablaBankeVBDI.Rows.Add("ADDIKO BANK d.d.", "2500009", "HAAB HR 22")
        _TablaBankeVBDI.Rows.Add("AGRAM BANKA d.d.", "2481000", "KREZ HR 2X")
        _TablaBankeVBDI.Rows.Add("BANKA KOVANICA d.d.", "4133006", "SKOV HR 22")
        _TablaBankeVBDI.Rows.Add("BKS BANK AG", "2488001", "BFKK HR 22")
        _TablaBankeVBDI.Rows.Add("CROATIA BANKA d.d.", "2485003", "CROA HR 2X")
        _TablaBankeVBDI.Rows.Add("ERSTE & STEIERMÄRKISCHE BANK d.d.", "2402006", "ESBC HR 22")
        _TablaBankeVBDI.Rows.Add("HRVATSKA BANKA ZA OBNOVU I RAZVITAK", "2493003", "HKBO HR 2X")
        _TablaBankeVBDI.Rows.Add("HRVATSKA NARODNA BANKA", "1001005", "NBHR HR 2X")
        _TablaBankeVBDI.Rows.Add("HRVATSKA POŠTANSKA BANKA d.d.", "2390001", "HPBZ HR 2X")
        _TablaBankeVBDI.Rows.Add("IMEX BANKA d.d.", "2492008", "IMXX HR 22")
        _TablaBankeVBDI.Rows.Add("ISTARSKA KREDITNA BANKA UMAG d.d.", "2380006", "ISKB HR 2X")
        _TablaBankeVBDI.Rows.Add("J&T banka d.d.", "2489004", "VBVZ HR 22")
        _TablaBankeVBDI.Rows.Add("KARLOVAČKA BANKA d.d.", "2400008", "KALC HR 2X")
        _TablaBankeVBDI.Rows.Add("KENTBANK d.d.", "4124003", "KENB HR 22")
        _TablaBankeVBDI.Rows.Add("OTP BANKA d.d.", "2407000", "OTPV HR 2X")
        _TablaBankeVBDI.Rows.Add("PARTNER BANKA d.d.", "2408002", "PAZG HR 2X")
        _TablaBankeVBDI.Rows.Add("PODRAVSKA BANKA d.d.", "2386002", "PDKC HR 2X")
        _TablaBankeVBDI.Rows.Add("PRIVREDNA BANKA ZAGREB d.d.", "2340009", "PBZG HR 2X")
        _TablaBankeVBDI.Rows.Add("RAIFFEISENBANK AUSTRIA d.d.", "2484008", "RZBH HR 2X")
        _TablaBankeVBDI.Rows.Add("SAMOBORSKA BANKA d.d.", "2403009", "SMBR HR 22")
        _TablaBankeVBDI.Rows.Add("NOVA HRVATSKA BANKA d.d.", "2503007", "VBCR HR 22")
        _TablaBankeVBDI.Rows.Add("SLATINSKA BANKA d.d.", "2412009", "SBSL HR 2X")
        _TablaBankeVBDI.Rows.Add("ZAGREBAČKA BANKA d.d.", "2360000", "ZABA HR 2X")

        '--------------------------------- Tablica vrsta partnera --------------------------------------------------

        _TablicaVrstaPartnera = New DataTable("VrstaPartnera")


        ' ID has the default AllowDBNull of true, which lets the first row carry DBNull as its ID.
        With _TablicaVrstaPartnera.Columns
            .Add("ID", GetType(Integer))
            .Add("Naziv", GetType(String))
        End With

        ' The "---" row maps to a DBNull ID, so choosing it yields no value. The other three rows
        ' map to 1, 0 and -1.
        _TablicaVrstaPartnera.Rows.Add(DBNull.Value, "---")
        _TablicaVrstaPartnera.Rows.Add(1, "Pravna osoba")
        _TablicaVrstaPartnera.Rows.Add(0, "Fizička osoba")
        _TablicaVrstaPartnera.Rows.Add(-1, "Inozemstvo")

        '-----------------------------------------------------------------------------------------------------------

    End Function

#End Region


End Class
