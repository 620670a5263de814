' Fills the in-memory print tables for a set of quotations read through SQLite: one header row per
' ID in mIndexi goes into mTablica, and that quotation's item lines go into mTablicaArtikli. For
' each ID the header and partner data are read first. Foreign-currency header amounts are then
' converted by the quotation's rate, and one of many item queries is chosen by currency, print
' language, retail layout and whether the quotation uses pass-through lines. In the retail layout,
' line prices, discounts and bases are computed in code, and the item sums are written back onto
' the header. After all IDs, a second pass adds composite descriptions and pictures to the item
' rows, and PopuniKataloski runs last; one connection and one command with a single @ID parameter
' serve every query in turn.
Option Compare Text

Imports System.Data.SQLite

Partial Public Class Printanje
    Implements IDisposable

#Region "Metode"
    ''' <summary>
    ''' Nothing assigns the Byte result, so callers get 0 on every path, including after an error.
    ''' Rows added before an exception stay in the tables, because the Catch only shows the message.
    ''' </summary>
    Private Function PopuniPonude() As Byte
      Using veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
        Try
          ' All three tables are emptied first, so a repeated call starts from empty tables rather
          ' than appending to rows from an earlier run.
          If mTablica IsNot Nothing Then mTablica.Rows.Clear()
          If mTablicaArtikli IsNot Nothing Then mTablicaArtikli.Rows.Clear()
          If mTablicaArtikli1 IsNot Nothing Then mTablicaArtikli1.Rows.Clear()

          ' Holds the SQL operator ("/" or "*") that the item queries splice in for currency
          ' conversion. It keeps its value across quotations, but it is only spliced in on paths
          ' where the current quotation has just set it.
          Dim prefiksVrijednostiValuteUDjelovniku As String = "/"

          veza.Open()
          ' One command object is reused for the header query, every item query,
          ' PopuniArtikliDodatno and the composite lookups. Its single @ID parameter therefore
          ' carries the current quotation ID to all of them.
          Dim naredba As New SQLiteCommand(String.Empty, veza)
          Dim reader As SQLiteDataReader = Nothing
          Dim red As DataRow = Nothing
          Dim red1 As DataRow = Nothing

          Dim sqlNaredba As String = String.Empty

          ' The parameter is added once, outside the loop. Each iteration only changes its value,
          ' and every query text below refers to it by the name @ID.
          naredba.Parameters.Add("@ID", DbType.Int32)

          Dim retci() As DataRow

          ' Each pass handles one quotation ID. A duplicate ID yields a second identical header
          ' row and a second set of lines.
          For br As Integer = 0 To mIndexi.Length - 1
            ' The text is set again on every pass because the item query of the previous quotation
            ' has replaced it. Column order matters: the first 27 columns, up to Model, are copied
            ' by position into mTablica, and the rest are read by name.
            naredba.CommandText = "SELECT " _
            & "Ponude.ID, " _
            & "Broj, " _
            & "Datum, " _
            & "Partneri.Naziv, " _
            & "Adresa, " _
            & "Posta || ' ' || Mjesto AS PMjesto, " _
            & "MB, " _
            & "Partneri.OIB, " _
            & "Ukupno, " _
            & "Porez, " _
            & "Sveukupno, " _
            & "Odgoda, " _
            & "BrojDodatno, " _
            & "Komentar, " _
            & "Storno, " _
            & "Ponude.Rabat, " _
            & "Iznos, " _
            & "IspisJezik, " _
            & "IDValuta, " _
            & "Jedinica, " _
            & "Tecaj, " _
            & "Partneri.ID, " _
            & "Dodatno, " _
            & "NULL, " _
            & "Drzava, " _
            & "ifnull( Izradio,'') AS Izradio, " _
            & "ifnull( Model,'') AS Model, " _
            & "ifnull( PozivBroj,'') AS PozivBroj, " _
            & "Skonto, " _
            & "Prolazna," _
            & "PorezniBroj, " _
            & "Posta  FROM Ponude LEFT OUTER JOIN Partneri ON Ponude.Partner = Partneri.ID WHERE Ponude.ID = @ID"

            ' An ID with no matching Ponude row makes Read return False, and that quotation is
            ' skipped after closing the reader.
            naredba.Parameters(0).Value = mIndexi(br)
            ' SingleRow tells the provider that at most one header row is wanted, since the ID
            ' identifies a single quotation.
            reader = naredba.ExecuteReader(CommandBehavior.SingleRow)
            If reader.Read Then
              ' The header row is built and added before any conversion. Later changes to red
              ' therefore act on the row already in mTablica.
              red = mTablica.NewRow

              ' With 32 selected columns, i runs from 0 to 26, so positions 0 to 26 map onto
              ' mTablica's first 27 columns in the same order. That order includes the "Tecaj" and
              ' "TecajJedinica" columns that the conversion below reads.
              For i As Integer = 0 To reader.FieldCount - 6
                red(i) = reader.Item(i)
              Next
              ' The five trailing columns, plus Model again, are assigned by name. Skonto goes
              ' into the header's "Popust" column.
              red.Item("Model") = reader.Item("Model")
              red.Item("PozivBroj") = reader.Item("PozivBroj")
              red.Item("Prolazna") = reader.Item("Prolazna")
              red.Item("Popust") = reader.Item("Skonto")
              red.Item("PorezniBroj") = reader.Item("PorezniBroj")
              red.Item("Posta") = reader.Item("Posta")
              mTablica.Rows.Add(red)

              'Prebacivanje reader reada na kraj da se zatvori SqliteDataReader
              'jer na SigleRow predpostavlja da postoji samo jedan redak rezultata
              reader.Close()

              ' Ino stays 0 for quotations without a currency. DBNull.ToString is empty, so a NULL
              ' IDValuta counts as domestic below.
              red.Item("Ino") = 0

              If red.Item("IDValuta").ToString.Length > 0 Then
                red.Item("Ino") = 1
                ' The Ino flag is set whenever a currency is present. Amounts are converted only
                ' when printing in the quotation's own currency rather than the base currency.
                If _IspisUOsnovnojValuti = False Then
                  ' This flag picks the direction of conversion. The same direction is applied to
                  ' all five header amounts here and, through the prefix, to every amount in the
                  ' item query.
                  Dim valutaManjaOdOsnovne As Boolean = kGlavna.ValutaJeManjaOdOSnovne(red.Item("IDValuta"))
                  If valutaManjaOdOsnovne = False Then
                    prefiksVrijednostiValuteUDjelovniku = "/"
                    ' Dividing by the per-unit rate converts base-currency amounts to the foreign
                    ' currency. For example, Iznos 750 with Tecaj 7.5 and TecajJedinica 1 becomes
                    ' 750 / 7.5 = 100.00.
                    red.Item("Iznos") = Math.Round(CDec(red.Item("Iznos")) / (CDec(red.Item("Tecaj")) / CDec(red.Item("TecajJedinica"))), 2)
                  Else
                    ' For the other direction the same rate multiplies. For example, 100 with
                    ' Tecaj 7.5 and TecajJedinica 1 becomes 750.00, and every item query spliced
                    ' with "*" does the same.
                    prefiksVrijednostiValuteUDjelovniku = "*"
                    red.Item("Iznos") = Math.Round(CDec(red.Item("Iznos")) * (CDec(red.Item("Tecaj")) / CDec(red.Item("TecajJedinica"))), 2)
                  End If
                  ' PDV, Ukupno, Rabat and Popust follow exactly the same rule and rounding as
                  ' Iznos. Each is rounded to 2 decimals on its own, so the converted parts need
                  ' not add up exactly to a converted total.
                  If valutaManjaOdOsnovne = False Then
                    red.Item("PDV") = Math.Round(CDec(red.Item("PDV")) / (CDec(red.Item("Tecaj")) / CDec(red.Item("TecajJedinica"))), 2)
                  Else
                    red.Item("PDV") = Math.Round(CDec(red.Item("PDV")) * (CDec(red.Item("Tecaj")) / CDec(red.Item("TecajJedinica"))), 2)
                  End If
                  If valutaManjaOdOsnovne = False Then
                    red.Item("Ukupno") = Math.Round(CDec(red.Item("Ukupno")) / (CDec(red.Item("Tecaj")) / CDec(red.Item("TecajJedinica"))), 2)
                  Else
                    red.Item("Ukupno") = Math.Round(CDec(red.Item("Ukupno")) * (CDec(red.Item("Tecaj")) / CDec(red.Item("TecajJedinica"))), 2)
                  End If
                  If valutaManjaOdOsnovne = False Then
                    red.Item("Rabat") = Math.Round(CDec(red.Item("Rabat")) / (CDec(red.Item("Tecaj")) / CDec(red.Item("TecajJedinica"))), 2)
                  Else
                    red.Item("Rabat") = Math.Round(CDec(red.Item("Rabat")) * (CDec(red.Item("Tecaj")) / CDec(red.Item("TecajJedinica"))), 2)
                  End If
                  If valutaManjaOdOsnovne = False Then
                    red.Item("Popust") = Math.Round(CDec(red.Item("Popust")) / (CDec(red.Item("Tecaj")) / CDec(red.Item("TecajJedinica"))), 2)
                  Else
                    red.Item("Popust") = Math.Round(CDec(red.Item("Popust")) * (CDec(red.Item("Tecaj")) / CDec(red.Item("TecajJedinica"))), 2)
                  End If
                End If

                ' Language only changes where names and extra text come from. When this flag is
                ' True, the branch after Else prefers the PonudaArtikliIno text.
                If _IspisUOsnovnomJeziku = False Then
                  ' Retail queries also return PorezStopa and ArtikalUkupno, which the retail loop
                  ' below reads by name. Non-retail queries omit them, because those rows are
                  ' copied by position.
                  If bPredlozakPonuda.PonudeIspisMaloprodaja Then
                    ' Prolazna "0" means regular lines from PonudaArtikli. Any other value reads
                    ' PonudaArtikliProlazni, whose lines store their unit of measure as text and
                    ' have no stock item.
                    If red.Item("Prolazna").ToString = "0" Then

                      If _IspisUOsnovnojValuti = False Then
                        ' Each money column is converted in SQL with the quotation's Tecaj and
                        ' Jedinica taken from the joined Ponude row, then rounded to 2. For
                        ' example, Cijena 75 with "/" and Tecaj 7.5 over Jedinica 1 gives 10.00.
                        ' Percentages (RabatPosto, SkontoPosto, PorezStopa) are left as stored.
                        naredba.CommandText = "SELECT PonudaArtikli.IDPonuda, Sifra, PonudaArtikli.Naziv, Mjere.Naziv, Kolicina, " _
                                  & "ROUND(NabCijena " & prefiksVrijednostiValuteUDjelovniku & " (Tecaj / Jedinica),2), RabatPosto, " _
                                  & "ROUND(PonudaArtikli.Rabat " & prefiksVrijednostiValuteUDjelovniku & " (Tecaj / Jedinica),2)," _
                                  & "ROUND(PonudaArtikli.Skonto " & prefiksVrijednostiValuteUDjelovniku & " (Tecaj / Jedinica),2), SkontoPosto, " _
                                  & "ROUND(Cijena " & prefiksVrijednostiValuteUDjelovniku & " (Tecaj / Jedinica),2), " _
                                  & "round((PonudaArtikli.Ukupno - PorezIznos) " & prefiksVrijednostiValuteUDjelovniku & " (Tecaj / Jedinica),2), " _
                                  & "rbr, CijenaNabava, artikal, IDArtikal, TBP, DodatniTekst, PorezStopa, " _
                                  & "ROUND(PonudaArtikli.Ukupno " & prefiksVrijednostiValuteUDjelovniku & " (Tecaj / Jedinica),2) AS ArtikalUkupno, " _
                                  & "round(PorezIznos " & prefiksVrijednostiValuteUDjelovniku & " (Tecaj / Jedinica),2) AS PorezIznos " _
                                  & "FROM PonudaArtikli LEFT OUTER JOIN Ponude ON IDPonuda = Ponude.ID LEFT OUTER JOIN Mjere ON PonudaArtikli.Mjera = Mjere.ID " _
                                  & "WHERE IDPonuda = @ID ORDER BY rbr"
                      Else
                        ' This is the same column list in the same order, left unconverted, so the
                        ' reader positions 1 to 5 used in the retail loop still line up.
                        naredba.CommandText = "SELECT PonudaArtikli.IDPonuda, Sifra, PonudaArtikli.Naziv, Mjere.Naziv, Kolicina, NabCijena, " _
                                  & "RabatPosto, PonudaArtikli.Rabat, PonudaArtikli.Skonto,SkontoPosto, Cijena, PonudaArtikli.Ukupno - PorezIznos, " _
                                  & "rbr, CijenaNabava, artikal, IDArtikal, TBP, DodatniTekst, PorezStopa, PonudaArtikli.Ukupno AS ArtikalUkupno, " _
                                  & "PorezIznos " _
                                  & " FROM PonudaArtikli LEFT OUTER JOIN Ponude ON IDPonuda = Ponude.ID LEFT OUTER JOIN Mjere ON PonudaArtikli.Mjera = Mjere.ID " _
                                  & "WHERE IDPonuda = @ID ORDER BY rbr"
                      End If

                    Else

                      If _IspisUOsnovnojValuti = False Then
                        ' Pass-through lines get '---' as code, 0 as purchase price, and -1 for
                        ' artikal and IDArtikal. An artikal of -1 matches no case in the picture
                        ' and composite pass at the end.
                        naredba.CommandText = "SELECT PonudaArtikliProlazni.IDPonuda, '---' AS Sifra, PonudaArtikliProlazni.Naziv, Mjera, Kolicina, " _
                                & "ROUND(NabCijena " & prefiksVrijednostiValuteUDjelovniku & " (Tecaj / Jedinica),2), RabatPosto, " _
                                & "ROUND(PonudaArtikliProlazni.Rabat " & prefiksVrijednostiValuteUDjelovniku & " (Tecaj / Jedinica),2)," _
                                & "ROUND(PonudaArtikliProlazni.Skonto " & prefiksVrijednostiValuteUDjelovniku & " (Tecaj / Jedinica),2), SkontoPosto, " _
                                & " ROUND(Cijena " & prefiksVrijednostiValuteUDjelovniku & " (Tecaj / Jedinica),2), " _
                                & "round((PonudaArtikliProlazni.Ukupno - PorezIznos) " & prefiksVrijednostiValuteUDjelovniku & " (Tecaj / Jedinica),2), " _
                                & "rbr, 0 AS CijenaNabava, -1 AS artikal, -1 AS IDArtikal, TBP, DodatniTekst, PorezStopa, " _
                                & "ROUND(PonudaArtikliProlazni.Ukupno " & prefiksVrijednostiValuteUDjelovniku & " (Tecaj / Jedinica),2) AS ArtikalUkupno, " _
                                & "round(PorezIznos " & prefiksVrijednostiValuteUDjelovniku & " (Tecaj / Jedinica),2) AS PorezIznos " _
                                & "FROM PonudaArtikliProlazni LEFT OUTER JOIN Ponude ON IDPonuda = Ponude.ID  " _
                                & "WHERE IDPonuda = @ID ORDER BY rbr"
                      Else
                        ' This is the unconverted form of the pass-through retail query, with the
                        ' same columns and order.
                        naredba.CommandText = "SELECT PonudaArtikliProlazni.IDPonuda, '---' AS Sifra, PonudaArtikliProlazni.Naziv, Mjera, Kolicina, NabCijena, " _
                               & "RabatPosto, PonudaArtikliProlazni.Rabat, PonudaArtikliProlazni.Skonto,SkontoPosto, " _
                               & " Cijena, PonudaArtikliProlazni.Ukupno - PorezIznos, rbr, 0 AS CijenaNabava, -1 AS artikal, -1 AS IDArtikal, " _
                               & "TBP, DodatniTekst, PorezStopa, PonudaArtikliProlazni.Ukupno AS ArtikalUkupno, PorezIznos " _
                               & " FROM PonudaArtikliProlazni LEFT OUTER JOIN Ponude ON IDPonuda = Ponude.ID WHERE IDPonuda = @ID" _
                               & " ORDER BY rbr"
                      End If

                    End If
                  Else
                    ' Non-retail rows are copied by position up to TBP. The column order here must
                    ' therefore match the first columns of mTablicaArtikli, with DodatniTekst and
                    ' PorezIznos last.
                    If _IspisUOsnovnojValuti = False Then

                      If red.Item("Prolazna").ToString = "0" Then
                        ' Converted regular lines in the non-retail layout keep TBP as the 17th
                        ' column. DodatniTekst and the converted PorezIznos stay last so they fall
                        ' outside the positional copy.
                        naredba.CommandText = "SELECT IDPonuda, Sifra, PonudaArtikli.Naziv, Mjere.Naziv, Kolicina, " _
                         & "ROUND(NabCijena " & prefiksVrijednostiValuteUDjelovniku & " (Tecaj / Jedinica),2), RabatPosto, " _
                         & "ROUND(PonudaArtikli.Rabat " & prefiksVrijednostiValuteUDjelovniku & " (Tecaj / Jedinica),2)," _
                         & "ROUND(PonudaArtikli.Skonto " & prefiksVrijednostiValuteUDjelovniku & " (Tecaj / Jedinica),2), SkontoPosto, " _
                         & " ROUND(Cijena " & prefiksVrijednostiValuteUDjelovniku & " (Tecaj / Jedinica),2), " _
                         & "round((PonudaArtikli.Ukupno - PorezIznos) " & prefiksVrijednostiValuteUDjelovniku & " (Tecaj / Jedinica),2), " _
                         & "rbr, CijenaNabava, artikal, IDArtikal, TBP, DodatniTekst, round(PorezIznos " & prefiksVrijednostiValuteUDjelovniku & " (Tecaj / Jedinica),2) AS PorezIznos " _
                         & "FROM PonudaArtikli LEFT OUTER JOIN Ponude ON IDPonuda = Ponude.ID LEFT OUTER JOIN Mjere ON PonudaArtikli.Mjera = Mjere.ID " _
                         & "WHERE IDPonuda = @ID ORDER BY rbr"
                      Else
                        ' This is the pass-through form of the converted non-retail query, with
                        ' the same positions and the same placeholder values as the retail
                        ' pass-through query.
                        naredba.CommandText = "SELECT IDPonuda, '---' AS Sifra, PonudaArtikliProlazni.Naziv, Mjera, Kolicina, " _
                          & "ROUND(NabCijena " & prefiksVrijednostiValuteUDjelovniku & " (Tecaj / Jedinica),2), RabatPosto, " _
                          & "ROUND(PonudaArtikliProlazni.Rabat " & prefiksVrijednostiValuteUDjelovniku & " (Tecaj / Jedinica),2)," _
                          & "ROUND(PonudaArtikliProlazni.Skonto " & prefiksVrijednostiValuteUDjelovniku & " (Tecaj / Jedinica),2), SkontoPosto, " _
                          & " ROUND(Cijena " & prefiksVrijednostiValuteUDjelovniku & " (Tecaj / Jedinica),2), " _
                          & "round((PonudaArtikliProlazni.Ukupno - PorezIznos) " & prefiksVrijednostiValuteUDjelovniku & " (Tecaj / Jedinica),2), " _
                          & "rbr, 0 AS CijenaNabava, -1 AS artikal, -1 AS IDArtikal, TBP, DodatniTekst, round(PorezIznos " & prefiksVrijednostiValuteUDjelovniku & " (Tecaj / Jedinica),2) AS PorezIznos " _
                          & "FROM PonudaArtikliProlazni LEFT OUTER JOIN Ponude ON IDPonuda = Ponude.ID " _
                          & "WHERE IDPonuda = @ID ORDER BY rbr"
                      End If

                    Else
                      If red.Item("Prolazna").ToString = "0" Then
                        ' Unconverted regular lines for the non-retail layout. The stored rbr at
                        ' position 12 is copied but later replaced by the running counter.
                        naredba.CommandText = "SELECT IDPonuda, Sifra, PonudaArtikli.Naziv, Mjere.Naziv, Kolicina, " _
                       & "NabCijena , RabatPosto, PonudaArtikli.Rabat ,PonudaArtikli.Skonto , SkontoPosto, " _
                       & " Cijena , PonudaArtikli.Ukupno - PorezIznos, " _
                       & "rbr, CijenaNabava, artikal, IDArtikal, TBP, DodatniTekst, PorezIznos " _
                       & " FROM PonudaArtikli LEFT OUTER JOIN Ponude ON IDPonuda = Ponude.ID LEFT OUTER JOIN Mjere ON PonudaArtikli.Mjera = Mjere.ID WHERE IDPonuda = @ID" _
                       & " ORDER BY rbr"
                      Else
                        ' Unconverted pass-through lines for the non-retail layout.
                        naredba.CommandText = "SELECT IDPonuda, '---' AS Sifra, PonudaArtikliProlazni.Naziv, Mjera, Kolicina, NabCijena , " _
                          & "RabatPosto, PonudaArtikliProlazni.Rabat ,PonudaArtikliProlazni.Skonto , SkontoPosto, " _
                          & " Cijena , PonudaArtikliProlazni.Ukupno - PorezIznos, rbr, 0 AS CijenaNabava, -1 AS artikal, -1 AS IDArtikal, TBP, DodatniTekst, PorezIznos " _
                          & " FROM PonudaArtikliProlazni LEFT OUTER JOIN Ponude ON IDPonuda = Ponude.ID WHERE IDPonuda = @ID" _
                          & " ORDER BY rbr"
                      End If

                    End If
                  End If
                Else
                  ' When printing in the base language, the same four query shapes are used as
                  ' above, except that names and extra text come from PonudaArtikliIno where
                  ' available.
                  If bPredlozakPonuda.PonudeIspisMaloprodaja Then
                    If _IspisUOsnovnojValuti = False Then
                      If red.Item("Prolazna").ToString = "0" Then
                        ' PonudaArtikliIno keeps the base-language Naziv and DodatniTekst. ifnull
                        ' takes them and uses the quotation's own text only where they are NULL, as
                        ' on a line without a PonudaArtikliIno row; an empty string is not replaced.
                        naredba.CommandText = "SELECT PonudaArtikli.IDPonuda, Sifra, ifnull(PonudaArtikliIno.Naziv, PonudaArtikli.Naziv) AS Naziv, Mjere.Naziv, Kolicina, " _
                          & "ROUND(NabCijena " & prefiksVrijednostiValuteUDjelovniku & " (Tecaj / Jedinica),2), RabatPosto, " _
                          & "ROUND(PonudaArtikli.Rabat " & prefiksVrijednostiValuteUDjelovniku & " (Tecaj / Jedinica),2)," _
                          & "ROUND(PonudaArtikli.Skonto " & prefiksVrijednostiValuteUDjelovniku & " (Tecaj / Jedinica),2), SkontoPosto, " _
                          & " ROUND(Cijena " & prefiksVrijednostiValuteUDjelovniku & " (Tecaj / Jedinica),2), " _
                          & "round((PonudaArtikli.Ukupno - PorezIznos) " & prefiksVrijednostiValuteUDjelovniku & " (Tecaj / Jedinica),2), " _
                          & "rbr, CijenaNabava, artikal, IDArtikal, TBP, ifnull(PonudaArtikliIno.DodatniTekst, PonudaArtikli.DodatniTekst) AS DodatniTekst, PorezStopa, " _
                          & "ROUND(PonudaArtikli.Ukupno " & prefiksVrijednostiValuteUDjelovniku & " (Tecaj / Jedinica),2) AS ArtikalUkupno, " _
                          & "round(PorezIznos " & prefiksVrijednostiValuteUDjelovniku & " (Tecaj / Jedinica),2) AS PorezIznos " _
                          & "FROM (PonudaArtikli LEFT OUTER JOIN PonudaArtikliIno ON PonudaArtikli.ID = PonudaArtikliIno.IDPonudaArtikal) LEFT OUTER JOIN Ponude ON PonudaArtikli.IDPonuda = Ponude.ID LEFT OUTER JOIN Mjere ON PonudaArtikli.Mjera = Mjere.ID " _
                          & "WHERE PonudaArtikli.IDPonuda = @ID ORDER BY rbr"
                      Else
                        ' For pass-through lines the order of ifnull is reversed. The line's own
                        ' Naziv and DodatniTekst win, and the Ino columns are used only where
                        ' those are NULL.
                        naredba.CommandText = "SELECT PonudaArtikliProlazni.IDPonuda, '---' AS Sifra, ifnull(Naziv,NazivIno) AS Naziv, Mjera, Kolicina, " _
                          & "ROUND(NabCijena " & prefiksVrijednostiValuteUDjelovniku & " (Tecaj / Jedinica),2), RabatPosto, " _
                          & "ROUND(PonudaArtikliProlazni.Rabat " & prefiksVrijednostiValuteUDjelovniku & " (Tecaj / Jedinica),2)," _
                          & "ROUND(PonudaArtikliProlazni.Skonto " & prefiksVrijednostiValuteUDjelovniku & " (Tecaj / Jedinica),2), SkontoPosto, " _
                          & " ROUND(Cijena " & prefiksVrijednostiValuteUDjelovniku & " (Tecaj / Jedinica),2), " _
                          & "round((PonudaArtikliProlazni.Ukupno - PorezIznos) " & prefiksVrijednostiValuteUDjelovniku & " (Tecaj / Jedinica),2), " _
                          & "rbr, 0 AS CijenaNabava, -1 AS artikal, -1 AS IDArtikal, TBP, ifnull(DodatniTekst,DodatniTekstIno) AS DodatniTekst, PorezStopa, " _
                          & "ROUND(PonudaArtikliProlazni.Ukupno " & prefiksVrijednostiValuteUDjelovniku & " (Tecaj / Jedinica),2) AS ArtikalUkupno, " _
                          & "round(PorezIznos " & prefiksVrijednostiValuteUDjelovniku & " (Tecaj / Jedinica),2) AS PorezIznos " _
                          & "FROM PonudaArtikliProlazni LEFT OUTER JOIN Ponude ON PonudaArtikliProlazni.IDPonuda = Ponude.ID " _
                          & "WHERE PonudaArtikliProlazni.IDPonuda = @ID ORDER BY rbr"
                      End If
                    Else
                      ' This is the unconverted retail form with the PonudaArtikliIno join,
                      ' keeping the same column order as the converted form.
                      If red.Item("Prolazna").ToString = "0" Then
                        ' The parentheses join each line to its own PonudaArtikliIno row before
                        ' Ponude and Mjere are added. A line without a translation row still
                        ' appears, with NULL Ino columns.
                        naredba.CommandText = "SELECT PonudaArtikli.IDPonuda, Sifra, ifnull(PonudaArtikliIno.Naziv, PonudaArtikli.Naziv) AS Naziv, Mjere.Naziv, Kolicina, " _
                           & "NabCijena, RabatPosto, PonudaArtikli.Rabat, PonudaArtikli.Skonto,SkontoPosto, Cijena, PonudaArtikli.Ukupno - PorezIznos, " _
                           & "rbr, CijenaNabava, artikal, IDArtikal, TBP, ifnull(PonudaArtikliIno.DodatniTekst, PonudaArtikli.DodatniTekst) AS DodatniTekst, " _
                           & "PorezStopa, PonudaArtikli.Ukupno AS ArtikalUkupno, PorezIznos " _
                           & " FROM (PonudaArtikli LEFT OUTER JOIN PonudaArtikliIno ON PonudaArtikli.ID = PonudaArtikliIno.IDPonudaArtikal) LEFT OUTER JOIN Ponude ON PonudaArtikli.IDPonuda = Ponude.ID LEFT OUTER JOIN Mjere ON PonudaArtikli.Mjera = Mjere.ID WHERE PonudaArtikli.IDPonuda = @ID" _
                           & " ORDER BY rbr"
                      Else
                        ' This is the unconverted pass-through retail form, with the same text
                        ' preference as the converted one.
                        naredba.CommandText = "SELECT PonudaArtikliProlazni.IDPonuda, '---' AS Sifra, ifnull(Naziv,NazivIno) AS Naziv, Mjera, Kolicina, " _
                          & "NabCijena, RabatPosto, PonudaArtikliProlazni.Rabat, PonudaArtikliProlazni.Skonto,SkontoPosto, Cijena, PonudaArtikliProlazni.Ukupno - PorezIznos, " _
                          & "rbr, 0 AS CijenaNabava, -1 AS artikal, -1 AS IDArtikal, TBP, ifnull(DodatniTekst,DodatniTekstIno) AS DodatniTekst, " _
                          & "PorezStopa, PonudaArtikliProlazni.Ukupno AS ArtikalUkupno, PorezIznos " _
                          & " FROM PonudaArtikliProlazni LEFT OUTER JOIN Ponude ON PonudaArtikliProlazni.IDPonuda = Ponude.ID WHERE PonudaArtikliProlazni.IDPonuda = @ID" _
                          & " ORDER BY rbr"
                      End If
                    End If
                  Else
                    ' Non-retail layout in the base language. PorezStopa and ArtikalUkupno are
                    ' absent and the positional column order is kept.
                    If _IspisUOsnovnojValuti = False Then
                      If red.Item("Prolazna").ToString = "0" Then
                        ' The converted non-retail query with translated text. DodatniTekst and
                        ' PorezIznos keep the last two positions.
                        naredba.CommandText = "SELECT PonudaArtikli.IDPonuda, Sifra, ifnull(PonudaArtikliIno.Naziv, PonudaArtikli.Naziv) AS Naziv, Mjere.Naziv, Kolicina, " _
                         & "ROUND(NabCijena " & prefiksVrijednostiValuteUDjelovniku & " (Tecaj / Jedinica),2), RabatPosto, " _
                         & "ROUND(PonudaArtikli.Rabat " & prefiksVrijednostiValuteUDjelovniku & " (Tecaj / Jedinica),2)," _
                         & "ROUND(PonudaArtikli.Skonto " & prefiksVrijednostiValuteUDjelovniku & " (Tecaj / Jedinica),2), SkontoPosto, " _
                         & " ROUND(Cijena " & prefiksVrijednostiValuteUDjelovniku & " (Tecaj / Jedinica),2), " _
                         & "round((PonudaArtikli.Ukupno - PorezIznos) " & prefiksVrijednostiValuteUDjelovniku & " (Tecaj / Jedinica),2), " _
                         & "rbr, CijenaNabava, artikal, IDArtikal, TBP,ifnull(PonudaArtikliIno.DodatniTekst, PonudaArtikli.DodatniTekst) AS DodatniTekst, round(PorezIznos " & prefiksVrijednostiValuteUDjelovniku & " (Tecaj / Jedinica),2) AS PorezIznos " _
                         & "FROM (PonudaArtikli LEFT OUTER JOIN PonudaArtikliIno ON PonudaArtikli.ID = PonudaArtikliIno.IDPonudaArtikal) LEFT OUTER JOIN Ponude ON PonudaArtikli.IDPonuda = Ponude.ID LEFT OUTER JOIN Mjere ON PonudaArtikli.Mjera = Mjere.ID " _
                         & "WHERE PonudaArtikli.IDPonuda = @ID ORDER BY rbr"

                      Else
                        ' This is the converted non-retail pass-through query. Its text falls back
                        ' to NazivIno and DodatniTekstIno only where the line's own values are
                        ' NULL.
                        naredba.CommandText = "SELECT PonudaArtikliProlazni.IDPonuda, '---' AS Sifra, ifnull(Naziv,NazivIno) AS Naziv, Mjera, Kolicina, " _
                            & "ROUND(NabCijena " & prefiksVrijednostiValuteUDjelovniku & " (Tecaj / Jedinica),2), RabatPosto, " _
                            & "ROUND(PonudaArtikliProlazni.Rabat " & prefiksVrijednostiValuteUDjelovniku & " (Tecaj / Jedinica),2)," _
                            & "ROUND(PonudaArtikliProlazni.Skonto " & prefiksVrijednostiValuteUDjelovniku & " (Tecaj / Jedinica),2), SkontoPosto, " _
                            & " ROUND(Cijena " & prefiksVrijednostiValuteUDjelovniku & " (Tecaj / Jedinica),2), " _
                            & "round((PonudaArtikliProlazni.Ukupno - PorezIznos) " & prefiksVrijednostiValuteUDjelovniku & " (Tecaj / Jedinica),2), " _
                            & "rbr, 0 AS CijenaNabava, -1 AS artikal, -1 AS IDArtikal, TBP, ifnull(DodatniTekst,DodatniTekstIno) AS DodatniTekst, round(PorezIznos " & prefiksVrijednostiValuteUDjelovniku & " (Tecaj / Jedinica),2) AS PorezIznos " _
                            & "FROM PonudaArtikliProlazni LEFT OUTER JOIN Ponude ON PonudaArtikliProlazni.IDPonuda = Ponude.ID " _
                            & "WHERE PonudaArtikliProlazni.IDPonuda = @ID ORDER BY rbr"

                      End If
                    Else
                      ' Unconverted non-retail queries with translated text, for regular lines and
                      ' then for pass-through lines.
                      If red.Item("Prolazna").ToString = "0" Then
                        naredba.CommandText = "SELECT PonudaArtikli.IDPonuda, Sifra, ifnull(PonudaArtikliIno.Naziv, PonudaArtikli.Naziv) AS Naziv, Mjere.Naziv, Kolicina, " _
                       & "NabCijena, RabatPosto, PonudaArtikli.Rabat, PonudaArtikli.Skonto,SkontoPosto, " _
                       & "Cijena, PonudaArtikli.Ukupno - PorezIznos," _
                       & " rbr, CijenaNabava, artikal, IDArtikal, TBP, ifnull(PonudaArtikliIno.DodatniTekst, PonudaArtikli.DodatniTekst) AS DodatniTekst, PorezIznos " _
                       & "FROM (PonudaArtikli LEFT OUTER JOIN PonudaArtikliIno ON PonudaArtikli.ID = PonudaArtikliIno.IDPonudaArtikal) LEFT OUTER JOIN Ponude ON PonudaArtikli.IDPonuda = Ponude.ID LEFT OUTER JOIN Mjere ON PonudaArtikli.Mjera = Mjere.ID WHERE PonudaArtikli.IDPonuda = @ID" _
                       & " ORDER BY rbr"
                      Else
                        naredba.CommandText = "SELECT PonudaArtikliProlazni.IDPonuda, '---' AS Sifra, ifnull(Naziv,NazivIno) AS Naziv, Mjera, Kolicina, " _
                          & "NabCijena, RabatPosto, PonudaArtikliProlazni.Rabat, PonudaArtikliProlazni.Skonto,SkontoPosto, " _
                          & "Cijena, PonudaArtikliProlazni.Ukupno - PorezIznos, rbr, 0 AS CijenaNabava, -1 AS artikal, -1 AS IDArtikal, TBP,ifnull(DodatniTekst,DodatniTekstIno) AS DodatniTekst, PorezIznos " _
                          & "FROM PonudaArtikliProlazni LEFT OUTER JOIN Ponude ON PonudaArtikliProlazni.IDPonuda = Ponude.ID WHERE PonudaArtikliProlazni.IDPonuda = @ID" _
                          & " ORDER BY rbr"
                      End If

                    End If
                  End If
                End If
              Else
                ' Domestic quotations need no rate, so none of these queries joins Ponude and none
                ' has a language variant.
                If red.Item("Prolazna").ToString = "0" Then
                  If bPredlozakPonuda.PonudeIspisMaloprodaja Then
                    ' The domestic retail query returns the same columns and names as the foreign
                    ' retail queries, so the retail loop below reads it the same way.
                    naredba.CommandText = "SELECT " _
                        & "IDPonuda, " _
                        & "Sifra, " _
                        & "PonudaArtikli.Naziv, " _
                        & "Mjere.Naziv, " _
                        & "Kolicina, " _
                        & "NabCijena, " _
                        & "RabatPosto, " _
                        & "Rabat, " _
                        & "Skonto," _
                        & "SkontoPosto, " _
                        & "Cijena," _
                        & "Ukupno - PorezIznos, " _
                        & "rbr, " _
                        & "CijenaNabava, " _
                        & "artikal, " _
                        & "IDArtikal, " _
                        & "TBP, " _
                        & "DodatniTekst, " _
                        & "PorezStopa, " _
                        & "PonudaArtikli.Ukupno AS ArtikalUkupno, " _
                        & "PorezIznos " _
                        & "FROM PonudaArtikli LEFT OUTER JOIN Mjere ON PonudaArtikli.Mjera = Mjere.ID " _
                        & "WHERE IDPonuda = @ID ORDER BY rbr"
                  Else
                    ' The domestic non-retail query has the same positional layout as the other
                    ' non-retail queries.
                    naredba.CommandText = "SELECT " _
                        & "IDPonuda, " _
                        & "Sifra, " _
                        & "PonudaArtikli.Naziv, " _
                        & "Mjere.Naziv, " _
                        & "Kolicina, " _
                        & "NabCijena, " _
                        & "RabatPosto, " _
                        & "Rabat, " _
                        & "Skonto," _
                        & "SkontoPosto,Cijena, " _
                        & "Ukupno - PorezIznos, " _
                        & "rbr, " _
                        & "CijenaNabava, " _
                        & "artikal, " _
                        & "IDArtikal, " _
                        & "TBP, " _
                        & "DodatniTekst, " _
                        & "PorezIznos " _
                        & "FROM PonudaArtikli LEFT OUTER JOIN Mjere ON PonudaArtikli.Mjera = Mjere.ID " _
                        & "WHERE IDPonuda = @ID ORDER BY rbr"
                  End If
                Else
                  If bPredlozakPonuda.PonudeIspisMaloprodaja Then

                    ' Domestic pass-through lines use the same placeholders: '---', 0 as purchase
                    ' price and -1 for the item type and ID.
                    naredba.CommandText = "SELECT " _
                        & "IDPonuda, " _
                        & "'---' AS Sifra, " _
                        & "PonudaArtikliProlazni.Naziv, " _
                        & "Mjera, " _
                        & "Kolicina, " _
                        & "NabCijena, " _
                        & "RabatPosto, " _
                        & "Rabat, " _
                        & "Skonto," _
                        & "SkontoPosto,Cijena,Ukupno - PorezIznos, " _
                        & "rbr, " _
                        & "0 AS CijenaNabava, " _
                        & "-1 AS artikal, " _
                        & "-1 AS IDArtikal, " _
                        & "TBP, " _
                        & "DodatniTekst, " _
                        & "PorezStopa, " _
                        & "PonudaArtikliProlazni.Ukupno AS ArtikalUkupno, " _
                        & "PorezIznos " _
                        & "FROM PonudaArtikliProlazni " _
                        & "WHERE IDPonuda = @ID ORDER BY rbr"
                  Else
                    ' The domestic non-retail pass-through query has TBP as the 17th column, as in
                    ' every other non-retail query.
                    naredba.CommandText = "SELECT " _
                        & "IDPonuda, " _
                        & "'---' AS Sifra, " _
                        & "PonudaArtikliProlazni.Naziv, " _
                        & "Mjera, " _
                        & "Kolicina, " _
                        & "NabCijena, " _
                        & "RabatPosto, " _
                        & "Rabat, " _
                        & "Skonto," _
                        & "SkontoPosto,Cijena, " _
                        & "Ukupno - PorezIznos, " _
                        & "rbr, " _
                        & "0 AS CijenaNabava, " _
                        & "-1 AS artikal, " _
                        & "-1 AS IDArtikal, " _
                        & "TBP, " _
                        & "DodatniTekst, " _
                        & "PorezIznos " _
                        & "FROM PonudaArtikliProlazni " _
                        & "WHERE IDPonuda = @ID ORDER BY rbr"
                  End If
                End If
              End If

              ' This uses header values after any conversion. For example, Iznos 100, Rabat 10 and
              ' Popust 5 give 115. In the retail layout this value is replaced below by the sum
              ' computed from the lines.
              red.Item("IznosPlusRabat") = Math.Round(CDec(red.Item("Iznos")) + CDec(red.Item("Rabat")) + CDec(red.Item("Popust")), 2)

              ' This runs whichever item query was chosen above, and @ID still holds the current
              ' quotation ID.
              reader = naredba.ExecuteReader
              sqlNaredba = String.Empty
              ' Assigning Nothing to a Decimal gives 0, so each quotation's sums start from zero.
              Dim iznosArtikli As Decimal = Nothing
              Dim rabatArtikli As Decimal = Nothing
              Dim popustArtikli As Decimal = Nothing
              Dim iznosArtikliPlusRabat As Decimal = Nothing
              ' Lines are renumbered 1, 2, 3… in the ORDER BY rbr order for each quotation, so
              ' stored numbers such as 1, 3 and 7 print as 1, 2 and 3.
              Dim rbr As Integer = 1

              With reader
                Do While .Read
                  red1 = mTablicaArtikli.NewRow

                  ' Retail rows are built field by field with computed prices. Otherwise the
                  ' query's columns are copied by position.
                  If bPredlozakPonuda.PonudeIspisMaloprodaja Then
                    red1.Item("IDFakture") = .Item("IDPonuda")
                    ' Positions 1 to 5 are read by index because the converted columns have no
                    ' alias. Position 5 is the NabCijena column, converted or not, and it becomes
                    ' the line's Cijena.
                    red1.Item("Sifra") = .Item(1)
                    red1.Item("Naziv") = .Item(2)
                    red1.Item("Mjera") = .Item(3)
                    red1.Item("Kolicina") = .Item(4)
                    red1.Item("Cijena") = .Item(5)
                    red1.Item("TBP") = .Item("TBP")
                    ' MaloprodajnaCijena receives the line's tax amount, which is later taken off
                    ' the line total to give the base.
                    red1.Item("MaloprodajnaCijena") = .Item("PorezIznos")

                    ' In strict mode every step is rounded to PonudaCijenaDecimala using the
                    ' ZaokruzivanjeDecimala mode. Lines with a TBP first have tax added to Cijena,
                    ' for example 100 at 25% gives 100 + 100/100 × 25 = 125.
                    If bOpcijeTvrtka.StriktnoRacunanje = True Then

                      'Racunaj bez poreza
                      If IsDBNull(red1.Item("TBP")) = False Then red1.Item("Cijena") = Math.Round(CDec(red1.Item("Cijena")) + (CDec(red1.Item("Cijena")) / 100) * CDec(.Item("PorezStopa")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

                      red1.Item("RabatPosto") = .Item("RabatPosto")
                      ' The discount is a percentage of the price that may already include tax.
                      ' For example, 125 at 10% gives 12.5, and RabCijena becomes 112.5.
                      red1.Item("RabatIznos") = Math.Round((CDec(red1.Item("Cijena")) / 100) * CDec(.Item("RabatPosto")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                      red1.Item("RabCijena") = Math.Round(CDec(red1.Item("Cijena")) - CDec(red1.Item("RabatIznos")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

                      red1.Item("PopustPosto") = .Item("SkontoPosto")
                      ' The stored line total, converted or not, becomes the printed amount.
                      ' Popust and Osnovica are derived from it.
                      red1.Item("Iznos") = Math.Round(CDec(.Item("ArtikalUkupno")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

                      ' Popust is whatever separates the discounted price times quantity from the
                      ' stored total. For example, 112.5 × 2 − 220 = 5; a zero SkontoPosto forces
                      ' 0.
                      If CDec(red1.Item("PopustPosto")) <> 0D Then
                        red1.Item("Popust") = Math.Round((CDec(red1.Item("RabCijena")) * CDec(red1.Item("Kolicina"))) - CDec(red1.Item("Iznos")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                      Else
                        red1.Item("Popust") = 0
                      End If

                      ' The base is the total minus the line's tax amount. For example, 220 − 44 =
                      ' 176.
                      red1.Item("Osnovica") = Math.Round(CDec(red1.Item("Iznos")) - CDec(red1.Item("MaloprodajnaCijena")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                      red1.Item("NabCijena") = .Item("CijenaNabava")

                    Else

                      'Racunaj bez poreza
                      If IsDBNull(red1.Item("TBP")) = False Then red1.Item("Cijena") = CDec(red1.Item("Cijena")) + (CDec(red1.Item("Cijena")) / 100) * CDec(.Item("PorezStopa"))

                      ' This is the same sequence as strict mode, but without intermediate
                      ' rounding. Only Popust is rounded, to 2 decimals.
                      red1.Item("RabatPosto") = .Item("RabatPosto")
                      red1.Item("RabatIznos") = (CDec(red1.Item("Cijena")) / 100) * CDec(.Item("RabatPosto"))
                      red1.Item("RabCijena") = CDec(red1.Item("Cijena")) - CDec(red1.Item("RabatIznos"))

                      red1.Item("PopustPosto") = .Item("SkontoPosto")
                      red1.Item("Iznos") = .Item("ArtikalUkupno")

                      If CDec(red1.Item("PopustPosto")) <> 0D Then
                        red1.Item("Popust") = Math.Round((CDec(red1.Item("RabCijena")) * CDec(red1.Item("Kolicina"))) - CDec(red1.Item("Iznos")), 2)
                      Else
                        red1.Item("Popust") = 0
                      End If

                      ' The base is computed here from unrounded values, unlike in strict mode.
                      red1.Item("Osnovica") = CDec(red1.Item("Iznos")) - CDec(red1.Item("MaloprodajnaCijena"))

                      red1.Item("NabCijena") = .Item("CijenaNabava")

                    End If
                    red1.Item("artikal") = .Item("artikal")
                    red1.Item("IDArtikal") = .Item("IDArtikal")

                    ' These sums replace the header's IznosPlusRabat, Rabat and Popust below. In
                    ' strict mode each term is rounded before it is added. For example, Cijena 125
                    ' × 2 adds 250, and RabatIznos 12.5 × 2 adds 25 to rabatArtikli.
                    If bOpcijeTvrtka.StriktnoRacunanje = True Then
                      iznosArtikli = iznosArtikli + Math.Round(CDec(red1.Item("Cijena")) * CDec(red1.Item("Kolicina")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                      iznosArtikliPlusRabat = iznosArtikliPlusRabat + Math.Round(CDec(red1.Item("Iznos")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                      rabatArtikli = rabatArtikli + Math.Round(CDec(red1.Item("RabatIznos")) * CDec(red1.Item("Kolicina")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                      popustArtikli = popustArtikli + Math.Round(CDec(red1.Item("Popust")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    Else
                      iznosArtikli = iznosArtikli + CDec(red1.Item("Cijena")) * CDec(red1.Item("Kolicina"))
                      iznosArtikliPlusRabat = iznosArtikliPlusRabat + CDec(red1.Item("Iznos"))
                      rabatArtikli = rabatArtikli + CDec(red1.Item("RabatIznos")) * CDec(red1.Item("Kolicina"))
                      popustArtikli = popustArtikli + CDec(red1.Item("Popust"))
                    End If
                  Else
                    ' Copies positions 0 to FieldCount−3. With 19 columns this covers up to TBP,
                    ' and it leaves DodatniTekst and PorezIznos for the assignments by name below.
                    For i As Integer = 0 To .FieldCount - 3
                      red1(i) = .Item(i)
                    Next
                  End If

                  red1.Item("rbr") = rbr
                  rbr += 1
                  ' In both layouts Dodatno is set from DodatniTekst by name. This is the text the
                  ' composite pass below may append to.
                  red1.Item("Dodatno") = .Item("DodatniTekst")

                  ' A NULL TBP gives an empty string, so lines without a tax type get no tax name.
                  If red1.Item("TBP").ToString.Length > 0 Then
                    red1.Item("PorezNaziv") = kGlavna.DajPorezNaziv(red1.Item("TBP"))
                  End If

                  ' PorezIznos is converted in SQL where a rate applies and is set by name for
                  ' both layouts.
                  red1.Item("PorezIznos") = .Item("PorezIznos")

                  mTablicaArtikli.Rows.Add(red1)
                Loop
                ' The reader must be closed before the same command or connection runs the next
                ' query.
                .Close()
              End With

              ' This receives the same command, the current quotation ID and the reader variable,
              ' right after the item rows of this quotation are in the table.
              PopuniArtikliDodatno(naredba, Tipovi.Class1.ArtikalDodatnoParent.artikl, mIndexi(br), mTablicaArtikli, reader)

              If bPredlozakPonuda.PonudeIspisMaloprodaja Then
                'Razdvajanje : ako se vise ponuda nalazi u ovoj listi, imali bi problem
                'Postojalo bi visestruko azuriranje IznosPlusRabat Rabat i Popust
                retci = mTablica.Select("ID = " & mIndexi(br).ToString)
                ' A duplicate ID in mIndexi gives two header rows with this ID, and the write-back
                ' is then skipped.
                If retci.Length = 1 Then
                  ' IznosPlusRabat takes iznosArtikli, the sum of price times quantity, and
                  ' overrides the header-based value computed above.
                  If CDec(retci(0).Item("IznosPlusRabat")) <> iznosArtikli Then retci(0).Item("IznosPlusRabat") = iznosArtikli
                  If CDec(retci(0).Item("Rabat")) <> rabatArtikli Then retci(0).Item("Rabat") = rabatArtikli
                  If CDec(retci(0).Item("Popust")) <> popustArtikli Then retci(0).Item("Popust") = popustArtikli
                End If
                'Razdvajanje : ako se vise ponuda nalazi u ovoj listi, imali bi problem
                'Postojalo bi visestruko azuriranje IznosPlusRabat Rabat i Popust
              End If

              ' The tax recapitulation, when enabled on the template, gets the quotation ID, its
              ' header row and the layout flag after that quotation's lines and sums are in place.
              If bPredlozakPonuda.IspisRekapitulacijaPorezaPonude = True Then RekapitulacijaPOreza(mIndexi(br), red, bPredlozakPonuda.PonudeIspisMaloprodaja)
            Else
              ' Without a header row no item query runs. Only the reader is closed, so the next
              ' ExecuteReader can proceed.
              reader.Close()
            End If
          Next

          ' This runs once over the lines of every quotation, after the loop. Rows whose artikal
          ' is -1 or any other value not listed fall through untouched.
          For i As Integer = 0 To mTablicaArtikli.Rows.Count - 1
            Select Case mTablicaArtikli.Rows(i).Item("artikal").ToString
              Case "2" 'sastavnice  Normativ
                If bOpcijeTvrtka.SastavniceIspisDodatno = True Then
                  If mTablicaArtikli.Rows(i).Item("Dodatno").ToString.Length = 0 Then
                    ' The composite description is built through the shared command. An empty
                    ' Dodatno receives only this text, and otherwise it is appended on a new line.
                    mTablicaArtikli.Rows(i).Item("Dodatno") = "SASTAVNICA : " & kGlavna.PrintanjeNormativSastavnica(0, mTablicaArtikli.Rows(i).Item("IDArtikal"), naredba)
                  Else
                    mTablicaArtikli.Rows(i).Item("Dodatno") = mTablicaArtikli.Rows(i).Item("Dodatno").ToString & vbCrLf & "SASTAVNICA : " & kGlavna.PrintanjeNormativSastavnica(0, mTablicaArtikli.Rows(i).Item("IDArtikal"), naredba)
                  End If
                End If
                If bPredlozakPonuda.PonudaArtikliSlika = True Then
                  ' A picture is attached only when exactly one matching row with a non-null Slika
                  ' exists in the lookup table for this item type.
                  retci = kGlavna.TablicaNormativiPravi.Select("Slika IS NOT NULL AND ID =" & mTablicaArtikli.Rows(i).Item("IDArtikal").ToString)
                  If retci.Length = 1 Then
                    mTablicaArtikli.Rows(i).Item("Slika") = retci(0).Item("Slika")
                    ' The header found through the line's IDFakture is flagged with ImaSlike = 1,
                    ' so a quotation is marked once any of its lines has a picture.
                    retci = mTablica.Select("ID =" & mTablicaArtikli.Rows(i).Item("IDFakture").ToString)
                    If retci.Length = 1 Then retci(0).Item("ImaSlike") = 1
                  End If
                End If
              ' Service lines use the same picture lookup as composites, but read from the
              ' services table.
              Case "0"  'usluge
                If bPredlozakPonuda.PonudaArtikliSlika = True Then
                  retci = kGlavna.TablaUsluge.Select("Slika IS NOT NULL AND ID =" & mTablicaArtikli.Rows(i).Item("IDArtikal").ToString)
                  If retci.Length = 1 Then
                    mTablicaArtikli.Rows(i).Item("Slika") = retci(0).Item("Slika")
                    retci = mTablica.Select("ID =" & mTablicaArtikli.Rows(i).Item("IDFakture").ToString)
                    If retci.Length = 1 Then retci(0).Item("ImaSlike") = 1
                  End If
                End If
              ' Stock item lines use the same lookup, reading from the items table.
              Case "1"  'artikli
                If bPredlozakPonuda.PonudaArtikliSlika = True Then
                  retci = kGlavna.TablaArtikli.Select("Slika IS NOT NULL AND ID =" & mTablicaArtikli.Rows(i).Item("IDArtikal").ToString)
                  If retci.Length = 1 Then
                    mTablicaArtikli.Rows(i).Item("Slika") = retci(0).Item("Slika")
                    retci = mTablica.Select("ID =" & mTablicaArtikli.Rows(i).Item("IDFakture").ToString)
                    If retci.Length = 1 Then retci(0).Item("ImaSlike") = 1
                  End If
                End If
            End Select
          Next

          ' This runs only after all headers, lines, descriptions and pictures are filled.
          PopuniKataloski()
        Catch ex As Exception
          ' The error is only shown, so the caller cannot tell a failure from success through the
          ' return value.
          MsgBox(ex.Message)
        Finally
          ' The Using block would also close the connection. Closing it here happens on both the
          ' success path and the error path.
          veza.Close()
        End Try
      End Using
    End Function

#End Region

  End Class
