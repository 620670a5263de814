' Builds the in-memory tables used to print outgoing invoices. For each ID in mIndexi it reads the
' invoice header into mTablica, then either its lines or its linked delivery notes into
' mTablicaArtikli, then a tax summary into mTablicaArtikli1. All of this runs over one SQLite
' connection and one reused command. Flags pick among many query variants: retail system (table
' renaming), foreign currency (amounts converted by the invoice rate, with the operator held in
' predznak), print language, retail-style print, and pass-through lines (Prolazna). A retail-style
' print also reconciles line sums against the header. After the loop, a final pass adds
' bill-of-materials text and images, then PopuniKataloski runs. Option Compare Text makes VB
' string comparisons such as row("Prolazna").ToString = "0" case-insensitive, while String.Replace
' in the SQL rewrites stays ordinal and case-sensitive.
Option Compare Text

Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.DocumentObjectModel.Styles
Imports MigraDoc.Rendering
Imports MigraDoc.DocumentObjectModel.Tables
Imports System.Data.SQLite
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Net.Mail
Imports PdfSharp.Pdf
Imports Tipovi.Class1
Imports Jezici
Imports System.Runtime.CompilerServices
Imports Coder.Class1
Imports Serilog


Partial Public Class Printanje
    Implements IDisposable

	''' <summary>
	''' Work for each invoice runs in three stages: header, then lines or delivery notes, then the
	''' tax summary. A last pass over every collected line adds components and images. Any exception
	''' stops the whole run after a message box, and the tables keep whatever rows were added before
	''' it.
	''' </summary>
	Private Function PopuniIzlazniRacuni() As Byte


		' The connection is opened once for the whole call and closed in Finally; Using disposes
		' it as well.
		Using con As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
			Try

				Dim valutaManjaOdOsnovne As Boolean
				Dim ii As Integer

				' The tables are cleared, not recreated, so their schemas must already hold every
				' column used below (Ino, IznosPlusRabat, Slika, ImaSlike and the rest). The
				' Nothing checks only guard the clearing.
				If Not mTablica Is Nothing Then mTablica.Rows.Clear()
				If Not mTablicaArtikli Is Nothing Then mTablicaArtikli.Rows.Clear()
				If Not mTablicaArtikli1 Is Nothing Then mTablicaArtikli1.Rows.Clear()

				con.Open()
				' This single command runs every query in the call. Only CommandText changes, and
				' the @ID parameter added next is shared by all of them.
				Dim com As New SQLite.SQLiteCommand(String.Empty, con)
				Dim reader As SQLite.SQLiteDataReader = Nothing
				Dim row As DataRow = Nothing
				Dim rowa As DataRow = Nothing

				com.Parameters.Add("@ID", System.Data.DbType.Int32)

				Dim rows() As DataRow

				' vrmp numbers lines for the whole call. It starts at 0 and is never reset between
				' invoices, so the rbr values in mTablicaArtikli run 0, 1, 2 and so on across all
				' selected invoices.
				Dim vrmp As Int32

				' predznak is SQL operator text spliced into the foreign-currency line queries.
				' Before any such query is built, it is reset for that invoice to match the header
				' conversion direction.
				Dim predznak As String = "/"

				For ii = 0 To mIndexi.Length - 1
					' porStart records how many tax-summary rows existed before this invoice. The
					' currency pass at the end of the iteration then rescales only this invoice's
					' rows.
					Dim porStart As Integer = mTablicaArtikli1.Rows.Count

					' Header values are copied into mTablica by position, so the column order here
					' must follow mTablica's column order; names used later, such as Dostavnice or
					' TecajJedinica, receive whatever sits at their position. The COUNT subselect
					' supplies the delivery-note count. Because SQLite's || yields NULL when one
					' side is NULL, the fiscal number column is NULL when no FiskalizacijaRacuni
					' row exists. The operator OIB falls back to the Operateri table.
					Dim sql = "SELECT Fakture.ID, Broj, Datum, Partneri.Naziv, Adresa, Posta || ' ' || Mjesto AS PMjesto, MB," &
							  " Partneri.OIB, Ukupno, Porez, Sveukupno, Odgoda, BrojDodatno, " &
							  "Komentar, Storno, Fakture.Rabat, Iznos, IspisJezik, IDValuta, Jedinica, Tecaj, NacinPlacanja.Naziv, " &
							  "(SELECT COUNT(*) FROM FakturaDostavnice WHERE IDFaktura = Fakture.ID), Partneri.ID, Dodatno," &
							  " DatumOtpreme, Drzava, ifnull(ifnull( Izradio,(SELECT Ime FROM Operateri WHERE ID = IDOperater)),'') AS Izradio, ifnull( Model,'') AS Model, ifnull( PozivBroj,'') AS PozivBroj, Skonto, Prolazna," &
						   " Broj || (SELECT '/' || PoslovnaJedinica || '/' || NaplatniUredjaj FROM FiskalizacijaRacuni WHERE VrstaRacun = 0 AND IDRacun= Fakture.ID), " &
						   "(SELECT JIR FROM FiskalizacijaRacuni WHERE VrstaRacun = 0 AND IDRacun= Fakture.ID), " &
						   "(SELECT ZK FROM FiskalizacijaRacuni WHERE VrstaRacun = 0 AND IDRacun= Fakture.ID), " &
						   " Fakture.IDOperater, " &
						   "IFNULL((SELECT OIBOperater FROM FiskalizacijaRacuni WHERE VrstaRacun = 0 AND IDRacun= Fakture.ID)," &
						   " (SELECT OIB FROM Operateri WHERE ID = IDOperater)) , IDNacPlac, PorezniBroj, Posta," & vbCrLf &
						   "                        (SELECT  ElectronicID FROM ERacuni WHERE ERacuni.IDDokument = Fakture.ID AND ERacuni.VrstaDokumenta = 1) AS ElectronicID  " & vbCrLf &
							 "                        FROM Fakture LEFT OUTER JOIN Partneri ON Fakture.Partner = Partneri.ID " &
							 "LEFT OUTER JOIN NacinPlacanja ON Fakture.IDNacPlac = NacinPlacanja.ID " &
							 " WHERE Fakture.ID = @ID"

					' In the retail system the table names are rewritten by plain substring
					' replacement, so every occurrence changes, including qualified names such as
					' Fakture.ID. The fiscal filter's document code changes from 0 to 1, and the
					' e-invoice filter's code from 1 to 2.
					If _Sustav = Enumi.iSustav.Maloprodaja Then
						sql = sql.Replace("Fakture", "FaktureMalo")
						sql = sql.Replace("FakturaArtikli", "FakturaArtikliMalo")
						sql = sql.Replace("FakturaDostavnice", "FakturaMaloDostavnice")
						sql = sql.Replace("VrstaRacun = 0", "VrstaRacun = 1")
						sql = sql.Replace("ERacuni.VrstaDokumenta = 1", "ERacuni.VrstaDokumenta = 2")
					End If

					com.CommandText = sql
					com.Parameters(0).Value = mIndexi(ii)

					' Only one header row is expected for an ID.
					reader = com.ExecuteReader(CommandBehavior.SingleRow)

					' When no header row exists, the reader is closed and the ID is skipped,
					' leaving no rows in any table for it.
					If reader.Read Then

						row = mTablica.NewRow

						' This is a positional copy of all selected columns into the new header
						' row.
						For jj As Integer = 0 To reader.FieldCount - 1
							row(jj) = reader(jj)
						Next

						mTablica.Rows.Add(row)

						' The reader must be closed before the same command executes the next
						' query.
						reader.Close()

						' Ino defaults to 0. It becomes 1 only for a non-delivery-note invoice
						' that has a currency while fiscalization is off.
						row("Ino") = 0

						' Dostavnice is the delivery-note count from the header query. When it is
						' zero the invoice prints its own lines; otherwise the linked delivery
						' notes become the printed rows.
						If CInt(row("Dostavnice")) = 0 Then         'dostavnice ne moraju imati pdv

							' A DBNull IDValuta gives an empty string. An invoice without a
							' currency, or any invoice during fiscalization, therefore goes to the
							' Else branch further down, where amounts stay as stored.
							If row("IDValuta").ToString.Length > 0 _
								AndAlso Not _je_fiskalizacija Then

								row("Ino") = 1

								If Not _IspisUOsnovnojValuti Then

									' Direction rule: when valutaManjaOdOsnovne is false amounts are divided
									' by Tecaj / TecajJedinica, otherwise they are multiplied.
									' Example: Iznos 750.00, Tecaj 7.5 and TecajJedinica 1 give
									' 100.00 when dividing. A zero TecajJedinica always throws,
									' and a zero Tecaj throws only when dividing; either way the
									' Catch below ends the run.
									valutaManjaOdOsnovne = kGlavna.ValutaJeManjaOdOSnovne(CInt(row("IDValuta")))

									' The five header amounts below all use the factor Tecaj /
									' TecajJedinica with the same direction. predznak records the
									' chosen operator so the line queries convert item amounts the
									' same way, rounded to 2 places.
									If Not valutaManjaOdOsnovne Then
										predznak = "/"
										'faktura u valuti : strojevi pri cijenama ne rade konverziju
										row("Iznos") = Math.Round(CDec(row("Iznos")) _
																  / (CDec(row("Tecaj")) / CDec(row("TecajJedinica"))), 2)

									Else
										predznak = "*"

										row("Iznos") = Math.Round(CDec(row("Iznos")) _
																  * (CDec(row("Tecaj")) / CDec(row("TecajJedinica"))), 2)
									End If


									If Not valutaManjaOdOsnovne Then
										row("PDV") = Math.Round(CDec(row("PDV")) _
																 / (CDec(row("Tecaj")) / CDec(row("TecajJedinica"))), 2)
									Else
										row("PDV") = Math.Round(CDec(row("PDV")) _
																 * (CDec(row("Tecaj")) / CDec(row("TecajJedinica"))), 2)
									End If


									If Not valutaManjaOdOsnovne Then
										row("Ukupno") = Math.Round(CDec(row("Ukupno")) _
																  / (CDec(row("Tecaj")) / CDec(row("TecajJedinica"))), 2)
									Else
										row("Ukupno") = Math.Round(CDec(row("Ukupno")) _
																  * (CDec(row("Tecaj")) / CDec(row("TecajJedinica"))), 2)
									End If


									' Rabat and Popust are converted as well, so IznosPlusRabat at
									' the end of this block adds up converted values only.
									If Not valutaManjaOdOsnovne Then
										row("Rabat") = Math.Round(CDec(row("Rabat")) _
																  / (CDec(row("Tecaj")) / CDec(row("TecajJedinica"))), 2)
									Else
										row("Rabat") = Math.Round(CDec(row("Rabat")) _
																  * (CDec(row("Tecaj")) / CDec(row("TecajJedinica"))), 2)
									End If

									If Not valutaManjaOdOsnovne Then
										row("Popust") = Math.Round(CDec(row("Popust")) _
																   / (CDec(row("Tecaj")) / CDec(row("TecajJedinica"))), 2)
									Else
										row("Popust") = Math.Round(CDec(row("Popust")) _
																   * (CDec(row("Tecaj")) / CDec(row("TecajJedinica"))), 2)
									End If

								End If


								' For a non-base language, the queries join FakturaArtikliIno.
								' IFNULL keeps FakturaArtikli's own text and uses the Ino text
								' only when the base one is NULL. Pass-through lines take NazivIno
								' and prefer DodatniTekstIno.
								If Not _IspisUOsnovnomJeziku Then

									' Retail-style print queries also return PorezStopa and
									' ArtikalUkupno, which the line loop reads by name. The other
									' queries end with DodatniTekst, PorezIznos and ID (plus
									' KPD2025 for pass-through), because the positional copy in
									' the line loop leaves that tail for by-name assignments.
									If MaloprodajaIsipisRacun(bPredlozakFaktura, _Sustav) Then
										If Not _IspisUOsnovnojValuti Then
											' Prolazna "0" reads FakturaArtikli with real item
											' references. Otherwise FakturaArtikliProlazni is
											' read, where Sifra is '---', artikal and IDArtikal
											' are -1, CijenaNabava is 0, and KPD2025 comes from
											' the table itself.
											If row("Prolazna").ToString = "0" Then
												' Each money column is converted in SQL with the
												' invoice's own Tecaj / Jedinica from the joined
												' Fakture row and rounded to 2 places. For example,
												' with "/" a Cijena of 75.00 at Tecaj 7.5 and
												' Jedinica 1 becomes 10.00.
												sql = "SELECT FakturaArtikli.IDFaktura, Sifra, " _
															& " IFNULL(FakturaArtikli.Naziv, FakturaArtikliIno.Naziv), Mjere.Naziv, Kolicina, ROUND(NabCijena " & predznak & " (Tecaj / Jedinica),2), RabatPosto, ROUND(FakturaArtikli.Rabat " & predznak & " (Tecaj / Jedinica),2), " _
															 & " ROUND(FakturaArtikli.Skonto" & predznak & " (Tecaj / Jedinica),2),SkontoPosto, ROUND(Cijena " & predznak & " (Tecaj / Jedinica),2), round((FakturaArtikli.Ukupno - PorezIznos) " & predznak & " (Tecaj / Jedinica),2), rbr, CijenaNabava, artikal, IDArtikal, TBP, NULL, " _
															 & "ifnull(FakturaArtikli.DodatniTekst,FakturaArtikliIno.DodatniTekst) AS DodatniTekst, PorezStopa, ROUND(FakturaArtikli.Ukupno " & predznak & " (Tecaj / Jedinica),2) AS ArtikalUkupno, round(PorezIznos " & predznak & " (Tecaj / Jedinica),2) AS PorezIznos, FakturaArtikli.ID " _
															 & "FROM (FakturaArtikli left outer JOIN FakturaArtikliIno ON FakturaArtikli.ID = FakturaArtikliIno.IDFakturaArtikal) " _
															 & "LEFT OUTER JOIN Fakture ON FakturaArtikli.IDFaktura = Fakture.ID LEFT OUTER JOIN Mjere ON FakturaArtikli.Mjera = Mjere.ID " _
															 & "WHERE FakturaArtikli.IDFaktura = @ID ORDER BY rbr"
											Else
												sql = "SELECT FakturaArtikliProlazni.IDFaktura, '---' AS Sifra, NazivIno AS Naziv, Mjera, Kolicina, ROUND(NabCijena " & predznak & " (Tecaj / Jedinica),2), RabatPosto, ROUND(FakturaArtikliProlazni.Rabat " & predznak & " (Tecaj / Jedinica),2), " _
														 & "ROUND(FakturaArtikliProlazni.Skonto" & predznak & " (Tecaj / Jedinica),2),SkontoPosto, ROUND(Cijena " & predznak & " (Tecaj / Jedinica),2), round((FakturaArtikliProlazni.Ukupno - PorezIznos) " & predznak & " (Tecaj / Jedinica),2), rbr, 0 as CijenaNabava, -1 AS artikal,-1 AS IDArtikal, TBP, NULL, ifnull(DodatniTekstIno,DodatniTekst) AS DodatniTekst, PorezStopa, ROUND(FakturaArtikliProlazni.Ukupno " & predznak & " (Tecaj / Jedinica),2) AS ArtikalUkupno, round(PorezIznos " & predznak & " (Tecaj / Jedinica),2) AS PorezIznos, FakturaArtikliProlazni.ID, KPD2025 " _
														 & "FROM FakturaArtikliProlazni LEFT OUTER JOIN Fakture ON FakturaArtikliProlazni.IDFaktura = Fakture.ID " _
														 & "WHERE FakturaArtikliProlazni.IDFaktura = @ID ORDER BY rbr"


											End If
										Else 'ispis u osnovnoj valuti
											' Base-currency variants select the stored amounts
											' unchanged, so predznak plays no part.
											If row("Prolazna").ToString = "0" Then
												sql = "SELECT FakturaArtikli.IDFaktura, Sifra, " _
															& " IFNULL(FakturaArtikli.Naziv, FakturaArtikliIno.Naziv), Mjere.Naziv, Kolicina, NabCijena, RabatPosto, FakturaArtikli.Rabat,FakturaArtikli.Skonto,SkontoPosto, Cijena, FakturaArtikli.Ukupno - PorezIznos, rbr, CijenaNabava, artikal, IDArtikal, TBP, NULL, " _
															 & "ifnull(FakturaArtikli.DodatniTekst,FakturaArtikliIno.DodatniTekst) AS DodatniTekst, PorezStopa, FakturaArtikli.Ukupno AS ArtikalUkupno, PorezIznos, FakturaArtikli.ID " _
															 & " FROM (FakturaArtikli  left outer JOIN  FakturaArtikliIno ON FakturaArtikli.ID = FakturaArtikliIno.IDFakturaArtikal) " _
															 & "LEFT OUTER JOIN Fakture ON FakturaArtikli.IDFaktura = Fakture.ID LEFT OUTER JOIN Mjere ON FakturaArtikli.Mjera = Mjere.ID " _
															 & "WHERE FakturaArtikli.IDFaktura = @ID ORDER BY rbr"
											Else
												sql = "SELECT FakturaArtikliProlazni.IDFaktura,'---' AS  Sifra, NazivIno AS Naziv, Mjera, Kolicina, NabCijena, RabatPosto, FakturaArtikliProlazni.Rabat, FakturaArtikliProlazni.Skonto,SkontoPosto, Cijena, FakturaArtikliProlazni.Ukupno - PorezIznos, rbr, 0 AS CijenaNabava, -1 AS artikal, -1 AS IDArtikal, TBP, NULL, ifnull(DodatniTekstIno,DodatniTekst) AS DodatniTekst, PorezStopa, FakturaArtikliProlazni.Ukupno AS ArtikalUkupno, PorezIznos, FakturaArtikliProlazni.ID, KPD2025 " _
															& " FROM FakturaArtikliProlazni LEFT OUTER JOIN Fakture ON FakturaArtikliProlazni.IDFaktura = Fakture.ID " _
															& "WHERE FakturaArtikliProlazni.IDFaktura = @ID ORDER BY rbr"

											End If

										End If
									Else
										If Not _IspisUOsnovnojValuti Then
											If row("Prolazna").ToString = "0" Then
												sql = "SELECT FakturaArtikli.IDFaktura, Sifra, " _
														& " IFNULL(FakturaArtikli.Naziv, FakturaArtikliIno.Naziv), Mjere.Naziv, Kolicina, ROUND(NabCijena " & predznak & " (Tecaj / Jedinica),2), RabatPosto, ROUND(FakturaArtikli.Rabat " & predznak & " (Tecaj / Jedinica),2), " _
														 & " ROUND(FakturaArtikli.Skonto" & predznak & " (Tecaj / Jedinica),2),SkontoPosto, ROUND(Cijena " & predznak & " (Tecaj / Jedinica),2), round((FakturaArtikli.Ukupno - PorezIznos) " & predznak & " (Tecaj / Jedinica),2), rbr, CijenaNabava, artikal, IDArtikal, TBP, NULL, " _
														 & "ifnull(FakturaArtikli.DodatniTekst,FakturaArtikliIno.DodatniTekst) AS DodatniTekst, round(PorezIznos " & predznak & " (Tecaj / Jedinica),2) AS PorezIznos, FakturaArtikli.ID " _
														 & "FROM (FakturaArtikli  left outer JOIN  FakturaArtikliIno ON FakturaArtikli.ID = FakturaArtikliIno.IDFakturaArtikal) " _
														 & "LEFT OUTER JOIN Fakture ON FakturaArtikli.IDFaktura = Fakture.ID LEFT OUTER JOIN Mjere ON FakturaArtikli.Mjera = Mjere.ID " _
														 & "WHERE FakturaArtikli.IDFaktura = @ID ORDER BY rbr"
											Else
												sql = "SELECT FakturaArtikliProlazni.IDFaktura,'---' AS Sifra, NazivIno AS Naziv, Mjera, Kolicina, ROUND(NabCijena " & predznak & " (Tecaj / Jedinica),2), RabatPosto, ROUND(FakturaArtikliProlazni.Rabat " & predznak & " (Tecaj / Jedinica),2), " _
															 & "ROUND(FakturaArtikliProlazni.Skonto" & predznak & " (Tecaj / Jedinica),2),SkontoPosto, ROUND(Cijena " & predznak & " (Tecaj / Jedinica),2), round((FakturaArtikliProlazni.Ukupno - PorezIznos) " & predznak & " (Tecaj / Jedinica),2), rbr, 0 AS CijenaNabava, -1 AS artikal, -1 AS IDArtikal, TBP, NULL, ifnull(DodatniTekstIno,DodatniTekst) AS DodatniTekst, round(PorezIznos " & predznak & " (Tecaj / Jedinica),2) AS PorezIznos, FakturaArtikliProlazni.ID, KPD2025 " _
															 & "FROM FakturaArtikliProlazni LEFT OUTER JOIN Fakture ON FakturaArtikliProlazni.IDFaktura = Fakture.ID " _
															 & " WHERE FakturaArtikliProlazni.IDFaktura = @ID ORDER BY rbr"
											End If
										Else 'ispis u osnovnoj valuti
											If row("Prolazna").ToString = "0" Then
												sql = "SELECT FakturaArtikli.IDFaktura, Sifra, " _
														& " IFNULL(FakturaArtikli.Naziv, FakturaArtikliIno.Naziv), Mjere.Naziv, Kolicina, NabCijena, RabatPosto, FakturaArtikli.Rabat,FakturaArtikli.Skonto,SkontoPosto, Cijena, FakturaArtikli.Ukupno - PorezIznos, rbr, CijenaNabava, artikal, IDArtikal, TBP, NULL, " _
														 & "ifnull(FakturaArtikli.DodatniTekst,FakturaArtikliIno.DodatniTekst) AS DodatniTekst, PorezIznos, FakturaArtikli.ID " _
														 & "FROM (FakturaArtikli  left outer JOIN  FakturaArtikliIno ON FakturaArtikli.ID = FakturaArtikliIno.IDFakturaArtikal) " _
														 & "LEFT OUTER JOIN Fakture ON FakturaArtikli.IDFaktura = Fakture.ID LEFT OUTER JOIN Mjere ON FakturaArtikli.Mjera = Mjere.ID " _
														 & "WHERE FakturaArtikli.IDFaktura = @ID ORDER BY rbr"

											Else
												sql = "SELECT FakturaArtikliProlazni.IDFaktura,'---' AS Sifra, NazivIno AS Naziv, Mjera, Kolicina, NabCijena, RabatPosto, FakturaArtikliProlazni.Rabat, FakturaArtikliProlazni.Skonto,SkontoPosto, Cijena, FakturaArtikliProlazni.Ukupno - PorezIznos, rbr, 0 AS CijenaNabava, -1 AS artikal,-1 AS IDArtikal, TBP, NULL, ifnull(DodatniTekstIno, DodatniTekst) AS DodatniTekst, PorezIznos, FakturaArtikliProlazni.ID, KPD2025 " _
														& "FROM FakturaArtikliProlazni  LEFT OUTER JOIN Fakture ON FakturaArtikliProlazni.IDFaktura = Fakture.ID " _
														& "WHERE FakturaArtikliProlazni.IDFaktura = @ID ORDER BY rbr"
											End If
										End If

									End If

								Else
									' For the base language, names and extra text come only from
									' FakturaArtikli or FakturaArtikliProlazni, with no Ino join.
									If MaloprodajaIsipisRacun(bPredlozakFaktura, _Sustav) Then
										If Not _IspisUOsnovnojValuti Then
											If row("Prolazna").ToString = "0" Then
												sql = "SELECT IDFaktura, Sifra, FakturaArtikli.Naziv, Mjere.Naziv, Kolicina, ROUND(NabCijena " & predznak & " (Tecaj / Jedinica),2), RabatPosto, ROUND(FakturaArtikli.Rabat " & predznak & " (Tecaj / Jedinica),2), " _
														 & " ROUND(FakturaArtikli.Skonto" & predznak & " (Tecaj / Jedinica),2),SkontoPosto,ROUND(Cijena " & predznak & " (Tecaj / Jedinica),2), round((FakturaArtikli.Ukupno - PorezIznos) " & predznak & " (Tecaj / Jedinica),2), rbr, CijenaNabava, artikal, IDArtikal, TBP, NULL, " _
														 & "DodatniTekst, PorezStopa, ROUND(FakturaArtikli.Ukupno " & predznak & " (Tecaj / Jedinica),2) AS ArtikalUkupno, round(PorezIznos " & predznak & " (Tecaj / Jedinica),2) AS PorezIznos, FakturaArtikli.ID " _
														 & "FROM FakturaArtikli LEFT OUTER JOIN Fakture ON IDFaktura = Fakture.ID LEFT OUTER JOIN Mjere ON FakturaArtikli.Mjera = Mjere.ID " _
														 & "WHERE IDFaktura = @ID ORDER BY rbr"
											Else
												sql = "SELECT IDFaktura, '---' AS Sifra, FakturaArtikliProlazni.Naziv, Mjera, Kolicina, ROUND(NabCijena " & predznak & " (Tecaj / Jedinica),2), RabatPosto, ROUND(FakturaArtikliProlazni.Rabat " & predznak & " (Tecaj / Jedinica),2), " _
														& "ROUND(FakturaArtikliProlazni.Skonto" & predznak & " (Tecaj / Jedinica),2),SkontoPosto, ROUND(Cijena " & predznak & " (Tecaj / Jedinica),2), round((FakturaArtikliProlazni.Ukupno - PorezIznos) " & predznak & " (Tecaj / Jedinica),2), rbr, 0 AS CijenaNabava,-1 AS artikal,-1 AS IDArtikal, TBP, NULL, " _
														& "DodatniTekst, PorezStopa, ROUND(FakturaArtikliProlazni.Ukupno " & predznak & " (Tecaj / Jedinica),2) AS ArtikalUkupno, round(PorezIznos " & predznak & " (Tecaj / Jedinica),2) AS PorezIznos, FakturaArtikliProlazni.ID, KPD2025 " _
														& "FROM FakturaArtikliProlazni LEFT OUTER JOIN Fakture ON IDFaktura = Fakture.ID WHERE IDFaktura = @ID ORDER BY rbr"
											End If
										Else 'ispis u osnovnoj valuti
											If row("Prolazna").ToString = "0" Then
												sql = "SELECT IDFaktura, Sifra, FakturaArtikli.Naziv, Mjere.Naziv, Kolicina, NabCijena, RabatPosto, Rabat, Skonto,SkontoPosto, Cijena,Ukupno - PorezIznos, rbr, CijenaNabava, artikal, IDArtikal, TBP, NULL, " _
														 & "DodatniTekst, PorezStopa, FakturaArtikli.Ukupno AS ArtikalUkupno, PorezIznos, FakturaArtikli.ID " _
														& "FROM FakturaArtikli LEFT OUTER JOIN Mjere ON FakturaArtikli.Mjera = Mjere.ID " _
														& "WHERE IDFaktura = @ID ORDER BY rbr"
											Else
												sql = "SELECT IDFaktura, '---' AS Sifra, FakturaArtikliProlazni.Naziv, Mjera, Kolicina, NabCijena, RabatPosto, Rabat, Skonto,SkontoPosto, Cijena,Ukupno - PorezIznos, rbr,0 AS CijenaNabava,-1 AS artikal,-1 AS IDArtikal, TBP, NULL, " _
														& "DodatniTekst, PorezStopa, FakturaArtikliProlazni.Ukupno AS ArtikalUkupno, PorezIznos, FakturaArtikliProlazni.ID, KPD2025 " _
														& "FROM FakturaArtikliProlazni  WHERE IDFaktura = @ID ORDER BY rbr"
											End If
										End If
									Else
										If Not _IspisUOsnovnojValuti Then
											If row("Prolazna").ToString = "0" Then
												sql = "SELECT FakturaArtikli.IDFaktura, Sifra, " _
														& " FakturaArtikli.Naziv, Mjere.Naziv, Kolicina, ROUND(NabCijena " & predznak & " (Tecaj / Jedinica),2), RabatPosto, ROUND(FakturaArtikli.Rabat " & predznak & " (Tecaj / Jedinica),2), " _
														 & " ROUND(FakturaArtikli.Skonto" & predznak & " (Tecaj / Jedinica),2),SkontoPosto, ROUND(Cijena " & predznak & " (Tecaj / Jedinica),2), round((FakturaArtikli.Ukupno - PorezIznos) " & predznak & " (Tecaj / Jedinica),2), rbr, CijenaNabava, artikal, IDArtikal, TBP, NULL, " _
														 & "DodatniTekst, round(PorezIznos " & predznak & " (Tecaj / Jedinica),2) AS PorezIznos, FakturaArtikli.ID " _
														 & "FROM FakturaArtikli  " _
														 & " LEFT OUTER JOIN Fakture ON FakturaArtikli.IDFaktura = Fakture.ID LEFT OUTER JOIN Mjere ON FakturaArtikli.Mjera = Mjere.ID " _
														 & "WHERE FakturaArtikli.IDFaktura = @ID ORDER BY rbr"
											Else
												sql = "SELECT FakturaArtikliProlazni.IDFaktura,'---' AS Sifra, Naziv, Mjera, Kolicina, ROUND(NabCijena " & predznak & " (Tecaj / Jedinica),2), RabatPosto, ROUND(FakturaArtikliProlazni.Rabat " & predznak & " (Tecaj / Jedinica),2), " _
														& "ROUND(FakturaArtikliProlazni.Skonto" & predznak & " (Tecaj / Jedinica),2),SkontoPosto, ROUND(Cijena " & predznak & " (Tecaj / Jedinica),2), round((FakturaArtikliProlazni.Ukupno - PorezIznos) " & predznak & " (Tecaj / Jedinica),2), rbr, 0 AS CijenaNabava, -1 AS artikal, -1 AS IDArtikal, TBP, NULL, " _
														& "DodatniTekst, round(PorezIznos " & predznak & " (Tecaj / Jedinica),2) AS PorezIznos, FakturaArtikliProlazni.ID, KPD2025 " _
														& "FROM FakturaArtikliProlazni LEFT OUTER JOIN Fakture ON FakturaArtikliProlazni.IDFaktura = Fakture.ID " _
														& " WHERE FakturaArtikliProlazni.IDFaktura = @ID ORDER BY rbr"

											End If
										Else 'ispis u osnovnoj valuti
											If row("Prolazna").ToString = "0" Then
												sql = "SELECT IDFaktura, Sifra, FakturaArtikli.Naziv, Mjere.Naziv, Kolicina, NabCijena, RabatPosto, Rabat, Skonto,SkontoPosto, Cijena, Ukupno - PorezIznos, rbr, CijenaNabava, artikal, IDArtikal, TBP, NULL, " _
														 & "DodatniTekst, PorezIznos, FakturaArtikli.ID " _
														 & "FROM FakturaArtikli LEFT OUTER JOIN Mjere ON FakturaArtikli.Mjera = Mjere.ID " _
														 & "WHERE IDFaktura = @ID ORDER BY rbr"
											Else
												sql = "SELECT IDFaktura,'---' AS Sifra, FakturaArtikliProlazni.Naziv, Mjera, Kolicina, NabCijena, RabatPosto, Rabat, Skonto,SkontoPosto, Cijena, Ukupno - PorezIznos, rbr,0 AS CijenaNabava,-1 AS artikal,-1 AS IDArtikal, TBP, NULL, " _
														& "DodatniTekst, PorezIznos, FakturaArtikliProlazni.ID, KPD2025 " _
														& "FROM FakturaArtikliProlazni WHERE IDFaktura = @ID ORDER BY rbr"


											End If
										End If

									End If

								End If

							Else
								' This branch handles invoices without a currency, and any invoice
								' during fiscalization. Amounts and texts are read as stored,
								' still split by print style and by pass-through.
								If MaloprodajaIsipisRacun(bPredlozakFaktura, _Sustav) Then
									If row("Prolazna").ToString = "0" Then
										sql = "SELECT IDFaktura, Sifra, FakturaArtikli.Naziv, Mjere.Naziv, Kolicina, NabCijena, RabatPosto, Rabat, Skonto,SkontoPosto, Cijena,Ukupno - PorezIznos, rbr, CijenaNabava, artikal, IDArtikal, TBP, NULL, " _
												 & "DodatniTekst, PorezStopa, FakturaArtikli.Ukupno AS ArtikalUkupno, PorezIznos, FakturaArtikli.ID " _
												& "FROM FakturaArtikli LEFT OUTER JOIN Mjere ON FakturaArtikli.Mjera = Mjere.ID " _
												& "WHERE IDFaktura = @ID ORDER BY rbr"
									Else
										sql = "SELECT IDFaktura, '---' AS Sifra, FakturaArtikliProlazni.Naziv, Mjera, Kolicina, NabCijena, RabatPosto, Rabat, Skonto,SkontoPosto, Cijena,Ukupno - PorezIznos, rbr,0 AS CijenaNabava,-1 AS artikal,-1 AS IDArtikal, TBP, NULL, " _
												& "DodatniTekst, PorezStopa, FakturaArtikliProlazni.Ukupno AS ArtikalUkupno, PorezIznos, FakturaArtikliProlazni.ID, KPD2025 " _
												& "FROM FakturaArtikliProlazni  WHERE IDFaktura = @ID ORDER BY rbr"

									End If
								Else
									If row("Prolazna").ToString = "0" Then
										sql = "SELECT IDFaktura, Sifra, FakturaArtikli.Naziv, Mjere.Naziv, Kolicina, NabCijena, RabatPosto, Rabat, Skonto,SkontoPosto, Cijena, Ukupno - PorezIznos, rbr, CijenaNabava, artikal, IDArtikal, TBP, NULL, " _
												 & "DodatniTekst, PorezIznos, FakturaArtikli.ID " _
												& "FROM FakturaArtikli LEFT OUTER JOIN Mjere ON FakturaArtikli.Mjera = Mjere.ID " _
												& "WHERE IDFaktura = @ID ORDER BY rbr"
									Else
										sql = "SELECT IDFaktura,'---' AS Sifra, FakturaArtikliProlazni.Naziv, Mjera, Kolicina, NabCijena, RabatPosto, Rabat, Skonto,SkontoPosto, Cijena, Ukupno - PorezIznos, rbr,0 AS CijenaNabava,-1 AS artikal,-1 AS IDArtikal, TBP, NULL, " _
												& "DodatniTekst, PorezIznos, FakturaArtikliProlazni.ID, KPD2025 " _
												 & "FROM FakturaArtikliProlazni WHERE IDFaktura = @ID ORDER BY rbr"
									End If
								End If

							End If

							' IznosPlusRabat is the header amount before discounts, rounded to 2
							' places. For example, Iznos 80.00, Rabat 15.00 and Popust 5.00 give
							' 100.00.
							row("IznosPlusRabat") = Math.Round(CDec(row("Iznos")) + CDec(row("Rabat")) + CDec(row("Popust")), 2)

						Else
							' Each linked delivery note becomes one row, in rbr order. The column
							' order matters because the row-filling code below copies Iznos,
							' Rabat, Ukupno, Porez and Sveukupno by position.
							sql = "SELECT Broj, Datum, Iznos, Rabat, Ukupno, Porez, Sveukupno, BrojDodatno FROM Fakturadostavnice INNER JOIN Dostavnice ON IDDostavnica = ID WHERE Fakturadostavnice.IDFaktura = @ID ORDER BY rbr"

						End If ' row("Dostavnice = 0)
						' In the retail system the line or delivery-note query is renamed too.
						' Replace is case-sensitive, so the pattern " Fakturadostavnice" must
						' match the lowercase d used in the delivery-note query. The leading
						' spaces limit each match to a table name.
						If _Sustav = Enumi.iSustav.Maloprodaja Then
							If row("Prolazna").ToString = "0" Then
								sql = sql.Replace(" Dostavnice", " DostavniceMalo")
								' Being a substring replace, this also turns FakturaArtikliIno
								' into FakturaArtikliMaloIno.
								sql = sql.Replace("FakturaArtikli", "FakturaArtikliMalo")
								sql = sql.Replace(" Fakturadostavnice", " FakturaMaloDostavnice")
							Else
								' Two patterns are needed. A leading space catches the table after
								' SELECT or FROM, and the trailing dot catches qualified names
								' that follow "(" inside ROUND, where no space precedes them.
								sql = sql.Replace(" FakturaArtikliProlazni", " FakturaArtikliMaloProlazni")
								sql = sql.Replace("FakturaArtikliProlazni.", "FakturaArtikliMaloProlazni.")
							End If
							' This catches JOIN Fakture and "= Fakture.ID"; IDFaktura has no space
							' before "Fakture", so it is left alone.
							sql = sql.Replace(" Fakture", " FaktureMalo")

						End If
						com.CommandText = sql
						reader = com.ExecuteReader

						' These four running sums are filled only for a retail-style print, one
						' invoice at a time. paSumUkupno is price times quantity before discounts,
						' paSumIznos the line totals, paApsolutRabat the rebate amounts times
						' quantity, and paApsolutSkonto the Popust values.
						Dim paSumUkupno As Decimal = 0

						Dim paApsolutRabat As Decimal = 0

						Dim paApsolutSkonto As Decimal = 0

						Dim paSumIznos As Decimal = 0

						With reader

							Do While .Read

								rowa = mTablicaArtikli.NewRow

								If CInt(row("Dostavnice")) = 0 Then    'mogu biti i artikli i dostavnice na fakturi

									If Not MaloprodajaIsipisRacun(bPredlozakFaktura, _Sustav) Then

										' This positional copy leaves the last three columns for
										' the by-name assignments after the branch. A stored-item
										' query has 21 columns, so indices 0 to 17 are copied and
										' DodatniTekst, PorezIznos and ID remain. A pass-through
										' query has 22, so DodatniTekst is copied as well and
										' PorezIznos, ID and KPD2025 remain.
										For cont1 = 0 To .FieldCount - 4

											rowa(cont1) = .Item(cont1)
										Next

										' Here MaloprodajnaCijena holds the line's tax amount.
										' Osnovica is Iznos less that amount, for example 125.00
										' minus 25.00 gives 100.00.
										rowa("MaloprodajnaCijena") = .Item("PorezIznos")

										rowa("Osnovica") = CDec(rowa("Iznos")) - CDec(rowa("MaloprodajnaCijena"))

									Else

										' The retail-style mapping is by name and position. Cijena
										' starts from the sixth column, which the queries select
										' as NabCijena, while NabCijena itself is later filled
										' from CijenaNabava.
										rowa("IDFakture") = .Item("IDFaktura")
										rowa("Sifra") = .Item(1)
										rowa("Naziv") = .Item(2)
										rowa("Mjera") = .Item(3)
										rowa("Kolicina") = .Item(4)
										rowa("Cijena") = .Item(5)


										rowa("TBP") = .Item("TBP")
										rowa("MaloprodajnaCijena") = .Item("PorezIznos")

										' When a tax group is present, the price is grossed up by
										' the rate. For example, Cijena 100.00 at PorezStopa 25
										' becomes 125.00.
										If Not IsDBNull(rowa("TBP")) Then
											rowa("Cijena") = CDec(rowa("Cijena")) + CDec(rowa("Cijena")) / 100 * CDec(.Item("PorezStopa"))
										End If


										rowa("RabatPosto") = .Item("RabatPosto")

										' RabatIznos is a per-unit amount. A 10 percent rebate on
										' 125.00 gives 12.50, so RabCijena is 112.50.
										rowa("RabatIznos") = CDec(rowa("Cijena")) / 100 * CDec(.Item("RabatPosto"))
										rowa("RabCijena") = CDec(rowa("Cijena")) - CDec(rowa("RabatIznos"))

										rowa("PopustPosto") = .Item("SkontoPosto")

										rowa("Iznos") = .Item("ArtikalUkupno")

										' Popust is derived as the gap between the discounted
										' gross and the stored line total. For example, RabCijena
										' 112.50, Kolicina 2 and Iznos 213.75 give 11.25. With no
										' skonto percentage it is 0.
										If CDec(rowa("PopustPosto")) <> 0 Then
											rowa("Popust") = Math.Round((CDec(rowa("RabCijena")) * CDec(rowa("Kolicina"))) - CDec(rowa("Iznos")), 2)
										Else
											rowa("Popust") = 0
										End If

										rowa("Osnovica") = CDec(rowa("Iznos")) - CDec(rowa("MaloprodajnaCijena"))

										rowa("NabCijena") = .Item("CijenaNabava")
										rowa("artikal") = .Item("artikal")
										rowa("IDArtikal") = .Item("IDArtikal")

										' Strict calculation rounds each contribution to
										' FakturaCijenaDecimala places, using
										' ZaokruzivanjeDecimala as the midpoint rule, before it is
										' summed. The other path sums unrounded values.
										If bOpcijeTvrtka.StriktnoRacunanje Then
											paSumUkupno = paSumUkupno + Math.Round(CDec(rowa("Cijena")) * CDec(rowa("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
											paSumIznos = paSumIznos + Math.Round(CDec(rowa("Iznos")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
											paApsolutRabat = paApsolutRabat + Math.Round(CDec(rowa("RabatIznos")) * CDec(rowa("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
											paApsolutSkonto = paApsolutSkonto + Math.Round(CDec(rowa("Popust")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
										Else
											paSumUkupno = paSumUkupno + CDec(rowa("Cijena")) * CDec(rowa("Kolicina"))
											paSumIznos = paSumIznos + CDec(rowa("Iznos"))
											paApsolutRabat = paApsolutRabat + CDec(rowa("RabatIznos")) * CDec(rowa("Kolicina"))
											paApsolutSkonto = paApsolutSkonto + CDec(rowa("Popust"))
										End If


									End If

									' The steps from here to KPD2025 apply to every invoice line,
									' whichever print style filled the row.
									rowa("PorezIznos") = .Item("PorezIznos")

									rowa("ID") = .Item("ID")
									rowa("Dodatno") = .Item("DodatniTekst")

									' Every line takes the invoice date from the header row.
									rowa("Datum") = row("Datum")

									' Stored lines look up KPD2025 from their item kind and item
									' ID. Pass-through lines carry it in the query.
									If row("Prolazna").ToString = "0" Then
										rowa("KPD2025") = kGlavna.DajKPD2025(CInt(rowa("artikal")), CInt(rowa("IDArtikal")))
									Else
										rowa("KPD2025") = .Item("KPD2025")
									End If

								Else    'ispis dostavnice u fakturi
									' Delivery-note totals go into item columns by position: Iznos
									' into Kolicina, Rabat into Cijena, Ukupno into RabatPosto,
									' Porez into RabatIznos and Sveukupno into RabCijena.
									rowa("IDFakture") = mIndexi(ii)
									rowa("Kolicina") = .Item(2)
									rowa("Cijena") = .Item(3)
									rowa("RabatPosto") = .Item(4)
									rowa("RabatIznos") = .Item(5)
									rowa("RabCijena") = .Item(6)

									rowa("Datum") = .Item("Datum")

									' Sifra shows the delivery-note number in the company's
									' numbering style. A NumeriranjeRacuna value other than 0, 1
									' or 2 leaves Sifra unset.
									Select Case bOpcijeTvrtka.NumeriranjeRacuna
										Case 0
											' The format "00#" pads to at least three digits: Broj
											' 5 gives "005" and Broj 1234 stays "1234". The slash
											' and four-digit year follow.
											rowa("Sifra") = Format(.Item("Broj"), "00#") & "/" & Format(.Item("Datum"), "yyyy")
										Case 1
											' This gives the year, a dash, the two-digit month and
											' the padded number, with no separator before the
											' number.
											rowa("Sifra") = Format(.Item("Datum"), "yyyy") & "-" & Format(.Item("Datum"), "MM") & Format(.Item("Broj"), "00#")
										Case 2
											' An empty custom pattern falls back to the case 0
											' format.
											If bOpcijeTvrtka.NumeriranjeCustomString.Length > 0 Then
												Dim ns As String = bOpcijeTvrtka.NumeriranjeCustomString

												' Each token includes its angle brackets, so "<G>"
												' never matches inside "<GG>" and the order of
												' replacements does not matter. The "%" prefix makes
												' a single-letter format a custom specifier rather
												' than a standard one.
												ns = ns.Replace("<G>", Format(.Item("Datum"), "%y"))
												ns = ns.Replace("<GG>", Format(.Item("Datum"), "yy"))
												ns = ns.Replace("<GGG>", Format(.Item("Datum"), "yyy"))
												ns = ns.Replace("<GGGG>", Format(.Item("Datum"), "yyyy"))

												ns = ns.Replace("<M>", Format(.Item("Datum"), "%M"))
												ns = ns.Replace("<MM>", Format(.Item("Datum"), "MM"))
												ns = ns.Replace("<MMM>", Format(.Item("Datum"), "MMM"))
												ns = ns.Replace("<MMMM>", Format(.Item("Datum"), "MMMM"))

												ns = ns.Replace("<D>", Format(.Item("Datum"), "%d"))
												ns = ns.Replace("<DD>", Format(.Item("Datum"), "dd"))
												ns = ns.Replace("<DDD>", Format(.Item("Datum"), "ddd"))
												ns = ns.Replace("<DDDD>", Format(.Item("Datum"), "dddd"))

												ns = ns.Replace("<B>", .Item("Broj").ToString)

												' Tokens of two or more Bs pad Broj to that many
												' digits, so <BBBB> with Broj 7 gives 0007. The loop
												' bound is the current pattern length.
												For cont2 = 1 To ns.Length - 1

													' On each pass, b gets cont2 + 1 Bs, and test1 gets
													' cont2 zeros followed by "#", giving a minimum
													' width of cont2 + 1 digits.
													Dim b As String = "<"
													Dim test1 As String

													For cont3 = 0 To cont2
														b &= "B"
													Next

													b &= ">"

													test1 = String.Empty

													For cont3 = 0 To cont2 - 1
														test1 &= "0"
													Next

													test1 &= "#"
													ns = ns.Replace(b, Format(.Item("Broj"), test1))

												Next

												' A NULL BrojDodatno empties only the <DODATNO>
												' token.
												If Not .Item("BrojDodatno") Is DBNull.Value Then
													ns = ns.Replace("<DODATNO>", .Item("BrojDodatno").ToString)
												Else
													ns = ns.Replace("<DODATNO>", String.Empty)
												End If

												rowa("Sifra") = ns
											Else
												rowa("Sifra") = Format(.Item("Broj"), "00#") & "/" & Format(.Item("Datum"), "yyyy")
											End If

									End Select
								End If

								' Only rows with a tax group get a tax name. Delivery-note rows
								' never set TBP, so they skip this step.
								If rowa("TBP").ToString.Length > 0 Then
									rowa("PorezNaziv") = kGlavna.DajPorezNaziv(rowa("TBP"))
								End If

								' The database rbr is overwritten by the call-wide counter, which
								' keeps line order unique across invoices.
								rowa("rbr") = vrmp
								vrmp += 1

								mTablicaArtikli.Rows.Add(rowa)
							Loop

							.Close()

						End With

						If _Sustav = Enumi.iSustav.Maloprodaja Then
							' Extra item data is attached for this invoice. The same command and
							' reader variable are handed on, so the reader here must already be
							' closed.
							PopuniArtikliDodatno(com, ArtikalDodatnoParent.FakturaMalo, mIndexi(ii), mTablicaArtikli, reader)
						Else
							PopuniArtikliDodatno(com, ArtikalDodatnoParent.Faktura, mIndexi(ii), mTablicaArtikli, reader)
						End If

						Dim resid As Decimal = 0

						' Reconciliation applies only to a retail-style print. There, the header
						' row's Ukupno is the reference the lines must add up to.
						If MaloprodajaIsipisRacun(bPredlozakFaktura, _Sustav) Then

							' If the same ID appears twice in mIndexi, two header rows match and
							' the whole reconciliation is skipped.
							rows = mTablica.Select("ID = " & mIndexi(ii).ToString)

							If rows.Length = 1 Then

								' Two checks are made: the line totals against the header Ukupno,
								' and the header Ukupno plus both discounts against the gross sum.
								If paSumIznos <> CDec(rows(0).Item("Ukupno")) _
							Or (CDec(rows(0).Item("Ukupno")) + paApsolutRabat + _
							paApsolutSkonto) <> paSumUkupno Then


									' The largest line by Iznos absorbs any difference. Because
									' the filter is by invoice ID, only this invoice's lines are
									' considered.
									Dim ru() As DataRow = mTablicaArtikli.Select("IDFakture = " & mIndexi(ii).ToString, "Iznos DESC")

									If ru.Length > 0 Then

										rowa = ru(0)

										' For example, with Ukupno 100.00, rebates of 10.00, no
										' skonto and paSumUkupno 109.99, the gap of 0.01 is added
										' to that line's Cijena and paSumUkupno becomes 110.00.
										If CDec(rows(0).Item("Ukupno")) + paApsolutRabat + paApsolutSkonto <> paSumUkupno Then

											If bOpcijeTvrtka.StriktnoRacunanje Then
												rowa("Cijena") = CDec(rowa("Cijena")) + Math.Round(CDec(rows(0).Item("Ukupno")) + paApsolutRabat + paApsolutSkonto - paSumUkupno, bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
												resid = Math.Round(CDec(rows(0).Item("Ukupno")) + paApsolutRabat + paApsolutSkonto - paSumUkupno, bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

											Else
												rowa("Cijena") = CDec(rowa("Cijena")) + (CDec(rows(0).Item("Ukupno")) + paApsolutRabat + paApsolutSkonto - paSumUkupno)
												resid = (CDec(rows(0).Item("Ukupno")) + paApsolutRabat + paApsolutSkonto - paSumUkupno)

											End If
											paSumUkupno = paSumUkupno + resid

										End If

										Dim rg As Integer = If(IsDBNull(rowa("TBP")), -1, CInt(rowa("TBP")))

										' The Iznos gap is always rounded with the company
										' decimals and midpoint rule, in strict mode or not.
										If CDec(rows(0).Item("Ukupno")) <> paSumIznos Then
											rowa("Iznos") = CDec(rowa("Iznos")) _
											+ Math.Round(CDec(rows(0).Item("Ukupno")) - paSumIznos, bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

										End If
									Else

										' When an invoice has no lines, a single correction row
										' carries the differences so the printed sums still match
										' the header.
										rowa = mTablicaArtikli.NewRow

										rowa("IDFakture") = mIndexi(ii)
										rowa("Sifra") = "---"
										rowa("Naziv") = "Korekcija - prenos iz veleprodaje"
										rowa("Mjera") = "---"
										rowa("Kolicina") = 1
										rowa("RabatPosto") = 0
										rowa("RabatIznos") = 0
										rowa("PopustPosto") = 0
										rowa("PopustIznos") = 0

										If CDec(rows(0).Item("Ukupno")) + paApsolutRabat + paApsolutSkonto + paApsolutSkonto <> paSumUkupno Then

											If bOpcijeTvrtka.StriktnoRacunanje Then
												rowa("Cijena") = Math.Round(CDec(rows(0).Item("Ukupno")) + paApsolutRabat + paApsolutSkonto - paSumUkupno, bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
											Else
												rowa("Cijena") = (CDec(rows(0).Item("Ukupno")) + paApsolutRabat + paApsolutSkonto - paSumUkupno)

											End If

											paSumUkupno = paSumUkupno + CDec(rowa("Cijena"))

										Else
											rowa("Cijena") = 0
										End If

										If CDec(rows(0).Item("Ukupno")) <> paSumIznos Then
											rowa("Iznos") = Math.Round(CDec(rows(0).Item("Ukupno")) - paSumIznos, bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
										Else
											rowa("Iznos") = 0
										End If

										rowa("TBP") = -1
										rowa("MaloprodajnaCijena") = 0
										rowa("RabCijena") = 0

										' Int32.MaxValue places this row after every renumbered
										' line when rows are ordered by rbr.
										rowa("rbr") = Int32.MaxValue
										rowa("NabCijena") = 0
										rowa("artikal") = -1
										rowa("IDArtikal") = -1

										mTablicaArtikli.Rows.Add(rowa)
									End If


								End If

								' For a retail-style print, the header's IznosPlusRabat, Rabat and
								' Popust are replaced by the line sums, whether or not a mismatch
								' was found.
								If CDec(rows(0).Item("IznosPlusRabat")) <> paSumUkupno Then
									rows(0).Item("IznosPlusRabat") = paSumUkupno
								End If

								If CDec(rows(0).Item("Rabat")) <> paApsolutRabat Then
									rows(0).Item("Rabat") = paApsolutRabat
								End If

								If CDec(rows(0).Item("Popust")) <> paApsolutSkonto Then
									rows(0).Item("Popust") = paApsolutSkonto
								End If


							End If
						End If

						' Delivery-note invoices get no tax summary here.
						If CInt(row("Dostavnice")) = 0 Then

							If Not _je_fiskalizacija Then

								' Stored tax rows are copied by position into mTablicaArtikli1, so
								' the column order must follow that table's layout.
								sql = "SELECT IDFaktura, IDPorez, Naziv, Osnovica, Iznos FROM FakturePorezi LEFT OUTER JOIN Porezi ON IDPorez = Porezi.ID WHERE IDFaktura =@ID"

								If _Sustav = Enumi.iSustav.Maloprodaja Then
									sql = sql.Replace("FakturePorezi", "FaktureMaloPorezi")
								End If
								com.CommandText = sql
								Dim ZapisPostoji As Boolean = False

								reader = com.ExecuteReader
								Dim row1 As DataRow

								With reader

									Do While .Read
										ZapisPostoji = True
										row1 = mTablicaArtikli1.NewRow
										For cont1 = 0 To .FieldCount - 1
											row1(cont1) = .Item(cont1)
										Next

										mTablicaArtikli1.Rows.Add(row1)

									Loop

									.Close()

								End With

								' When the invoice has no stored tax rows, RekapitulacijaPOreza
								' builds the summary instead.
								If Not ZapisPostoji Then
									RekapitulacijaPOreza(mIndexi(ii), row, MaloprodajaIsipisRacun(bPredlozakFaktura, _Sustav))
								End If

							Else
								' During fiscalization the summary is always rebuilt, never read
								' from FakturePorezi.
								RekapitulacijaPOreza(mIndexi(ii), row, MaloprodajaIsipisRacun(bPredlozakFaktura, _Sustav))
							End If
						End If
					Else
						reader.Close()
						Continue For
					End If

					' Tax-summary amounts use the same rate and direction rule as the header. When
					' IDValuta is empty, valutaManjaOdOsnovne keeps the value it had earlier in the call.
					If Not _IspisUOsnovnojValuti Then 'od vs

						If row("IDValuta").ToString.Length > 0 Then
							valutaManjaOdOsnovne = kGlavna.ValutaJeManjaOdOSnovne(CInt(row("IDValuta")))
						End If

						' For a delivery-note invoice no tax rows were added, so this range is
						' empty.
						For jj = porStart To mTablicaArtikli1.Rows.Count - 1

							If Not valutaManjaOdOsnovne Then
								' This uses the same factor as the header. For example, Osnovica
								' 750.00 at Tecaj 7.5 and TecajJedinica 1 becomes 100.00 when
								' dividing.
								mTablicaArtikli1.Rows(jj)("Osnovica") = Math.Round(CDec(mTablicaArtikli1.Rows(jj)("Osnovica")) _
																	  / (CDec(row("Tecaj")) / CDec(row("TecajJedinica"))), 2)

								mTablicaArtikli1.Rows(jj)("Porez") = Math.Round(CDec(mTablicaArtikli1.Rows(jj)("Porez")) _
																	 / (CDec(row("Tecaj")) / CDec(row("TecajJedinica"))), 2)
							Else
								mTablicaArtikli1.Rows(jj)("Osnovica") = Math.Round(CDec(mTablicaArtikli1.Rows(jj)("Osnovica")) _
																  * (CDec(row("Tecaj")) / CDec(row("TecajJedinica"))), 2)

								mTablicaArtikli1.Rows(jj)("Porez") = Math.Round(CDec(mTablicaArtikli1.Rows(jj)("Porez")) _
																	 * (CDec(row("Tecaj")) / CDec(row("TecajJedinica"))), 2)
							End If
						Next
					End If

				Next
				'oznaci artikle na fakturi koji imaju slike

				Dim t As String

				' The final pass runs over the lines of every invoice collected in this call.
				For jj = 0 To mTablicaArtikli.Rows.Count - 1
					t = mTablicaArtikli.Rows(jj)("artikal").ToString

					' Pass-through and correction rows carry artikal -1, and delivery-note rows
					' have none, so they match no branch below.
					If t = "2" Then   'normativi

						If bOpcijeTvrtka.SastavniceIspisDodatno Then
							If mTablicaArtikli.Rows(jj)("Dodatno").ToString.Length = 0 Then
								' Component text is appended after any existing extra text on a
								' new line. _Sustav + 3 and the line's ID are passed to the
								' lookup, together with the shared command.
								mTablicaArtikli.Rows(jj)("Dodatno") = "SASTAVNICA : " & kGlavna.PrintanjeNormativSastavnica(_Sustav + 3, mTablicaArtikli.Rows(jj)("ID"), com)
							Else
								mTablicaArtikli.Rows(jj)("Dodatno") = mTablicaArtikli.Rows(jj)("Dodatno").ToString & vbNewLine & "SASTAVNICA : " & kGlavna.PrintanjeNormativSastavnica(_Sustav + 3, mTablicaArtikli.Rows(jj)("ID"), com)

							End If
						End If

						If bPredlozakFaktura.FakturaArtikliSlika Then


							' An image is used only when exactly one matching record has one. The
							' invoice header then gets ImaSlike = 1 so the layout knows at least
							' one line shows an image.
							rows = kGlavna.TablicaNormativiPravi.Select("Slika IS NOT NULL AND ID =" & mTablicaArtikli.Rows(jj)("IDArtikal").ToString)

							If rows.Length = 1 Then
								mTablicaArtikli.Rows(jj)("Slika") = rows(0).Item("Slika")
								rows = mTablica.Select("ID =" & mTablicaArtikli.Rows(jj)("IDFakture").ToString)

								If rows.Length = 1 Then
									rows(0)("ImaSlike") = 1
								End If
							End If


						End If

					ElseIf t = "0" Then   'usluga

						If bPredlozakFaktura.FakturaArtikliSlika Then


							rows = kGlavna.TablaUsluge.Select("Slika IS NOT NULL AND ID =" & mTablicaArtikli.Rows(jj)("IDArtikal").ToString)

							If rows.Length = 1 Then
								mTablicaArtikli.Rows(jj)("Slika") = rows(0).Item("Slika")
								rows = mTablica.Select("ID =" & mTablicaArtikli.Rows(jj)("IDFakture").ToString)

								If rows.Length = 1 Then
									rows(0)("ImaSlike") = 1
								End If
							End If


						End If

					ElseIf t = "1" Then    'artikal

						If bPredlozakFaktura.FakturaArtikliSlika Then

							rows = kGlavna.TablaArtikli.Select("Slika IS NOT NULL AND ID =" & mTablicaArtikli.Rows(jj)("IDArtikal").ToString)

							If rows.Length = 1 Then
								mTablicaArtikli.Rows(jj)("Slika") = rows(0).Item("Slika")
								rows = mTablica.Select("ID =" & mTablicaArtikli.Rows(jj)("IDFakture").ToString)

								If rows.Length = 1 Then
									rows(0)("ImaSlike") = 1
								End If
							End If


						End If

					End If
				Next
				' This runs only after all invoices are loaded, so it sees the complete line
				' table.
				PopuniKataloski()

				' The Excel step runs last, after every other table change.
				If _JeExcel Then
					PostelajNabavneCijeneZaExcel()
				End If

			Catch ex As Exception

				' Errors are shown and not rethrown. The tables keep the rows added before the
				' failure, and the current invoice may be only partly converted.
				MsgBox(ex.Message)

			Finally

				' The connection closes even after an error.
				con.Close()

			End Try


		End Using



	End Function


End Class
