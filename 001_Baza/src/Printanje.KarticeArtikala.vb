' Builds the empty column layouts of three in-memory DataTables stored in class fields (mTablica,
' mTablicaArtikli, mTablicaArtikli1) for item card reports; no rows are filled here.
Partial Public Class Printanje
    Implements IDisposable

    Private Function InicijalizirajIzvjestajiKarticeArtikala() As Byte

        'Izvjestaji kartice artikala
        mTablica = New DataTable("Artikli")
        With mTablica.Columns
            .Clear()
            .Add("ID", GetType(Integer))
            .Add("Sifra", GetType(String))
            .Add("Naziv", GetType(String))
            .Add("Mjera", GetType(String))
            .Add("Pocetno", GetType(Decimal))
            .Add("Saldo", GetType(Decimal))
            .Add("ImaZapise", GetType(Integer))
            ' A new row gets ImaZapise 0 unless it is set explicitly.
            .Item("ImaZapise").DefaultValue = 0
        End With

        mTablicaArtikli = New DataTable("Zapisi")
        With mTablicaArtikli.Columns
            .Clear()

            .Add("IDArtikal", GetType(Integer))
            .Add("Datum", GetType(Date))
            .Add("Naziv", GetType(String))
            .Add("Cijena", GetType(Decimal))
            .Add("Kolicina", GetType(Decimal))
            .Add("Vrsta", GetType(Integer))
            .Add("PravaNabCijena", GetType(Decimal))
            .Add("IDDokument", GetType(Integer))
            .Add("VrstaDokument", GetType(Integer))

            .Add("rbr", GetType(Integer))
            ' rbr numbers rows automatically with the DataTable default seed and step, so the
            ' first rows get 0, 1, 2; nulls are rejected.
            .Item("rbr").AutoIncrement = True
            .Item("rbr").AllowDBNull = False

            ' Iznos is an expression column computed on read and cannot be assigned, e.g. Kolicina
            ' 2.5 times Cijena 4 gives 10.
            .Add("Iznos", GetType(Decimal), "Kolicina * Cijena")
        End With

        mTablicaArtikli1 = New DataTable("Artikli1")
        With mTablicaArtikli1.Columns
            .Add("IDArtikal", GetType(Integer))
            .Add("Datum", GetType(Date))
            .Add("NabCijena", GetType(Decimal))
            .Add("Kolicina", GetType(Decimal))
            .Add("Utroseno", GetType(Decimal))
            .Add("Vrsta", GetType(Integer))
            ' Raspolozivo is derived on read, e.g. Kolicina 10 and Utroseno 3 give 7.
            .Add("Raspolozivo", GetType(Decimal), "Kolicina - Utroseno")

            ' Non-null zero defaults on Kolicina and Utroseno keep Raspolozivo from turning null
            ' when a row leaves either unset.
            .Item("Kolicina").AllowDBNull = False
            .Item("Kolicina").DefaultValue = 0

            .Item("Utroseno").AllowDBNull = False
            .Item("Utroseno").DefaultValue = 0
        End With

    End Function

End Class
