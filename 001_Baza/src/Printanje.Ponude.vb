' Prepares the data for printing one or more documents. Ponude copies its print options into
' fields that the class shares, then builds three empty DataTables: one for document headers, one
' for item lines and one for tax totals. It then calls PopuniPonude, which runs only after both
' the options and the tables are in place. The order matters because the fill step reads those
' fields and writes into those tables.
Imports Baza.Uvid

Partial Public Class Printanje
    Implements IDisposable

    ''' <summary>
    ''' Each argument goes into a class field rather than being passed along, so later steps read
    ''' the options from shared state. The array is stored by reference, and Sustav defaults to 0.
    ''' </summary>
    Public Function Ponude(IspisOsnovnaValuta As Boolean, IspisOsnovniJezik As Boolean, indexi() As Integer, Optional Sustav As Integer = 0, Optional JeExcel As Boolean = False, Optional ByVal m_je_fisklaizacija As Boolean = False) As Byte

        _Sustav = Sustav
        mIndexi = indexi
        _JeExcel = JeExcel

        _IspisUOsnovnojValuti = IspisOsnovnaValuta


        _IspisUOsnovnomJeziku = IspisOsnovniJezik
        _je_fiskalizacija = m_je_fisklaizacija

        ' Creating new table objects here throws away any tables left from an earlier call, so
        ' repeated calls never mix rows from different runs.
        InicijalizirajPonude()
        PopuniPonude()

    End Function


    Private Function InicijalizirajPonude() As Byte


        ' The header table has one column per printed field, and each column's type decides what
        ' values the fill step can store. Totals use Decimal, and flags such as Storno, Ino and
        ' ImaSlike use Integer.
        mTablica = New DataTable
        Dim kol As DataColumnCollection = mTablica.Columns

        kol.Clear()
        kol.Add("ID", GetType(Integer))
        kol.Add("Broj", GetType(Integer))
        kol.Add("Datum", GetType(Date))
        kol.Add("Partner", GetType(String))
        kol.Add("Adresa", GetType(String))
        kol.Add("Mjesto", GetType(String))
        kol.Add("Maticni", GetType(String))
        kol.Add("OIB", GetType(String))

        kol.Add("Iznos", GetType(Decimal))
        kol.Add("PDV", GetType(Decimal))

        kol.Add("Ukupno", GetType(Decimal))
        kol.Add("Odgoda", GetType(Integer))
        kol.Add("BrojDodatno", GetType(String))
        kol.Add("Komentar", GetType(String))
        kol.Add("Storno", GetType(Integer))
        kol.Add("Rabat", GetType(Decimal))
        kol.Add("IznosPlusRabat", GetType(Decimal))
        kol.Add("IspisJezik", GetType(Integer))

        kol.Add("IDValuta", GetType(Integer))
        kol.Add("TecajJedinica", GetType(Decimal))    'jedinica zapravo $ a tecaj ono sta je sad jedinica u tecaj1
        kol.Add("Tecaj", GetType(Decimal))
        kol.Add("IDPartner", GetType(Integer))
        kol.Add("Dodatno", GetType(String))
        kol.Add("DatumIsporuke", GetType(Date))
        kol.Add("Drzava", GetType(String))
        kol.Add("Izradio", GetType(String))
        kol.Add("Model", GetType(String))
        kol.Add("PozivBroj", GetType(String))
        kol.Add("Popust", GetType(Decimal))



        kol.Add("Prolazna", GetType(Integer))
        kol.Add("FiskalniBroj", GetType(String))
        kol.Add("JIR", GetType(String))
        kol.Add("ZK", GetType(String))

        kol.Add("IDOperater", GetType(Integer))
        kol.Add("OIBOperater", GetType(String))
        kol.Add("IDNacinPlacanja", GetType(Integer))
        kol.Add("PorezniBroj", GetType(String))

        kol.Add("Posta", GetType(String))
        kol.Add("Ino", GetType(Integer))
        kol.Add("ImaSlike", GetType(Integer))

        ' The item table follows the same pattern. Its IDFakture column sits alongside the
        ' document-level fields of each line.
        mTablicaArtikli = New DataTable
        With mTablicaArtikli.Columns
            .Clear()

            .Add("IDFakture", GetType(Integer))
            .Add("Sifra", GetType(String))

            .Add("Naziv", GetType(String))
            .Add("Mjera", GetType(String))
            .Add("Kolicina", GetType(Decimal))
            .Add("Cijena", GetType(Decimal))
            .Add("RabatPosto", GetType(Decimal))
            .Add("RabatIznos", GetType(Decimal))

            .Add("Popust", GetType(Decimal))
            .Add("PopustPosto", GetType(Decimal))
            .Add("RabCijena", GetType(Decimal))
            .Add("Iznos", GetType(Decimal))

            .Add("rbr", GetType(Integer))
            .Add("NabCijena", GetType(Decimal))
            .Add("artikal", GetType(Integer))

            .Add("IDArtikal", GetType(Integer))

            .Add("TBP", GetType(Integer))

            .Add("Dodatno", GetType(String))

            .Add("MaloprodajnaCijena", GetType(Decimal))


            ' This is an expression column, so the DataTable computes its value itself and it
            ' cannot be written. For example, RabatIznos 2.50 with Kolicina 4 gives 10.00. If
            ' either input is DBNull, the result is also DBNull.
            .Add("MaloprodajniRabatIznos", GetType(Decimal), "RabatIznos * Kolicina")


            .Add("Osnovica", GetType(Decimal))
            .Add("ID", GetType(Integer))
            .Add("Slika", GetType(String))

            .Add("PorezNaziv", GetType(String))
            .Add("PorezIznos", GetType(Decimal))

            ' Adds Dodatno1 to Dodatno8 as strings. The earlier plain Dodatno column is kept,
            ' because these names do not clash with it.
            For Brojac As Integer = 1 To 8
                .Add("Dodatno" & Brojac.ToString, GetType(String))
            Next

            ' Dodatno9 and Dodatno10 hold numbers, so they are typed Decimal instead of String.
            For Brojac As Integer = 9 To 10
                .Add("Dodatno" & Brojac.ToString, GetType(Decimal))
            Next

        End With

        ' Unlike the other two tables, this one gets a TableName, Porezi. Its rows hold a tax base
        ' (Osnovica) and a tax amount (Porez) for each IDPorez.
        mTablicaArtikli1 = New DataTable("Porezi")

        With mTablicaArtikli1.Columns
            .Add("IDFakture", GetType(Integer))
            .Add("IDPorez", GetType(Integer))
            .Add("Naziv", GetType(String))
            .Add("Osnovica", GetType(Decimal))
            .Add("Porez", GetType(Decimal))
        End With

    End Function


End Class
