Imports System.Data.SqlClient
Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.DocumentObjectModel.Styles
Imports MigraDoc.RtfRendering
Imports MigraDoc.DocumentObjectModel.Tables
Imports MigraDoc.DocumentObjectModel.Fields
Imports MigraDoc.Rendering
Imports Microsoft.Win32


Imports System.Security.Cryptography


Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util
Imports NPOI.HSSF.Util
Imports System.Media
Imports ExcelExportLib
Imports ExcelExportLib.Data
Imports EVNOVIK.Samo.ExportLib


Partial Public Class Printanje
    Implements IDisposable

    Private _je_fiskalizacija As Boolean = False


#Region "POREZI"
    ''' <summary>
    ''' : Rekapitulacija izdanog dokumenta
    ''' </summary>
    Private Function RekapitulacijaPOreza(IDFakture As Integer, ByVal redak As DataRow, VrstaIspisMaloprodaja As Boolean) As Byte
        ' Adds one summary row per tax rate for invoice IDFakture to mTablicaArtikli1, built from
        ' its lines in mTablicaArtikli, and corrects redak("PDV"). Each call adds new per-rate
        ' rows, so rows left from an earlier call for the same invoice stay next to them.
        Dim Rekap5 As DataRow(), Osnovica5 As Decimal = 0, MPV5 As Decimal = 0, Porez5 As Decimal = 0, UkupnoPorez5 As Decimal = 0
        ' Every rate has the same five variables. The Rekap array is used first for the tax-table
        ' lookup and then for the invoice's lines. Osnovica and Porez hold one line's base and tax
        ' and are overwritten on each pass. MPV and UkupnoPorez are running totals that start at 0
        ' on every call. The 3% group is shared: both combined-rate blocks and the plain 3% block
        ' add into MPV3 and UkupnoPorez3. Rekap3 is also reused to find the 'P.N.P. 3%' summary
        ' row.
        Dim Rekap3 As DataRow(), Osnovica3 As Decimal = 0, MPV3 As Decimal = 0, Porez3 As Decimal = 0, UkupnoPorez3 As Decimal = 0
        ' The 23% and 25% groups are also written by the combined-rate blocks. By the time the
        ' plain 23% and 25% blocks run, their MPV, UkupnoPorez and Osnovica variables may already
        ' hold values.
        Dim Rekap23 As DataRow(), Osnovica23 As Decimal = 0, MPV23 As Decimal = 0, Porez23 As Decimal = 0, UkupnoPorez23 As Decimal = 0
        ' The 22% group is used only by its own block, since no combined rate builds on 22%.
        Dim Rekap22 As DataRow(), Osnovica22 As Decimal = 0, MPV22 As Decimal = 0, Porez22 As Decimal = 0, UkupnoPorez22 As Decimal = 0
        Dim Rekap25 As DataRow(), Osnovica25 As Decimal = 0, MPV25 As Decimal = 0, Porez25 As Decimal = 0, UkupnoPorez25 As Decimal = 0
        ' The 10%, 13% and 17% groups follow the plain pattern only, and their Osnovica variables
        ' are set nowhere but in their own loops.
        Dim Rekap10 As DataRow(), Osnovica10 As Decimal = 0, MPV10 As Decimal = 0, Porez10 As Decimal = 0, UkupnoPorez10 As Decimal = 0
        Dim Rekap13 As DataRow(), Osnovica13 As Decimal = 0, MPV13 As Decimal = 0, Porez13 As Decimal = 0, UkupnoPorez13 As Decimal = 0
        Dim Rekap17 As DataRow(), Osnovica17 As Decimal = 0, MPV17 As Decimal = 0, Porez17 As Decimal = 0, UkupnoPorez17 As Decimal = 0

        ' redakA is reused for every summary row added. Each NewRow call gives a fresh row, so
        ' assignments for a later row do not touch rows already added.
        Dim redakA As DataRow, Rekap72 As DataRow()
        ' Only the untaxed block uses these two. There is no tax total for untaxed lines.
        Dim OsnovicaNOTTaxed As Decimal = 0, MPVNotTaxed As Decimal = 0
        ' These hold the IDs of the tax rows found in kGlavna.TablaPorezi. Each is set inside the
        ' Try before any summing block reads it.
        Dim TBP3 As Integer, TBP23 As Integer, TBP13 As Integer, TBP10 As Integer, TBP5 As Integer, TBP17 As Integer
        Dim TBP25 As Integer, TBP22 = -1, TBP72 = -1, TBP23PNP3 = -1, TBP25PNP3 = -1
        Dim vATtEXT = "BEZ POREZA"


        ' Any exception ends the method silently, for example a DBNull that CDec cannot convert.
        ' Rows already added stay, and PDV is left unchanged.
        Try

            ' Each rate is looked up as the first tax row with that Stopa and Stopa1 0. An ID of
            ' -1 means the rate is not configured, and its block below is skipped.
            Rekap5 = kGlavna.TablaPorezi.Select("Stopa = 5 AND Stopa1 = 0")

            ' The ID comes back as Object and is converted implicitly to Integer. A DBNull or
            ' non-numeric ID throws, so the method ends before any summary row is added.
            If Rekap5.Length > 0 Then
                TBP5 = Rekap5(0)("ID")
            Else
                TBP5 = -1
            End If

            ' Only the first matching tax row is used. If the tax table holds two rows with Stopa
            ' 3 and Stopa1 0, lines pointing at the second row's ID match no block and are left
            ' out of every total and the PDV check.
            Rekap3 = kGlavna.TablaPorezi.Select("Stopa = 3 AND Stopa1 = 0")
            If Rekap3.Length > 0 Then
                TBP3 = Rekap3(0)("ID")
            Else
                TBP3 = -1
            End If


            ' The order of these lookups does not matter, because each only stores an ID. Only the
            ' order of the summing blocks further down affects the totals.
            Rekap22 = kGlavna.TablaPorezi.Select("Stopa = 22 AND Stopa1 = 0")
            If Rekap22.Length > 0 Then
                TBP22 = Rekap22(0)("ID")
            Else
                TBP22 = -1
            End If

            Rekap10 = kGlavna.TablaPorezi.Select("Stopa = 10 AND Stopa1 = 0")
            If Rekap10.Length > 0 Then
                TBP10 = Rekap10(0)("ID")
            Else
                TBP10 = -1
            End If

            Rekap13 = kGlavna.TablaPorezi.Select("Stopa = 13 AND Stopa1 = 0")
            If Rekap13.Length > 0 Then
                TBP13 = Rekap13(0)("ID")
            Else
                TBP13 = -1
            End If

            ''fakelna stopa za nemrave
            Rekap72 = kGlavna.TablaPorezi.Select("Stopa = 0 AND Stopa1 = 0")
            ' Stopa 0 with Stopa1 0 is the untaxed rate. Its Naziv replaces the default label and
            ' becomes the name of the untaxed summary row.
            If Rekap72.Length > 0 Then
                ' Lines must carry this ID in TBP to be summed as untaxed. A line whose TBP
                ' matches none of the IDs found here is left out of the summary altogether.
                TBP72 = Rekap72(0)("ID")
                vATtEXT = Rekap72(0)("Naziv").ToString
            Else
                TBP72 = -1
            End If

            ' Rekap23 and Rekap25 are reassigned just below for the combined rates. Only the IDs
            ' stored in TBP23 and TBP25 carry on from these lookups.
            Rekap23 = kGlavna.TablaPorezi.Select("Stopa = 23 AND Stopa1 = 0")
            If Rekap23.Length > 0 Then
                TBP23 = Rekap23(0)("ID")
            Else
                TBP23 = -1
            End If
            Rekap25 = kGlavna.TablaPorezi.Select("Stopa = 25 AND Stopa1 = 0")
            If Rekap25.Length > 0 Then
                TBP25 = Rekap25(0)("ID")
            Else
                TBP25 = -1
            End If
            Rekap17 = kGlavna.TablaPorezi.Select("Stopa = 17 AND Stopa1 = 0")
            If Rekap17.Length > 0 Then
                TBP17 = Rekap17(0)("ID")
            Else
                TBP17 = -1
            End If

            ' Stopa1 = 3 marks the combined rates, which add a 3% consumption tax to 23% or 25%.
            ' Their lines are split below into a 3% share and a 23% or 25% share.
            Rekap23 = kGlavna.TablaPorezi.Select("Stopa = 23 AND Stopa1 = 3")
            ' When the combined 23% block creates the 'P.N.P. 3%' row, this ID becomes its
            ' IDPorez.
            If Rekap23.Length > 0 Then
                TBP23PNP3 = Rekap23(0)("ID")
            Else
                TBP23PNP3 = -1
            End If
            Rekap25 = kGlavna.TablaPorezi.Select("Stopa = 25 AND Stopa1 = 3")
            If Rekap25.Length > 0 Then
                ' Stopa 25 with Stopa1 3 is the second combined rate. Even when both combined
                ' rates and the plain 3% rate are present, the name lookups keep a single 'P.N.P.
                ' 3%' row per invoice within one call.
                TBP25PNP3 = Rekap25(0)("ID")
            Else
                TBP25PNP3 = -1
            End If


            ' The two combined-rate blocks must run before the plain 3%, 23% and 25% blocks. MPV3,
            ' UkupnoPorez3, MPV23, UkupnoPorez23, MPV25 and UkupnoPorez25 are never reset, so the
            ' plain blocks add their lines on top of these running totals, and each summary row
            ' carries both shares.
            If TBP23PNP3 > -1 Then
                ' Lines are matched on invoice and TBP, the ID of the tax row. Wholesale reads the
                ' base from Iznos, retail from the Osnovica column.
                Rekap3 = mTablicaArtikli.Select("IDFakture = " & IDFakture.ToString & " AND TBP = " & TBP23PNP3.ToString)
                ' If the invoice has no combined 23% lines, no 'P.N.P. 3%' row is touched here,
                ' and the 3% and 23% totals stay at 0.
                If Rekap3.Length > 0 Then
                    ' The per-line variables are overwritten on every pass. Only the MPV and
                    ' UkupnoPorez totals accumulate.
                    For im As Integer = 0 To Rekap3.Length - 1
                        ' False selects the wholesale columns Iznos and MaloprodajnaCijena, and
                        ' True selects the retail Osnovica column. The same switch decides the
                        ' column in every block below.
                        If VrstaIspisMaloprodaja = False Then
                            ' Wholesale combined lines need both Iznos and MaloprodajnaCijena
                            ' filled, because either being DBNull stops the whole method at CDec.
                            Osnovica3 = CDec(Rekap3(im)("Iznos"))
                            ' The same base is recorded for both shares, so it is counted in MPV3
                            ' and again in MPV23. Iznos 100 adds 100 to each, and the 'P.N.P. 3%'
                            ' and 'PDV 23%' rows both show that base.
                            Osnovica23 = Osnovica3
                            Porez3 = Osnovica3 / 100 * 3
                            ' In wholesale the 23% part is what is left of Iznos plus
                            ' MaloprodajnaCijena after the base and the 3% part. Iznos 100 with
                            ' MaloprodajnaCijena 26 gives Porez3 3 and Porez23 23.
                            Porez23 = CDec(Rekap3(im)("Iznos")) + CDec(Rekap3(im)("MaloprodajnaCijena")) - Porez3 - Osnovica3

                            MPV3 = MPV3 + Osnovica3
                            MPV23 = MPV23 + Osnovica23
                            ' Iznos cancels out of the Porez23 formula, so each wholesale line
                            ' adds MaloprodajnaCijena minus its 3% share to UkupnoPorez23. If
                            ' MaloprodajnaCijena is below the 3% share, the result is negative and
                            ' lowers the total.
                            UkupnoPorez3 = UkupnoPorez3 + Porez3
                            UkupnoPorez23 = UkupnoPorez23 + Porez23
                        Else
                            ' In retail only the Osnovica column is read, so MaloprodajnaCijena
                            ' plays no part in this branch.
                            Osnovica3 = CDec(Rekap3(im)("Osnovica"))
                            Osnovica23 = Osnovica3

                            ' In retail both parts are taken from the same base. An Osnovica of
                            ' 200 gives Porez3 6 and Porez23 46.
                            Dim Faktor As Decimal = Osnovica3 / 100
                            Porez3 = Faktor * 3
                            Porez23 = Faktor * 23

                            MPV3 = MPV3 + Osnovica3
                            MPV23 = MPV23 + Osnovica23
                            UkupnoPorez3 = UkupnoPorez3 + Porez3
                            UkupnoPorez23 = UkupnoPorez23 + Porez23
                        End If
                    Next

                    ' If a 'P.N.P. 3%' row already exists for this invoice, its figures are
                    ' overwritten with the running 3% totals. Otherwise a new row named 'P.N.P.
                    ' 3%' is added.
                    Rekap3 = mTablicaArtikli1.Select("Naziv = 'P.N.P. 3%' AND IDFakture = " & IDFakture.ToString)
                    ' The lookup filters by name and invoice. The row must keep the exact name
                    ' 'P.N.P. 3%' so that the 25% combined block and the plain 3% block can find
                    ' and update it.
                    If Rekap3.Length = 0 Then
                        redakA = mTablicaArtikli1.NewRow
                        redakA("IDFakture") = IDFakture
                        redakA("IDPorez") = TBP23PNP3
                        redakA("Naziv") = "P.N.P. 3%"
                        redakA("Osnovica") = MPV3
                        redakA("Porez") = UkupnoPorez3
                        mTablicaArtikli1.Rows.Add(redakA)
                    Else
                        ' Only Osnovica and Porez are overwritten, so IDPorez keeps the value set
                        ' by whichever block created the row. MPV3 is a running total, so writing
                        ' it again replaces the old figure rather than adding to it.
                        Rekap3(0)("Osnovica") = MPV3
                        Rekap3(0)("Porez") = UkupnoPorez3
                    End If
                End If
            End If

            ' This runs after the combined 23% block, and MPV3 and UkupnoPorez3 keep growing
            ' across both blocks.
            If TBP25PNP3 > -1 Then
                Rekap25 = mTablicaArtikli.Select("IDFakture = " & IDFakture.ToString & " AND TBP = " & TBP25PNP3.ToString)
                If Rekap25.Length > 0 Then
                    For im As Integer = 0 To Rekap25.Length - 1
                        If VrstaIspisMaloprodaja = False Then

                            Osnovica3 = CDec(Rekap25(im)("Iznos"))
                            ' The base goes into MPV25 as well as MPV3, just as the 23% combined
                            ' base goes into both MPV3 and MPV23.
                            Osnovica25 = Osnovica3
                            Porez3 = Osnovica3 / 100 * 3
                            ' As with 23%, the 25% share is Iznos plus MaloprodajnaCijena, less
                            ' the base and the 3% share. Iznos 100 with MaloprodajnaCijena 28
                            ' gives Porez3 3 and Porez25 25.
                            Porez25 = CDec(Rekap25(im)("Iznos")) + CDec(Rekap25(im)("MaloprodajnaCijena")) - Porez3 - Osnovica3

                            MPV3 = MPV3 + Osnovica3
                            MPV25 = MPV25 + Osnovica25
                            UkupnoPorez3 = UkupnoPorez3 + Porez3
                            UkupnoPorez25 = UkupnoPorez25 + Porez25
                        Else
                            Osnovica3 = CDec(Rekap25(im)("Osnovica"))
                            Osnovica25 = Osnovica3
                            Dim Faktor As Decimal = Osnovica3 / 100
                            Porez3 = Faktor * 3
                            ' Retail example: an Osnovica of 200 gives a Faktor of 2, Porez3 6 and
                            ' Porez25 50.
                            Porez25 = Faktor * 25

                            MPV3 = MPV3 + Osnovica3
                            MPV25 = MPV25 + Osnovica25
                            UkupnoPorez3 = UkupnoPorez3 + Porez3
                            UkupnoPorez25 = UkupnoPorez25 + Porez25
                        End If
                    Next

                    ' MPV3 and UkupnoPorez3 still hold the 23% combined lines, so the row added or
                    ' updated here carries the 3% share of both combined rates.
                    Rekap3 = mTablicaArtikli1.Select("Naziv = 'P.N.P. 3%' AND IDFakture = " & IDFakture.ToString)
                    ' The name lookup is repeated because the 23% block may or may not have
                    ' created the row, depending on whether the invoice had combined 23% lines.
                    If Rekap3.Length = 0 Then
                        redakA = mTablicaArtikli1.NewRow
                        redakA("IDFakture") = IDFakture
                        ' IDPorez becomes TBP25PNP3 only when no combined 23% line created the row
                        ' first. Otherwise the existing row keeps TBP23PNP3.
                        redakA("IDPorez") = TBP25PNP3
                        redakA("Naziv") = "P.N.P. 3%"
                        redakA("Osnovica") = MPV3
                        redakA("Porez") = UkupnoPorez3
                        mTablicaArtikli1.Rows.Add(redakA)
                    Else
                        Rekap3(0)("Osnovica") = MPV3
                        Rekap3(0)("Porez") = UkupnoPorez3
                    End If
                End If
            End If


            ' Plain 3% lines add onto totals that may already hold the 3% share of combined lines.
            If TBP3 > -1 Then
                Rekap3 = mTablicaArtikli.Select("IDFakture = " & IDFakture.ToString & " AND TBP = " & TBP3.ToString)
                ' With no plain 3% lines for this invoice, any 'P.N.P. 3%' row from the combined
                ' blocks stays exactly as they wrote it.
                If Rekap3.Length > 0 Then
                    For im As Integer = 0 To Rekap3.Length - 1
                        If VrstaIspisMaloprodaja = False Then
                            Osnovica3 = CDec(Rekap3(im)("Iznos"))
                            ' Decimal arithmetic keeps every digit. 45.50 / 100 * 3 adds 1.365,
                            ' and rounding happens only in the final PDV check.
                            Porez3 = Osnovica3 / 100 * 3

                            MPV3 = MPV3 + Osnovica3
                            UkupnoPorez3 = UkupnoPorez3 + Porez3
                        Else
                            Osnovica3 = CDec(Rekap3(im)("Osnovica"))
                            Porez3 = Osnovica3 / 100 * 3

                            MPV3 = MPV3 + Osnovica3
                            UkupnoPorez3 = UkupnoPorez3 + Porez3

                        End If
                    Next

                    ' This row's base and tax also include any 3% share gathered in the
                    ' combined-rate blocks above, not only the lines with TBP3.
                    Rekap3 = mTablicaArtikli1.Select("Naziv = 'P.N.P. 3%' AND IDFakture = " & IDFakture.ToString)
                    ' A new row here gets IDPorez TBP3 only when neither combined block created
                    ' one for this invoice.
                    If Rekap3.Length = 0 Then
                        redakA = mTablicaArtikli1.NewRow
                        redakA("IDFakture") = IDFakture
                        redakA("IDPorez") = TBP3
                        redakA("Naziv") = "P.N.P. 3%"
                        redakA("Osnovica") = MPV3
                        redakA("Porez") = UkupnoPorez3
                        mTablicaArtikli1.Rows.Add(redakA)
                    Else
                        Rekap3(0)("Osnovica") = MPV3
                        Rekap3(0)("Porez") = UkupnoPorez3
                    End If
                End If
            End If

            ' No other block writes MPV10 or UkupnoPorez10, so the 10% row reflects only lines
            ' whose TBP is the 10% ID.
            If TBP10 > -1 Then
                Rekap10 = mTablicaArtikli.Select("IDFakture = " & IDFakture.ToString & " AND TBP = " & TBP10.ToString)
                If Rekap10.Length > 0 Then
                    For im As Integer = 0 To Rekap10.Length - 1
                        If VrstaIspisMaloprodaja = False Then
                            Osnovica10 = CDec(Rekap10(im)("Iznos"))
                            ' Wholesale tax is a share of Iznos, so Iznos 80 gives 8. In retail,
                            ' Osnovica 80 also gives 8; the two modes differ only in which column
                            ' holds the base.
                            Porez10 = Osnovica10 / 100 * 10

                            MPV10 = MPV10 + Osnovica10
                            UkupnoPorez10 = UkupnoPorez10 + Porez10
                        Else
                            Osnovica10 = CDec(Rekap10(im)("Osnovica"))
                            Porez10 = Osnovica10 / 100 * 10

                            MPV10 = MPV10 + Osnovica10
                            UkupnoPorez10 = UkupnoPorez10 + Porez10
                        End If
                    Next

                    ' No lookup of an existing row is made here. Each call therefore adds a new
                    ' 'PDV 10%' row, even if one for this invoice is already in mTablicaArtikli1.
                    redakA = mTablicaArtikli1.NewRow
                    redakA("IDFakture") = IDFakture
                    redakA("IDPorez") = TBP10
                    redakA("Naziv") = "PDV 10%"
                    ' MPV10 is the summed base of the invoice's 10% lines, and UkupnoPorez10 is
                    ' their unrounded summed tax.
                    redakA("Osnovica") = MPV10
                    redakA("Porez") = UkupnoPorez10
                    mTablicaArtikli1.Rows.Add(redakA)
                ElseIf (Osnovica10 > 0) Then
                    redakA = mTablicaArtikli1.NewRow
                    redakA("IDFakture") = IDFakture
                    redakA("IDPorez") = TBP10
                    redakA("Naziv") = "PDV 10%"
                    redakA("Osnovica") = MPV10
                    redakA("Porez") = UkupnoPorez10
                    mTablicaArtikli1.Rows.Add(redakA)
                End If
            End If


            ' 13% follows the 10% pattern exactly, reading the same columns and always adding a
            ' new row when lines exist.
            If TBP13 > -1 Then
                Rekap13 = mTablicaArtikli.Select("IDFakture = " & IDFakture.ToString & " AND TBP = " & TBP13.ToString)
                If Rekap13.Length > 0 Then
                    For im As Integer = 0 To Rekap13.Length - 1
                        If VrstaIspisMaloprodaja = False Then
                            Osnovica13 = CDec(Rekap13(im)("Iznos"))
                            Porez13 = Osnovica13 / 100 * 13

                            MPV13 = MPV13 + Osnovica13
                            UkupnoPorez13 = UkupnoPorez13 + Porez13
                        Else
                            Osnovica13 = CDec(Rekap13(im)("Osnovica"))
                            Porez13 = Osnovica13 / 100 * 13

                            MPV13 = MPV13 + Osnovica13
                            UkupnoPorez13 = UkupnoPorez13 + Porez13
                        End If
                    Next

                    redakA = mTablicaArtikli1.NewRow
                    redakA("IDFakture") = IDFakture
                    redakA("IDPorez") = TBP13
                    redakA("Naziv") = "PDV 13%"
                    redakA("Osnovica") = MPV13
                    redakA("Porez") = UkupnoPorez13
                    mTablicaArtikli1.Rows.Add(redakA)
                ElseIf (Osnovica13 > 0) Then
                    redakA = mTablicaArtikli1.NewRow
                    redakA("IDFakture") = IDFakture
                    redakA("IDPorez") = TBP13
                    redakA("Naziv") = "PDV 13%"
                    redakA("Osnovica") = MPV13
                    redakA("Porez") = UkupnoPorez13
                    mTablicaArtikli1.Rows.Add(redakA)
                End If
            End If


            ' The 5%, 17% and other plain blocks share this pattern. Their order among the plain
            ' blocks decides only the order in which rows appear in mTablicaArtikli1.
            If TBP5 > -1 Then
                Rekap5 = mTablicaArtikli.Select("IDFakture = " & IDFakture.ToString & " AND TBP = " & TBP5.ToString)
                If Rekap5.Length > 0 Then
                    For im As Integer = 0 To Rekap5.Length - 1
                        If VrstaIspisMaloprodaja = False Then
                            Osnovica5 = CDec(Rekap5(im)("Iznos"))
                            Porez5 = Osnovica5 / 100 * 5

                            MPV5 = MPV5 + Osnovica5
                            UkupnoPorez5 = UkupnoPorez5 + Porez5
                        Else
                            Osnovica5 = CDec(Rekap5(im)("Osnovica"))
                            Porez5 = Osnovica5 / 100 * 5

                            MPV5 = MPV5 + Osnovica5
                            UkupnoPorez5 = UkupnoPorez5 + Porez5
                        End If
                    Next

                    redakA = mTablicaArtikli1.NewRow
                    redakA("IDFakture") = IDFakture
                    redakA("IDPorez") = TBP5
                    redakA("Naziv") = "PDV 5%"
                    redakA("Osnovica") = MPV5
                    redakA("Porez") = UkupnoPorez5
                    mTablicaArtikli1.Rows.Add(redakA)
                ElseIf (Osnovica5 > 0) Then
                    redakA = mTablicaArtikli1.NewRow
                    redakA("IDFakture") = IDFakture
                    redakA("IDPorez") = TBP5
                    redakA("Naziv") = "PDV 5%"
                    redakA("Osnovica") = MPV5
                    redakA("Porez") = UkupnoPorez5
                    mTablicaArtikli1.Rows.Add(redakA)
                End If
            End If

            If TBP17 > -1 Then
                Rekap17 = mTablicaArtikli.Select("IDFakture = " & IDFakture.ToString & " AND TBP = " & TBP17.ToString)
                If Rekap17.Length > 0 Then
                    For im As Integer = 0 To Rekap17.Length - 1
                        If VrstaIspisMaloprodaja = False Then
                            Osnovica17 = CDec(Rekap17(im)("Iznos"))
                            Porez17 = Osnovica17 / 100 * 17

                            MPV17 = MPV17 + Osnovica17
                            UkupnoPorez17 = UkupnoPorez17 + Porez17
                        Else
                            Osnovica17 = CDec(Rekap17(im)("Osnovica"))
                            Porez17 = Osnovica17 / 100 * 17

                            MPV17 = MPV17 + Osnovica17
                            UkupnoPorez17 = UkupnoPorez17 + Porez17
                        End If
                    Next

                    redakA = mTablicaArtikli1.NewRow
                    redakA("IDFakture") = IDFakture
                    redakA("IDPorez") = TBP17
                    redakA("Naziv") = "PDV 17%"
                    redakA("Osnovica") = MPV17
                    redakA("Porez") = UkupnoPorez17
                    mTablicaArtikli1.Rows.Add(redakA)
                ElseIf (Osnovica17 > 0) Then
                    redakA = mTablicaArtikli1.NewRow
                    redakA("IDFakture") = IDFakture
                    redakA("IDPorez") = TBP17
                    redakA("Naziv") = "PDV 17%"
                    redakA("Osnovica") = MPV17
                    redakA("Porez") = UkupnoPorez17
                    mTablicaArtikli1.Rows.Add(redakA)
                End If
            End If

            ' Plain 23% lines add onto MPV23 and UkupnoPorez23, which may already hold the 23%
            ' share of combined lines. For example, a combined line with Iznos 100 and
            ' MaloprodajnaCijena 26, plus a plain line with Iznos 50, gives a base of 150 and a
            ' tax of 23 + 11.5 = 34.5, all on one 'PDV 23%' row.
            If TBP23 > -1 Then
                Rekap23 = mTablicaArtikli.Select("IDFakture = " & IDFakture.ToString & " AND TBP = " & TBP23.ToString)
                If Rekap23.Length > 0 Then
                    For im As Integer = 0 To Rekap23.Length - 1
                        If VrstaIspisMaloprodaja = False Then
                            Osnovica23 = CDec(Rekap23(im)("Iznos"))
                            Porez23 = Osnovica23 / 100 * 23

                            MPV23 = MPV23 + Osnovica23
                            UkupnoPorez23 = UkupnoPorez23 + Porez23
                        Else
                            Osnovica23 = CDec(Rekap23(im)("Osnovica"))
                            Porez23 = Osnovica23 / 100 * 23

                            MPV23 = MPV23 + Osnovica23
                            UkupnoPorez23 = UkupnoPorez23 + Porez23
                        End If
                    Next

                    redakA = mTablicaArtikli1.NewRow
                    redakA("IDFakture") = IDFakture
                    redakA("IDPorez") = TBP23
                    redakA("Naziv") = "PDV 23%"
                    redakA("Osnovica") = MPV23
                    redakA("Porez") = UkupnoPorez23
                    mTablicaArtikli1.Rows.Add(redakA)
                ElseIf (Osnovica23 > 0) Then
                    redakA = mTablicaArtikli1.NewRow
                    redakA("IDFakture") = IDFakture
                    redakA("IDPorez") = TBP23
                    redakA("Naziv") = "PDV 23%"
                    redakA("Osnovica") = MPV23
                    redakA("Porez") = UkupnoPorez23
                    mTablicaArtikli1.Rows.Add(redakA)
                End If
            End If

            ' As with 23%, MPV25 and UkupnoPorez25 may already hold the 25% share of combined
            ' lines before this block adds the plain ones.
            If TBP25 > -1 Then
                Rekap25 = mTablicaArtikli.Select("IDFakture = " & IDFakture.ToString & " AND TBP = " & TBP25.ToString)
                If Rekap25.Length > 0 Then
                    For im As Integer = 0 To Rekap25.Length - 1
                        If VrstaIspisMaloprodaja = False Then
                            Osnovica25 = CDec(Rekap25(im)("Iznos"))
                            Porez25 = Osnovica25 / 100 * 25

                            MPV25 = MPV25 + Osnovica25
                            UkupnoPorez25 = UkupnoPorez25 + Porez25
                        Else
                            Osnovica25 = CDec(Rekap25(im)("Osnovica"))
                            Porez25 = Osnovica25 / 100 * 25

                            MPV25 = MPV25 + Osnovica25
                            UkupnoPorez25 = UkupnoPorez25 + Porez25
                        End If
                    Next

                    redakA = mTablicaArtikli1.NewRow
                    redakA("IDFakture") = IDFakture
                    redakA("IDPorez") = TBP25
                    redakA("Naziv") = "PDV 25%"
                    redakA("Osnovica") = MPV25
                    redakA("Porez") = UkupnoPorez25
                    mTablicaArtikli1.Rows.Add(redakA)
                ElseIf (Osnovica25 > 0) Then
                    redakA = mTablicaArtikli1.NewRow
                    redakA("IDFakture") = IDFakture
                    redakA("IDPorez") = TBP25
                    redakA("Naziv") = "PDV 25%"
                    redakA("Osnovica") = MPV25
                    redakA("Porez") = UkupnoPorez25
                    mTablicaArtikli1.Rows.Add(redakA)
                End If
            End If

            ' 22% is summed only from its own lines, since no combined rate adds into MPV22 or
            ' UkupnoPorez22.
            If TBP22 > -1 Then
                Rekap22 = mTablicaArtikli.Select("IDFakture = " & IDFakture.ToString & " AND TBP = " & TBP22.ToString)
                If Rekap22.Length > 0 Then
                    For im As Integer = 0 To Rekap22.Length - 1
                        If VrstaIspisMaloprodaja = False Then
                            Osnovica22 = CDec(Rekap22(im)("Iznos"))
                            Porez22 = Osnovica22 / 100 * 22

                            MPV22 = MPV22 + Osnovica22
                            UkupnoPorez22 = UkupnoPorez22 + Porez22
                        Else
                            Osnovica22 = CDec(Rekap22(im)("Osnovica"))
                            Porez22 = Osnovica22 / 100 * 22

                            MPV22 = MPV22 + Osnovica22
                            UkupnoPorez22 = UkupnoPorez22 + Porez22
                        End If
                    Next

                    redakA = mTablicaArtikli1.NewRow
                    redakA("IDFakture") = IDFakture
                    redakA("IDPorez") = TBP22
                    redakA("Naziv") = "PDV 22%"
                    redakA("Osnovica") = MPV22
                    redakA("Porez") = UkupnoPorez22
                    mTablicaArtikli1.Rows.Add(redakA)
                ElseIf (Osnovica22 > 0) Then
                    redakA = mTablicaArtikli1.NewRow
                    redakA("IDFakture") = IDFakture
                    redakA("IDPorez") = TBP22
                    redakA("Naziv") = "PDV 22%"
                    redakA("Osnovica") = MPV22
                    redakA("Porez") = UkupnoPorez22
                    mTablicaArtikli1.Rows.Add(redakA)
                End If
            End If

            ' The untaxed block runs last, so its row comes after all taxed rows for this call in
            ' mTablicaArtikli1.
            If TBP72 > -1 Then
                Rekap72 = mTablicaArtikli.Select("IDFakture = " & IDFakture.ToString & " AND TBP = " & TBP72.ToString)
                ' No untaxed row is added when the invoice has no lines with the untaxed ID.
                If Rekap72.Length > 0 Then
                    For im As Integer = 0 To Rekap72.Length - 1
                        If VrstaIspisMaloprodaja = False Then
                            OsnovicaNOTTaxed = CDec(Rekap72(im)("Iznos"))
                        Else
                            ' Retail untaxed bases are rounded per line before summing. Wholesale
                            ' Iznos is added as it is.
                            OsnovicaNOTTaxed = Math.Round(CDec(Rekap72(im)("Osnovica")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        End If
                        ' Retail example with 2 decimals: bases 1.005 and 2.004 become 1.00 or
                        ' 1.01 (by ZaokruzivanjeDecimala) and 2.00 before adding, giving 3.00 or
                        ' 3.01.
                        MPVNotTaxed = MPVNotTaxed + OsnovicaNOTTaxed
                    Next

                    redakA = mTablicaArtikli1.NewRow
                    redakA("IDFakture") = IDFakture
                    redakA("IDPorez") = TBP72
                    redakA("Naziv") = vATtEXT
                    redakA("Osnovica") = MPVNotTaxed
                    ' Untaxed rows always carry zero tax and are left out of the PDV check below.
                    redakA("Porez") = 0
                    mTablicaArtikli1.Rows.Add(redakA)


                End If
            End If
            ' Only the summed taxes are compared, rounded to FakturaCijenaDecimala places with
            ' ZaokruzivanjeDecimala as the midpoint mode. The untaxed base plays no part. Per-line
            ' taxes stay unrounded until here, so a base of 33.33 at 3% adds 0.9999, not 1.00. The
            ' invoice's PDV is overwritten only when the rounded sum differs.
            If CDec(Math.Round(UkupnoPorez3 + UkupnoPorez5 + UkupnoPorez22 + UkupnoPorez23 + UkupnoPorez10 + UkupnoPorez13 + UkupnoPorez17 + UkupnoPorez25, bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)) <> CDec(redak("PDV")) Then
                ' redak is the caller's row, so the new PDV is visible to the caller. For example,
                ' with 2 decimals, UkupnoPorez3 0.9999 and UkupnoPorez25 12.50 sum to 13.4999,
                ' which rounds to 13.50. A PDV of 13.49 is then replaced by 13.50.
                redak("PDV") = CDec(Math.Round(UkupnoPorez3 + UkupnoPorez5 + UkupnoPorez22 + UkupnoPorez10 + UkupnoPorez23 + UkupnoPorez17 + UkupnoPorez13 + UkupnoPorez25, bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala))
            End If
        Catch ex As Exception
        End Try

    End Function

#End Region

#Region "IDisposable Support"
    ''' <summary>
    ''' The flag is set True after the first Dispose call, even when both tables were Nothing.
    ''' </summary>
    Private disposedValue As Boolean = False ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The flag makes repeated calls do nothing. Only mTablica and mTablicaArtikli are disposed
        ' here.
        If Not Me.disposedValue Then
            ' The disposing argument is not checked, so the tables are disposed the same way
            ' whichever value it has.
            If mTablica IsNot Nothing Then mTablica.Dispose()
            If mTablicaArtikli IsNot Nothing Then mTablicaArtikli.Dispose()
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' This tells the runtime not to run a finalizer for this object, because disposal has
        ' already been done through Dispose(True).
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
