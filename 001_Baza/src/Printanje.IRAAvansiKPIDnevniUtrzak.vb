' Builds the DataTables that feed printed reports: the year's advance invoices with their tax
' breakdown, a ledger of incoming and outgoing invoices, daily takings split by payment method,
' and a profit table. Each public entry point stores its date range and flags in class fields,
' calls an Inicijaliziraj method that replaces mTablica with a freshly shaped table, and then
' calls a Popuni method that clears mTablica, mTablicaArtikli and mTablicaArtikli1 and refills
' them from SQLite. The fill methods read those fields, so the fields must be set before each
' call. Errors are shown in a message box and not rethrown, so a failed fill leaves only the rows
' added before the failure. Option Compare Text makes the = string comparisons below
' case-insensitive.
Option Compare Text
Imports System.Data.SQLite
Imports System.Text.RegularExpressions
Imports MigraDoc.DocumentObjectModel.Tables
Imports MigraDoc.RtfRendering
Imports System.Text
Imports PdfSharp.Pdf
Imports System.Drawing.Printing
Imports MigraDoc.Rendering.Printing
Imports MigraDoc.Rendering
Imports System.ComponentModel
Imports PdfSharp
Imports MigraDoc.DocumentObjectModel
Partial Public Class Printanje
    Implements IDisposable


    ''' <summary>
    ''' Fills mTablica with one row per advance invoice of the year of _DatumOd, with cancellations
    ''' as separate negative rows. It fills mTablicaArtikli with the tax lines of those invoices and
    ''' mTablicaArtikli1 with each distinct tax. No Inicijaliziraj call precedes it here, so all
    ''' three tables must already have their columns.
    ''' </summary>
    Private Function PopuniIRAAvansi() As Byte
        Using cn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                ' Only rows are dropped and columns are kept, so the column layout that the
                ' positional copies below rely on survives between runs.
                If mTablica IsNot Nothing Then mTablica.Rows.Clear()
                If mTablicaArtikli IsNot Nothing Then mTablicaArtikli.Rows.Clear()
                If mTablicaArtikli1 IsNot Nothing Then mTablicaArtikli1.Rows.Clear()
                cn.Open()
                Dim cm As New SQLiteCommand(String.Empty, cn)
                Dim row As DataRow = Nothing
                Dim row1 As DataRow = Nothing
                With cm.Parameters
                    .Clear()
                    ' @DatumOd is the only parameter, and both queries compare only its year.
                    ' DatumOd 15.3.2023 therefore selects all of 2023.
                    .AddWithValue("@DatumOd", _DatumOd)
                End With
                ' FiskalniBroj joins Broj with "/unit/device" from the fiscal record. In SQLite,
                ' || with a NULL subquery result yields NULL, so invoices without a fiscal record
                ' get an empty FiskalniBroj, which is tested further down.
                Dim strSQL As String = "SELECT AvansRacun.Broj AS Broj, AvansRacun.Datum As Datum, Naziv, Mjesto, MB, OIB, AvansRacun.Sveukupno, AvansRacun.ID, 0 AS Storno, AvansRacun.Broj || (SELECT '/' || PoslovnaJedinica || '/' || NaplatniUredjaj FROM FiskalizacijaRacuni WHERE VrstaRacun = 2 AND IDRacun= AvansRacun.ID) AS FiskalniBroj , AvansRacun.BrojDodatno, AvansRacun.Komentar FROM AvansRacun INNER JOIN Ponude ON AvansRacun.IDPonuda = Ponude.ID LEFT OUTER JOIN Partneri ON Ponude.Partner = Partneri.ID WHERE strftime('%Y',AvansRacun.Datum) = strftime('%Y',@DatumOd) AND (AvansRacun.storno = 0 OR StornoREF IS NOT NULL OR  AvansRacun.ID IN (SELECT StornoREF FROM AvansRacun WHERE StornoREF IS NOT NULL))"
                ' The filter text is appended right after IN, so it must already be a
                ' parenthesised list such as "(3,7)". The same filter is applied to both halves of
                ' the UNION.
                If _StrPartneriDugujeFilter.Length > 0 Then
                    strSQL &= " AND Ponude.Partner IN" & _StrPartneriDugujeFilter
                End If
                ' The second half adds the cancellations themselves. They are dated by
                ' StornoDatum, carry the negated total and have Storno = 1, so a cancellation
                ' counts in the year it was made.
                strSQL &= " UNION SELECT AvansRacun.Broj, AvansRacun.StornoDatum, Naziv, Mjesto, MB, OIB, 0-AvansRacun.Sveukupno, AvansRacun.ID,AvansRacun.Storno AS Storno, AvansRacun.Broj || (SELECT '/' || PoslovnaJedinica || '/' || NaplatniUredjaj FROM FiskalizacijaRacuni WHERE VrstaRacun = 2 AND IDRacun= AvansRacun.ID) AS FiskalniBroj , AvansRacun.BrojDodatno, AvansRacun.Komentar FROM AvansRacun INNER JOIN Ponude ON AvansRacun.IDPonuda = Ponude.ID  LEFT OUTER JOIN Partneri ON Ponude.Partner = Partneri.ID WHERE AvansRacun.Storno = 1 AND strftime('%Y',AvansRacun.StornoDatum) = strftime('%Y',@DatumOd) AND StornoREF IS NULL "

                If _StrPartneriDugujeFilter.Length > 0 Then
                    strSQL &= " AND Ponude.Partner IN" & _StrPartneriDugujeFilter
                End If

                ' ORDER BY applies to the whole UNION and uses the first half's column names, so
                ' cancellation rows are sorted by their StornoDatum.
                strSQL &= "ORDER BY Datum, Broj"

                ' Holds the year conditions of both halves as subquery text, without the partner
                ' filter, so the tax lines cover every advance invoice of the year. It reuses
                ' @DatumOd, which is still set on cm.
                Dim strIDRacuni As String = "SELECT ID FROM AvansRacun WHERE strftime('%Y',AvansRacun.Datum) = strftime('%Y',@DatumOd) AND (AvansRacun.storno = 0 OR StornoREF IS NOT NULL OR  AvansRacun.ID IN (SELECT StornoREF FROM AvansRacun WHERE StornoREF IS NOT NULL)) UNION SELECT AvansRacun.ID FROM AvansRacun WHERE AvansRacun.Storno = 1 AND strftime('%Y',AvansRacun.StornoDatum) = strftime('%Y',@DatumOd) AND StornoREF IS NULL"

                cm.CommandText = strSQL
                Dim partner As String
                Dim dr As SQLiteDataReader = cm.ExecuteReader
                Dim id As String = String.Empty
                While dr.Read
                    row = mTablica.NewRow
                    ' Case 0 turns Broj 7 dated 2023 into "007/2023". Case 1 turns it into
                    ' "2023-03007" for March. Case 2 fills the company's template.
                    Select Case bOpcijeTvrtka.NumeriranjeRacuna
                        Case 0
                            id = Format(dr("Broj"), "00#") & "/" & Format(CDate(dr("Datum")), "yyyy")
                        Case 1
                            id = Format(CDate(dr("Datum")), "yyyy") & "-" & Format(CDate(dr("Datum")), "MM") & Format(CInt(dr("Broj")), "00#")
                        Case 2
                            If bOpcijeTvrtka.NumeriranjeCustomString.Length > 0 Then
                                Dim x As String = bOpcijeTvrtka.NumeriranjeCustomString
                                ' String.Replace is case-sensitive, so tokens in the template are
                                ' matched only in upper case as written. "%y" gives 2023 as "23"
                                ' and 2005 as "5", while "yyyy" always gives four digits.
                                x = x.Replace("<G>", Format(CDate(dr("Datum")), "%y"))
                                x = x.Replace("<GG>", Format(CDate(dr("Datum")), "yy"))
                                x = x.Replace("<GGG>", Format(CDate(dr("Datum")), "yyy"))
                                x = x.Replace("<GGGG>", Format(CDate(dr("Datum")), "yyyy"))
                                ' "%M" and "%d" give the month and day without a leading zero.
                                ' "MMM", "MMMM", "ddd" and "dddd" give names in the current
                                ' culture.
                                x = x.Replace("<M>", Format(CDate(dr("Datum")), "%M"))
                                x = x.Replace("<MM>", Format(CDate(dr("Datum")), "MM"))
                                x = x.Replace("<MMM>", Format(CDate(dr("Datum")), "MMM"))
                                x = x.Replace("<MMMM>", Format(CDate(dr("Datum")), "MMMM"))
                                x = x.Replace("<D>", Format(CDate(dr("Datum")), "%d"))
                                x = x.Replace("<DD>", Format(CDate(dr("Datum")), "dd"))
                                x = x.Replace("<DDD>", Format(CDate(dr("Datum")), "ddd"))
                                x = x.Replace("<DDDD>", Format(CDate(dr("Datum")), "dddd"))
                                ' "<B>" gives the number unpadded, for example 7.
                                x = x.Replace("<B>", dr("Broj").ToString)
                                ' Handles zero-padded number tokens of two or more Bs. At i = 2
                                ' the token is "<BBB>" with format "00#", so Broj 7 becomes "007".
                                ' At i = 3 the token is "<BBBB>" with "000#", giving "0007". The
                                ' template length bounds the widest token tried.
                                For i As Integer = 1 To x.Length - 1
                                    Dim strBrojevi As String = "<"
                                    For j As Integer = 0 To i
                                        strBrojevi &= "B"
                                    Next
                                    strBrojevi &= ">"
                                    Dim strNule As String = String.Empty
                                    For j As Integer = 0 To i - 1
                                        strNule &= "0"
                                    Next
                                    strNule &= "#"
                                    x = x.Replace(strBrojevi, Format(dr("Broj"), strNule))
                                Next
                                If Not dr.IsDBNull(6) Then
                                    x = x.Replace("<DODATNO>", dr("BrojDodatno").ToString)
                                End If
                                id = x
                            Else
                                ' An empty template falls back to the same "00#/yyyy" form as case
                                ' 0.
                                id = Format(dr("Broj"), "00#") & "/" & Format(CDate(dr("Datum")), "yyyy")
                            End If
                    End Select
                    ' Only rows from the second half of the UNION carry Storno 1, so only
                    ' cancellations get the "STORNO - " prefix.
                    If dr("Storno").ToString = "0" Then
                        row("Broj") = id
                    Else
                        row("Broj") = "STORNO - " & id
                    End If
                    ' For cancellation rows this value is StornoDatum, because the second half
                    ' puts it in the Datum column.
                    row("Datum") = dr(1)
                    ' Naziv can be NULL through the LEFT JOIN and then becomes empty. When Mjesto
                    ' is present the result is "Naziv, Mjesto".
                    partner = dr(2).ToString
                    If Not dr.IsDBNull(3) AndAlso dr(3).ToString.Length > 0 Then
                        partner &= ", " & dr.GetString(3)
                    End If
                    row("Partner") = partner
                    ' With the 12 selected fields the loop ends at index 8. It copies MB, OIB,
                    ' Sveukupno, ID and Storno by position into table columns 3 to 7.
                    ' FiskalniBroj, BrojDodatno and Komentar are handled by name.
                    For i As Integer = 4 To dr.FieldCount - 4
                        row(i - 1) = dr(i)
                    Next
                    ' A fiscal number replaces the Broj assigned above, so the STORNO prefix is
                    ' not kept on such rows.
                    If dr("FiskalniBroj").ToString.Length > 0 Then
                        row("Broj") = dr("FiskalniBroj")
                    ElseIf bOpcijeTvrtka.FakturaIspisFiskal Then
                        If CDate(row("Datum")).Date >= bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaDatum.Date Then
                            row("Broj") = dr("Broj").ToString & "/" & bOpcijeTvrtka.FakturaNazivPoslovnePredujmovi & "/" & bOpcijeTvrtka.FakturaBrojUredjajaPredujmovi
                        End If
                    End If
                    row("Komentar") = dr("Komentar")
                    mTablica.Rows.Add(row)
                End While
                dr.Close()
                dr = Nothing
                If strIDRacuni.Length > 1 Then
                    ' Tax lines are read for every invoice ID from the subquery and ordered by
                    ' rate. The six fields are copied by position, so the first six columns of
                    ' mTablicaArtikli must follow this order.
                    strSQL = "SELECT IDAvans, IDPorez, AvansRacunPorezi.Stopa, Osnovica, AvansRacunPorezi.Iznos, Datum FROM AvansRacunPorezi INNER JOIN AvansRacun ON AvansRacunPorezi.IDAvans = AvansRacun.ID  WHERE IDAvans IN (" & strIDRacuni & ") order by AvansRacunPorezi.Stopa"
                    cm.CommandText = strSQL
                    Dim dr1 As SQLiteDataReader = cm.ExecuteReader
                    While dr1.Read
                        row1 = mTablicaArtikli.NewRow
                        For i As Integer = 0 To dr1.FieldCount - 1
                            row1(i) = dr1(i)
                        Next
                        mTablicaArtikli.Rows.Add(row1)

                        ' mTablicaArtikli1 keeps one row per tax ID (ID, name, rate). The Select
                        ' skips IDs already added, so taxes appear once, in ascending rate order
                        ' as they are first met.
                        If mTablicaArtikli1.Select("ID =" & row1("IDPorez").ToString).Length = 0 Then
                            mTablicaArtikli1.Rows.Add(row1("IDPorez"), kGlavna.DajPorezNaziv(CInt(row1("IDPorez"))), row1("Stopa"))
                        End If
                    End While
                    dr1.Close()
                    dr1 = Nothing
                End If

            Catch ex As Exception
                ' The error is only displayed. The caller gets no signal, and the tables hold
                ' partial data.
                MsgBox(ex.Message)
            Finally
                cn.Close()
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Stores the range and the paid-only switch in fields, then rebuilds and fills the ledger
    ''' table. The order matters, because the fill reads these fields and writes into the table
    ''' created by InicijalizirajKPI.
    ''' </summary>
    Public Function KPI(ByVal DatumOd As Date, ByVal datumDo As Date, ByVal SviZapisi As Boolean) As Byte
        _SviZapisi = SviZapisi
        _datumDo = datumDo
        _DatumOd = DatumOd
        InicijalizirajKPI()
        PopuniKPI()
    End Function
    ''' <summary>
    ''' Shapes the ledger table. rbr auto-increments from 1, so it numbers rows in the order they
    ''' are added, which is date order.
    ''' </summary>
    Private Function InicijalizirajKPI() As Byte
        mTablica = New DataTable("KPI")
        With mTablica.Columns
            .Clear()
            .Add("Broj", GetType(String))
            .Add("Datum", GetType(DateTime))
            .Add("Iznos", GetType(Decimal))
            .Add("Porez", GetType(Decimal))
            .Add("Ukupno", GetType(Decimal))
            .Add("Vrsta", GetType(Integer))
            .Add("NacinPlacanja", GetType(Integer))
            .Add("rbr", GetType(Integer))
            .Item("rbr").AutoIncrement = True
            .Item("rbr").AllowDBNull = False
            .Item("rbr").AutoIncrementSeed = 1
        End With
    End Function
    Private Function PopuniKPI() As Byte
        Using cn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                ' mTablica was just recreated, so its Clear has no effect here. The other two
                ' tables are still emptied.
                If mTablica IsNot Nothing Then mTablica.Rows.Clear()
                If mTablicaArtikli IsNot Nothing Then mTablicaArtikli.Rows.Clear()
                If mTablicaArtikli1 IsNot Nothing Then mTablicaArtikli1.Rows.Clear()
                cn.Open()
                Dim cm As New SQLiteCommand(String.Empty, cn)
                Dim row As DataRow = Nothing
                With cm.Parameters
                    .Clear()
                    .AddWithValue("@DatumOd", _DatumOd)
                    ' The end date is stretched to 23:59:59, so invoices stamped with a time on
                    ' the last day are included. For example, 31.12.2023 00:00 becomes 31.12.2023
                    ' 23:59:59.
                    .AddWithValue("@DatumDo", New Date(_datumDo.Year, _datumDo.Month, _datumDo.Day, 23, 59, 59))
                End With
                Dim strSQL As String
                ' When SviZapisi is true, all non-cancelled invoices are read. Otherwise only
                ' those with Placeno = 1 are read. UNION drops rows identical in all eleven
                ' columns within one table.
                If _SviZapisi Then
                    ' Vrsta marks the source: 0 for UFakture, 1 for Fakture, 2 for FaktureMalo.
                    ' Because it differs per table, UNION cannot merge rows from different tables.
                    ' Only rows from the year of DatumOd up to the end of datumDo are read.
                    strSQL = "SELECT Datum, Naziv, MB, OIB, Ukupno, Porez, Sveukupno, 0 AS Vrsta, Broj, NULL AS BrojDodatno, IDNacPlac  FROM UFakture LEFT OUTER JOIN Partneri ON UFakture.Partner = Partneri.ID WHERE storno = 0 AND strftime('%Y',Datum) >= strftime('%Y',@DatumOd) AND Datum <= @DatumDo UNION SELECT Datum, Naziv, MB, OIB, Ukupno, Porez, Sveukupno, 1 AS Vrsta, Broj, BrojDodatno, IDNacPlac FROM Fakture LEFT OUTER JOIN Partneri ON Fakture.Partner  = Partneri.ID  WHERE storno = 0 AND strftime('%Y',Datum) >= strftime('%Y',@DatumOd) AND Datum <= @DatumDo UNION SELECT Datum, Naziv, MB, OIB,Ukupno, Porez, Sveukupno, 2 AS Vrsta, Broj, BrojDodatno, IDNacPlac FROM FaktureMalo LEFT OUTER JOIN Partneri ON FaktureMalo.Partner  = Partneri.ID WHERE storno = 0 AND strftime('%Y',Datum) >= strftime('%Y',@DatumOd) AND Datum <= @DatumDo ORDER BY Datum"
                Else
                    ' Differs from the branch above only by Placeno=1 in each of the three
                    ' selects.
                    strSQL = "SELECT Datum, Naziv, MB, OIB, Ukupno, Porez, Sveukupno, 0 AS Vrsta, Broj, NULL AS BrojDodatno, IDNacPlac  FROM UFakture LEFT OUTER JOIN Partneri ON UFakture.Partner = Partneri.ID WHERE storno = 0 AND Placeno=1 AND strftime('%Y',Datum) >= strftime('%Y',@DatumOd) AND Datum <= @DatumDo UNION SELECT Datum, Naziv, MB, OIB, Ukupno, Porez, Sveukupno, 1 AS Vrsta, Broj, BrojDodatno, IDNacPlac FROM Fakture LEFT OUTER JOIN Partneri ON Fakture.Partner  = Partneri.ID  WHERE storno = 0 AND Placeno=1 AND strftime('%Y',Datum) >= strftime('%Y',@DatumOd) AND Datum <= @DatumDo UNION SELECT Datum, Naziv, MB, OIB, Ukupno, Porez, Sveukupno, 2 AS Vrsta, Broj, BrojDodatno, IDNacPlac FROM FaktureMalo LEFT OUTER JOIN Partneri ON FaktureMalo.Partner  = Partneri.ID WHERE storno = 0 AND Placeno=1 AND strftime('%Y',Datum) >= strftime('%Y',@DatumOd) AND Datum <= @DatumDo ORDER BY Datum"
                End If
                cm.CommandText = strSQL
                Dim Partner As String
                Dim dr As SQLiteDataReader = cm.ExecuteReader
                Dim id As String = String.Empty
                While dr.Read
                    row = mTablica.NewRow
                    ' Only outgoing invoices (Vrsta 1 and 2) are numbered by the company scheme.
                    ' Incoming ones keep their stored Broj.
                    If CInt(dr("Vrsta")) > 0 Then
                        Select Case bOpcijeTvrtka.NumeriranjeRacuna
                            Case 0
                                id = Format(dr("Broj"), "00#") & "/" & Format(CDate(dr("Datum")), "yyyy")
                            Case 1
                                id = Format(CDate(dr("Datum")), "yyyy") & "-" & Format(CDate(dr("Datum")), "MM") & Format(CInt(dr("Broj")), "00#")
                            Case 2
                                If bOpcijeTvrtka.NumeriranjeCustomString.Length > 0 Then
                                    Dim x As String = bOpcijeTvrtka.NumeriranjeCustomString
                                    x = x.Replace("<G>", Format(CDate(dr("Datum")), "%y"))
                                    x = x.Replace("<GG>", Format(CDate(dr("Datum")), "yy"))
                                    x = x.Replace("<GGG>", Format(CDate(dr("Datum")), "yyy"))
                                    x = x.Replace("<GGGG>", Format(CDate(dr("Datum")), "yyyy"))
                                    x = x.Replace("<M>", Format(CDate(dr("Datum")), "%M"))
                                    x = x.Replace("<MM>", Format(CDate(dr("Datum")), "MM"))
                                    x = x.Replace("<MMM>", Format(CDate(dr("Datum")), "MMM"))
                                    x = x.Replace("<MMMM>", Format(CDate(dr("Datum")), "MMMM"))
                                    x = x.Replace("<D>", Format(CDate(dr("Datum")), "%d"))
                                    x = x.Replace("<DD>", Format(CDate(dr("Datum")), "dd"))
                                    x = x.Replace("<DDD>", Format(CDate(dr("Datum")), "ddd"))
                                    x = x.Replace("<DDDD>", Format(CDate(dr("Datum")), "dddd"))
                                    x = x.Replace("<B>", dr("Broj").ToString)
                                    For i As Integer = 1 To x.Length - 1
                                        Dim strBrojevi As String = "<"
                                        For j As Integer = 0 To i
                                            strBrojevi &= "B"
                                        Next
                                        strBrojevi &= ">"
                                        Dim strNule As String = String.Empty
                                        For j As Integer = 0 To i - 1
                                            strNule &= "0"
                                        Next
                                        strNule &= "#"
                                        x = x.Replace(strBrojevi, Format(dr("Broj"), strNule))
                                    Next
                                    ' Here BrojDodatno is tested by name. The UFakture half
                                    ' supplies NULL for it, but those rows never reach this
                                    ' branch.
                                    If Not dr("BrojDodatno").Equals(DBNull.Value) Then
                                        x = x.Replace("<DODATNO>", dr("BrojDodatno").ToString)
                                    End If
                                    id = x
                                Else
                                    id = Format(dr("Broj"), "00#") & "/" & Format(CDate(dr("Datum")), "yyyy")
                                End If
                        End Select
                    Else
                        id = dr("Broj").ToString
                    End If
                    row("Datum") = dr("Datum")
                    Partner = dr("Naziv").ToString
                    ' Broj holds a two-line label. Incoming invoices show the partner name.
                    ' Outgoing ones show the sales channel, for example "RN. BR.005/2023", a line
                    ' break, then "(VELEPRODAJA)".
                    If CInt(dr("Vrsta")) = 0 Then
                        row("Broj") = "U.RN. br." & id & vbCrLf & Partner
                    ElseIf CInt(dr("Vrsta")) = 1 Then
                        row("Broj") = "RN. BR." & id & vbCrLf & "(VELEPRODAJA)"
                    Else
                        row("Broj") = "RN. BR." & id & vbCrLf & "(MALOPRODAJA)"
                    End If
                    row("Iznos") = dr("Ukupno")
                    row("Porez") = dr("Porez")
                    row("Ukupno") = dr("Sveukupno")
                    row("Vrsta") = dr("Vrsta")
                    row("NacinPlacanja") = dr("IDNacPlac")
                    mTablica.Rows.Add(row)
                End While
                dr.Close()
                dr = Nothing
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                cn.Close()
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Fifo True selects Fakture (_Sustav 0), and False selects FaktureMalo (_Sustav 1). The fill
    ''' method reads _Sustav, so it must be set before the fill.
    ''' </summary>
    Public Function DnevniUtrzak(ByVal DatumOd As Date, ByVal datumDo As Date, ByVal Fifo As Boolean) As Byte
        _datumDo = datumDo
        _DatumOd = DatumOd
        If Fifo Then
            _Sustav = 0
        Else
            _Sustav = 1
        End If
        InicijalizirajDnevniUtrzak()
        PopuniDnevniUtrzak()
    End Function
    ''' <summary>
    ''' Only the fixed columns are created here. PopuniDnevniUtrzak later adds one Decimal column
    ''' per payment method and turns Ukupno into their sum.
    ''' </summary>
    Private Function InicijalizirajDnevniUtrzak() As Byte
        mTablica = New DataTable("DnevniUtrzak")
        With mTablica.Columns
            .Add("Datum", GetType(DateTime))
            .Add("Broj", GetType(Integer))
            .Item("Broj").AutoIncrement = True
            .Item("Broj").AutoIncrementSeed = 1
            .Add("Ukupno", GetType(Decimal))
        End With
    End Function
    Private Function PopuniDnevniUtrzak() As Byte
        ' Collects the bracketed payment-method column names into the sum that becomes Ukupno's
        ' expression, for example "[A] + [B]".
        Dim Expression As String = Nothing
        Using cn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                If mTablica IsNot Nothing Then mTablica.Rows.Clear()
                If mTablicaArtikli IsNot Nothing Then mTablicaArtikli.Rows.Clear()
                If mTablicaArtikli1 IsNot Nothing Then mTablicaArtikli1.Rows.Clear()
                cn.Open()
                Dim cm As New SQLiteCommand(String.Empty, cn)
                Dim dr As SQLiteDataReader = Nothing
                Dim row As DataRow = Nothing
                'dohvatim sva nacina placanja
                With cm.Parameters
                    .Clear()
                    ' The start is moved to 1 January of DatumOd's year. DatumOd 15.6.2023 with
                    ' datumDo 20.6.2023 covers 1.1.2023 to 20.6.2023 23:59:59.
                    .AddWithValue("@DatumOd", New Date(_DatumOd.Year, 1, 1))
                    .AddWithValue("@DatumDo", New Date(_datumDo.Year, _datumDo.Month, _datumDo.Day, 23, 59, 59))
                End With
                ' Lists each payment method used by non-cancelled invoices in the range, ordered
                ' by ID. Each one becomes a column.
                cm.CommandText = "SELECT NacinPlacanja.Naziv FROM Fakture LEFT OUTER JOIN NacinPlacanja ON IDNacPlac = NacinPlacanja.ID WHERE storno =0 AND Datum >= @DatumOd  AND Datum <= @DatumDo GROUP BY IDNacPlac ORDER BY IDNacPlac"
                If _Sustav = 1 Then
                    ' The table name occurs once in the query, so the text replacement switches
                    ' the whole query to FaktureMalo.
                    cm.CommandText = cm.CommandText.Replace("Fakture", "FaktureMalo")
                End If

                dr = cm.ExecuteReader
                Dim rows() As DataRow
                With dr
                    While .Read
                        ' Adding a column name that already exists throws. Two payment methods
                        ' sharing one Naziv would end the fill through the Catch.
                        mTablica.Columns.Add(dr(0).ToString, GetType(Decimal))
                        ' A default of 0 means a day without takings in a method holds 0 instead
                        ' of DBNull. This keeps the Ukupno expression defined and lets CDec below
                        ' add to it.
                        mTablica.Columns.Item(.Item(0).ToString).DefaultValue = 0
                        If Expression Is Nothing Then
                            Expression = "[" & .Item(0).ToString & "]"
                        Else
                            Expression &= " + [" & .Item(0).ToString & "]"
                        End If
                    End While
                    .Close()
                    mTablica.Columns.Item("Ukupno").Expression = Expression
                End With
                ' Sums per calendar day and payment method. Each method appears at most once per
                ' day, and days arrive in date order.
                cm.CommandText = "SELECT DATE(Datum), SUM(Sveukupno), NacinPlacanja.Naziv FROM Fakture LEFT OUTER JOIN NacinPlacanja ON IDNacPlac = NacinPlacanja.ID WHERE storno =0 AND Datum >= @DatumOd  AND Datum <= @DatumDo GROUP BY DATE(Datum), IDNacPlac ORDER BY DATE(Datum), IDNacPlac"
                If _Sustav = 1 Then
                    cm.CommandText = cm.CommandText.Replace("Fakture", "FaktureMalo")
                End If

                ' CloseConnection makes closing this reader also close cn.
                dr = cm.ExecuteReader(CommandBehavior.CloseConnection)
                With dr
                    While .Read
                        ' Vratidatum renders the day as a filter value. The first group of a day
                        ' creates its row, and later groups find that row and fill their own
                        ' column.
                        rows = mTablica.Select("Datum = " & Vratidatum(CDate(.Item(0)), False, True))
                        If rows.Length = 1 Then
                            ' A day with 100 in one method and 50 in another gets 100, then 0 + 50
                            ' in the second column, so Ukupno computes 150.
                            rows(0)(.Item(2).ToString) = CDec(rows(0)(.Item(2).ToString)) + CDec(.Item(1))
                        Else
                            row = mTablica.NewRow
                            row("Datum") = .Item(0)
                            row(.Item(2).ToString) = CDec(.Item(1))
                            mTablica.Rows.Add(row)
                        End If
                    End While
                    .Close()
                End With
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                cn.Close()
            End Try
        End Using
    End Function
    ''' <summary>
    ''' The flag is stored in _fifo. The table is rebuilt before the fill, which reads the stored
    ''' range and flag.
    ''' </summary>
    Public Function PregledZarade(ByVal DatumOd As Date, ByVal datumDo As Date, ByVal _ukljuciOtpremnice As Boolean) As Byte
        _datumDo = datumDo
        _DatumOd = DatumOd
        _fifo = _ukljuciOtpremnice
        InicijalizirajPregledZarade()
        PopuniPregledZarade()
    End Function
    Private Function InicijalizirajPregledZarade() As Byte
        mTablica = New DataTable("Zarada")
        With mTablica.Columns
            .Add("Naziv", GetType(String))
            .Add("NabavnaVrijednost", GetType(Decimal))
            .Add("ProdajnaVrijednost", GetType(Decimal))
            .Add("Popust", GetType(Decimal))
            .Add("Porez", GetType(Decimal))
            ' Marza is computed by the DataTable on each read. For example, 1000 - 600 - 50 - 200
            ' gives 150.
            .Add("Marza", GetType(Decimal), "ProdajnaVrijednost - NabavnaVrijednost - Popust - Porez")
        End With
    End Function
End Class
