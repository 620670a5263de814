' Loads periodic service records from the local SQLite database into in-memory DataTables for
' binding, and keeps a row-filter expression for a date range and a partner. Popuni loads the
' unfinished periods whose next due date falls inside the widest date range requested so far. The
' DatumOd and DatumDo setters query again only when that range grows; otherwise they just rebuild
' the filter through Filtriraj, which raises FilterPromijenjen. Setting SelektiraniPeriodID runs
' PopuniArtikle, which reads the items, history, consumption and repetition settings in one batch
' using the current SelektiranaPrimka, so that value must be set first. bPopunjavam blocks nested
' loads while a fill is running.
Imports System.Data.SQLite

Public Class ServisPeriodicni
    Implements System.ComponentModel.INotifyPropertyChanged

    Private bTablicaServisi As DataTable
    Private bTablicaPovijest As DataTable
    ''' <summary>
    ''' True while Popuni or PopuniArtikle runs; the setters check it so they do not start a second
    ''' load during a fill.
    ''' </summary>
    Private bPopunjavam As Boolean
    ''' <summary>
    ''' A value of -1 means no partner filter; Filtriraj adds the IDPartner clause only for values
    ''' above -1.
    ''' </summary>
    Private bIDPartner As Integer = -1
    Private bDatumOd As Date
    ''' <summary>
    ''' Earliest start already loaded from the database. It only moves earlier, so narrowing the
    ''' range needs no query, just a new filter.
    ''' </summary>
    Private bStariDatumOd As Date
    ''' <summary>
    ''' Latest end already loaded; it only moves later, mirroring bStariDatumOd.
    ''' </summary>
    Private bDatumDo As Date
    Private bStariDatumDo As Date
    Private bTablicaArtikli As DataTable
    ''' <summary>
    ''' Both ids stay -1 until a receipt and period are selected; PopuniArtikle pastes them into its
    ''' SQL.
    ''' </summary>
    Private bSelektiranaPrimka As Integer = -1
    Private bSelektiraniPeriodID As Integer = -1
    Private bTablicaUtrosak As DataTable

    ''' <summary>
    ''' Repetition settings of the selected period, filled by PopuniArtikle from ServisPrimkePeriod.
    ''' </summary>
    Private bPeriodicniPonavljanjeBroj As Integer
    Private bPeriodicniPonavljanjeValuta As Integer
    Private bPeriodicniZavrsetak As Integer
    ''' <summary>
    ''' Keeps this value whenever the stored ZavrsetakDatum is empty.
    ''' </summary>
    Private bPeriodicniZavrsetakDatum As Date = Now
    Private bPeriodicniZavrsetakBroj As Integer
    Private bPeriodicniIzvrsenoPuta As Integer

    ''' <summary>
    ''' Reloads TablicaServisi for the stored widest range bStariDatumOd..bStariDatumDo, not the
    ''' current DatumOd/DatumDo, which are applied later as a row filter.
    ''' </summary>
    Public Function Popuni() As Byte

        Dim occ As SQLiteCommand
        Dim orr As SQLiteDataReader
        Dim red As DataRow = Nothing

        Using conn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                bPopunjavam = True

                ' Widens the stored bounds to whole days, so the constructor's 00:00:01 start
                ' becomes 00:00:00 and rows due on the first day are included.
                Dim nDatumOd As New Date(bStariDatumOd.Year, bStariDatumOd.Month, bStariDatumOd.Day, 0, 0, 0)
                Dim nDatumDo As New Date(bStariDatumDo.Year, bStariDatumDo.Month, bStariDatumDo.Day, 23, 59, 59)

                ' Rows are cleared before the query, so a failed query leaves the table empty
                ' rather than stale.
                bTablicaServisi.Rows.Clear()
                conn.Open()

                '-----------------------------------------------------
                Dim aSQL As String = "SELECT t2.ID, t2.IDPrimka,  t4.ID AS ZadnjaPrimka, Naziv, Ime, t4.IDPartner, t4.IDKontakt, t2.Zavrseno, 
                  CASE PonavljanjeValuta
                    WHEN 0 THEN DATE(t4.Datum,'+' || t2.PonavljanjeBroj || ' day')
                    WHEN 1 THEN DATE(t4.Datum,'+' || (t2.PonavljanjeBroj * 7) || ' day')
                    WHEN 2 THEN DATE(t4.Datum,'+' || t2.PonavljanjeBroj  || ' month')    
                    WHEN 3 THEN DATE(t4.Datum,'+' || t2.PonavljanjeBroj  || ' year')   
                  end AS DatumServis   
                 FROM ServisPrimkePeriod t2 LEFT OUTER JOIN ServisPrimkePeriodIzvrseno t3 ON t3.IDPrimka = (SELECT MAX(IDPrimka) FROM ServisPrimkePeriodIzvrseno WHERE IDPeriod = t2.ID) LEFT OUTER JOIN ServisPrimke t4 on t3.IDPrimka = t4.ID LEFT OUTER JOIN Partneri ON t4.IDPartner= Partneri.ID LEFT OUTER JOIN PartneriKontakti ON t4.IDKontakt =  PartneriKontakti.ID WHERE Zavrseno = 0 AND DatumServis BETWEEN @DatumOd AND @DatumDo ORDER BY DatumServis"
                ' For each period the join takes the executed receipt with the largest IDPrimka
                ' and adds PonavljanjeBroj units to its date. Valuta 0 adds days, 1 adds weeks as
                ' days ×7, 2 adds months and 3 adds years, so Broj 2 with Valuta 1 adds 14 days. A
                ' period with no executed receipt gets a null due date, which BETWEEN drops.
                occ = New SQLiteCommand(aSQL, conn)
                occ.Parameters.AddWithValue("@DatumOd", nDatumOd)
                occ.Parameters.AddWithValue("@DatumDo", nDatumDo)
                ' CloseConnection makes closing the reader also close the connection opened above.
                orr = occ.ExecuteReader(CommandBehavior.CloseConnection)
                While orr.Read
                    red = bTablicaServisi.NewRow
                    ' Columns are copied by position, so the SELECT order must match the table:
                    ' ID→IDPeriod, IDPrimka→IDPrvaPrimka and so on through DatumServis→Datum. The
                    ' tenth column, Nova, is not in the query and gets its default.
                    For i1 As Integer = 0 To orr.FieldCount - 1
                        red.Item(i1) = orr.Item(i1)
                    Next
                    bTablicaServisi.Rows.Add(red)
                End While
                orr.Close()
                orr = Nothing
                occ = Nothing

                Return 0
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                ' Runs on success, on error and after the Return, so the flag is always cleared.
                bPopunjavam = False
            End Try
        End Using

    End Function

    ''' <summary>
    ''' Loads the detail tables for the selected receipt and period in one command with four
    ''' statements. NextResult walks them in order: receipt items, period history, work-order
    ''' consumption, then the period's settings.
    ''' </summary>
    Private Function PopuniArtikle() As Byte

        Dim occ As SQLiteCommand
        Dim orr As SQLiteDataReader
        Dim red As DataRow = Nothing

        Using conn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                bPopunjavam = True

                bTablicaArtikli.Rows.Clear()
                ' DataTable.Clear removes every row; all three detail tables are emptied before
                ' any result set is read.
                bTablicaPovijest.Clear()
                bTablicaUtrosak.Clear()
                conn.Open()

                ' The ids are integers, so ToString gives plain digits. With a -1 id the
                ' statements return no rows.
                occ = New SQLiteCommand("SELECT Rbr, Naziv, IDGrupa, OpisKvara, Komentar, Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Kolicina FROM ServisPrimkeArtikli WHERE IDPrimka =" + bSelektiranaPrimka.ToString + " ORDER BY Rbr;SELECT T1.IDPrimka, T2.Broj, T2.Datum, T2.Broj ||'/' || strftime('%Y',T2.Datum),T3.ID, T3.Broj, T3.Datum, T3.Broj ||'/' || strftime('%Y',T3.Datum), T4.ID, T4.Broj,T4.Datum, T4.Broj ||'/' || strftime('%Y',T4.Datum)
                  FROM ServisPrimkePeriodIzvrseno T1 INNER JOIN ServisPrimke T2 ON T1.IDPrimka = T2.ID LEFT OUTER JOIN ServisRadniNalog T3 ON T1.IDPrimka = T3.IDPrimka AND T3.Storno = 0 LEFT OUTER JOIN ServisOtpremnice T4 ON T1.IDPrimka = T4.IDPrimka WHERE T1.IDPeriod = " + bSelektiraniPeriodID.ToString + " ORDER BY T2.Datum;
                     SELECT  Rbr, T2.Sifra, T2.Naziv, T1.Kolicina, T2.Cijena, 'Usluga'  FROM ServisRadniNalogUsluge T1 INNER JOIN Usluge T2 ON T1.IDUsluga = T2.ID WHERE IDNalog=(SELECT ID FROM ServisRadniNalog WHERE IDPrimka = " + bSelektiranaPrimka.ToString + ") UNION SELECT Rbr, T2.Sifra, T2.Naziv, T1.Kolicina, T2.Cijena, 'Roba'  FROM ServisRadniNalogRoba T1 INNER JOIN Artikli T2 ON T1.IDArtikal = T2.ID WHERE IDNalog=(SELECT ID FROM ServisRadniNalog WHERE IDPrimka = " + bSelektiranaPrimka.ToString + ") ORDER BY Rbr;SELECT  PonavljanjeValuta, PonavljanjeBroj, Zavrsetak, ZavrsetakDatum, PonavljajPuta, IzvrsenoPuta FROM ServisPrimkePeriod WHERE ID = " + bSelektiraniPeriodID.ToString, conn)
                orr = occ.ExecuteReader(CommandBehavior.CloseConnection)
                While orr.Read
                    red = bTablicaArtikli.NewRow
                    ' Positional copy: the 12 selected columns fill Rbr through Kolicina, with
                    ' OpisKvara going into OpisKvar. The thirteenth column, GrupaString, is not in
                    ' the query.
                    For i1 As Integer = 0 To orr.FieldCount - 1
                        red.Item(i1) = orr.Item(i1)
                    Next
                    'GrupaUsluga
                    '---------------------------------------------------
                    red.Item("GrupaString") = bServis.DajGrupaString(red.Item("IDGrupa"))
                    ' The row is added only after GrupaString has been computed from the row's
                    ' IDGrupa.
                    bTablicaArtikli.Rows.Add(red)
                End While

                ' History: each executed receipt of the period, with its non-cancelled work order
                ' (Storno = 0) and its delivery note. Missing ones leave null columns because of
                ' the outer joins. The 12 values fill PrimkaID through OtpremnicaBrojString;
                ' IDPonuda, IDFaktura, IDFakturaMalo and RacunString stay null. The string columns
                ' join the number and the year, such as 15/ followed by the four-digit year.
                orr.NextResult()
                While orr.Read
                    red = bTablicaPovijest.NewRow
                    For i1 As Integer = 0 To orr.FieldCount - 1
                        red.Item(i1) = orr.Item(i1)
                    Next
                    bTablicaPovijest.Rows.Add(red)
                End While

                ' Consumption: services and goods of the receipt's work order, merged by UNION and
                ' sorted by Rbr. The literal 'Usluga' or 'Roba' lands in the Vrsta column.
                orr.NextResult()
                While orr.Read
                    red = bTablicaUtrosak.NewRow
                    For i1 As Integer = 0 To orr.FieldCount - 1
                        red.Item(i1) = orr.Item(i1)
                    Next
                    bTablicaUtrosak.Rows.Add(red)
                End While

                orr.NextResult()
                ' Values are assigned through the properties so each raises PropertyChanged. If
                ' the period row is missing, the previous settings stay as they were.
                If orr.Read Then
                    PeriodicniPonavljanjeValuta = orr.Item("PonavljanjeValuta")
                    PeriodicniPonavljanjeBroj = orr.Item("PonavljanjeBroj")
                    PeriodicniZavrsetak = orr.Item("Zavrsetak")
                    ' A null ZavrsetakDatum converts to an empty string, so the previous date is
                    ' kept instead of assigning DBNull to a Date.
                    If orr.Item("ZavrsetakDatum").ToString.Length > 0 Then
                        PeriodicniZavrsetakDatum = orr.Item("ZavrsetakDatum")
                    End If
                    PeriodicniZavrsetakBroj = orr.Item("PonavljajPuta")
                    PeriodicniIzvrsenoPuta = orr.Item("IzvrsenoPuta")
                End If

                orr.Close()
                orr = Nothing

                Return 0
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                bPopunjavam = False
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Defines the four table schemas. Column order matters because Popuni and PopuniArtikle copy
    ''' reader fields by index.
    ''' </summary>
    Private Function InicijalizirajTablice() As Byte

        '-- tablica servisi -------------------------------------------------------------------------------------------------
        bTablicaServisi = New DataTable("Servisi")
        With bTablicaServisi.Columns
            .Add("IDPeriod", GetType(Integer))
            .Add("IDPrvaPrimka", GetType(Integer))
            .Add("IDZadnjaPrimka", GetType(Integer))
            .Add("PartnerString", GetType(String))
            .Add("KontaktString", GetType(String))
            .Add("IDPartner", GetType(Integer))
            .Add("IDKontakt", GetType(Integer))
            .Add("Zvrseno", GetType(Integer))
            .Add("Datum", GetType(Date))
            .Add("Nova", GetType(String))
            ' Not nullable with a default, so every row added by Popuni shows "Nova primka" even
            ' though the query never fills it.
            .Item("Nova").AllowDBNull = False
            .Item("Nova").DefaultValue = "Nova primka"
        End With

        '-- tablica povijest -------------------------------------------------------------------------------------------------
        bTablicaPovijest = New DataTable("Povijest")
        With bTablicaPovijest.Columns
            .Add("PrimkaID", GetType(Integer))
            .Add("PrimkaBroj", GetType(Integer))
            .Add("PrimkaDatum", GetType(Date))
            .Add("PrimkaBrojString", GetType(String))
            .Add("NalogID", GetType(Integer))
            .Add("NalogBroj", GetType(Integer))
            .Add("NalogDatum", GetType(Date))
            .Add("NalogBrojString", GetType(String))
            .Add("OtpremnicaID", GetType(Integer))
            .Add("OtpremnicaBroj", GetType(Integer))
            .Add("OtpremnicaDatum", GetType(Date))
            .Add("OtpremnicaBrojString", GetType(String))
            .Add("IDPonuda", GetType(Integer))
            .Add("IDFaktura", GetType(Integer))
            .Add("IDFakturaMalo", GetType(Integer))
            .Add("RacunString", GetType(String))
        End With

        '-- tablica Artikli -------------------------------------------------------------------------------------------------

        bTablicaArtikli = New DataTable("Artikli")
        With bTablicaArtikli.Columns
            .Add("Rbr", GetType(Integer))
            .Add("Naziv", GetType(String))
            .Add("IDGrupa", GetType(Integer))
            .Add("OpisKvar", GetType(String))
            .Add("Komentar", GetType(String))
            ' Creates Dodatno1 through Dodatno6, matching the six Dodatno columns selected in
            ' PopuniArtikle.
            For i1 As Integer = 1 To 6
                .Add("Dodatno" + i1.ToString, GetType(String))
            Next
            .Add("Kolicina", GetType(Decimal))
            'custom
            .Add("GrupaString", GetType(String))
        End With


        ' Receives the third result set; Vrsta holds the 'Usluga'/'Roba' tag.
        bTablicaUtrosak = New DataTable("Utrosak")
        With bTablicaUtrosak.Columns
            .Add("Rbr", GetType(Integer))
            .Add("Sifra", GetType(String))
            .Add("Naziv", GetType(String))
            .Add("Kolicina", GetType(Decimal))
            .Add("Cijena", GetType(Decimal))
            .Add("Vrsta", GetType(String))
        End With

    End Function

    Sub New()
        ' Publishes this instance through bServisPeriodicni before the first load.
        bServisPeriodicni = Me

        ' The initial range runs from the start of today to the last second of the current year;
        ' the stored bounds start equal to it.
        bDatumOd = New Date(Now.Year, Now.Month, Now.Day, 0, 0, 1)
        bStariDatumOd = bDatumOd
        bDatumDo = New Date(Now.Year, 12, 31, 23, 59, 59)
        bStariDatumDo = bDatumDo

        bIDPartner = -1

        InicijalizirajTablice()
        ' Loads after InicijalizirajTablice because Popuni writes into bTablicaServisi, which must
        ' already have its columns.
        Popuni()
    End Sub

#Region "Properties"

    Public Property TablicaServisi As DataTable
        Get
            Return bTablicaServisi
        End Get
        Set(value As DataTable)
            bTablicaServisi = value
            NotifyPropertyChanged("TablicaServisi")
        End Set
    End Property

    Public Property TablicaPovijest As DataTable
        Get
            Return bTablicaPovijest
        End Get
        Set(value As DataTable)
            bTablicaPovijest = value
            NotifyPropertyChanged("TablicaPovijest")
        End Set
    End Property

    Public Property Popunjavam As Boolean
        Get
            Return bPopunjavam
        End Get
        Set(value As Boolean)
            bPopunjavam = value
            NotifyPropertyChanged("Popunjavam")
        End Set
    End Property


    ''' <summary>
    ''' Changing the partner only rebuilds the filter; the loaded rows already cover every partner.
    ''' </summary>
    Public Property IDPartner As Integer
        Get
            Return bIDPartner
        End Get
        Set(value As Integer)
            bIDPartner = value
            Filtriraj()
            NotifyPropertyChanged("IDPartner")
        End Set
    End Property


    Public Property DatumOd As Date
        Get
            Return bDatumOd
        End Get
        Set(value As Date)
            bDatumOd = value
            ' Queries only when the new start is before anything loaded. If data starts on day 10,
            ' setting day 5 reloads from day 5, while setting day 12 just filters.
            If bStariDatumOd > bDatumOd Then
                bStariDatumOd = bDatumOd
                ' During a fill the stored bound is still widened, but no nested Popuni starts.
                If bPopunjavam = False Then Popuni()

            End If
            Filtriraj()
            NotifyPropertyChanged("DatumOd")
        End Set
    End Property

    Public Property DatumDo As Date
        Get
            Return bDatumDo
        End Get
        Set(value As Date)
            bDatumDo = value
            ' Same rule for the end: only a later end than already loaded triggers a reload.
            If bStariDatumDo < bDatumDo Then
                bStariDatumDo = bDatumDo
                If bPopunjavam = False Then Popuni()
            End If
            Filtriraj()
            NotifyPropertyChanged("DatumDo")
        End Set
    End Property

    Public Property TablicaArtikli As DataTable
        Get
            Return bTablicaArtikli
        End Get
        Set(value As DataTable)
            bTablicaArtikli = value
            NotifyPropertyChanged("TablicaArtikli")
        End Set
    End Property


    Public Property SelektiranaPrimka As Integer
        Get
            Return bSelektiranaPrimka
        End Get
        Set(value As Integer)
            bSelektiranaPrimka = value
            NotifyPropertyChanged("SelektiranaPrimka")
        End Set
    End Property

    ''' <summary>
    ''' Raises no PropertyChanged. It loads details using whatever SelektiranaPrimka holds at that
    ''' moment.
    ''' </summary>
    Public Property SelektiraniPeriodID As Integer
        Get
            Return bSelektiraniPeriodID
        End Get
        Set(value As Integer)
            bSelektiraniPeriodID = value
            If bPopunjavam = False Then
                PopuniArtikle()
            End If

        End Set
    End Property

    Public Property TablicaUtrosak As DataTable
        Get
            Return bTablicaUtrosak
        End Get
        Set(value As DataTable)
            bTablicaUtrosak = value
            NotifyPropertyChanged("TablicaUtrosak")
        End Set
    End Property
    Public Property PeriodicniPonavljanjeBroj As Integer
        Get
            Return bPeriodicniPonavljanjeBroj
        End Get
        Set(value As Integer)
            bPeriodicniPonavljanjeBroj = value
            NotifyPropertyChanged("PeriodicniPonavljanjeBroj")
        End Set
    End Property

    Public Property PeriodicniPonavljanjeValuta As Integer
        Get
            Return bPeriodicniPonavljanjeValuta
        End Get
        Set(value As Integer)
            bPeriodicniPonavljanjeValuta = value
            NotifyPropertyChanged("PeriodicniPonavljanjeValuta")
        End Set
    End Property

    Public Property PeriodicniZavrsetak As Integer
        Get
            Return bPeriodicniZavrsetak
        End Get
        Set(value As Integer)
            bPeriodicniZavrsetak = value
            NotifyPropertyChanged("PeriodicniZavrsetak")
        End Set
    End Property

    Public Property PeriodicniZavrsetakDatum As Date
        Get
            Return bPeriodicniZavrsetakDatum
        End Get
        Set(value As Date)
            bPeriodicniZavrsetakDatum = value
            NotifyPropertyChanged("PeriodicniZavrsetakDatum")
        End Set
    End Property

    Public Property PeriodicniZavrsetakBroj As Integer
        Get
            Return bPeriodicniZavrsetakBroj
        End Get
        Set(value As Integer)
            bPeriodicniZavrsetakBroj = value
            NotifyPropertyChanged("PeriodicniZavrsetakBroj")
        End Set
    End Property

    Public Property PeriodicniIzvrsenoPuta As Integer
        Get
            Return bPeriodicniIzvrsenoPuta
        End Get
        Set(value As Integer)
            bPeriodicniIzvrsenoPuta = value
            NotifyPropertyChanged("PeriodicniIzvrsenoPuta")
        End Set
    End Property


#End Region

#Region "Filter"
    ''' <summary>
    ''' Holds the last expression built by Filtriraj.
    ''' </summary>
    Private bFilterString As String = String.Empty

    Public Property FilterString As String
        Get
            Return bFilterString
        End Get
        Set(value As String)
            bFilterString = value
            NotifyPropertyChanged("FilterString")
        End Set
    End Property

    ''' <summary>
    ''' Builds a row filter for the current DatumOd..DatumDo, widened to whole days, plus an
    ''' optional partner clause. It writes the field directly, so FilterString raises no
    ''' PropertyChanged here; listeners use FilterPromijenjen. Example: with IDPartner 7 the
    ''' expression ends with " AND IDPartner = 7".
    ''' </summary>
    Public Sub Filtriraj()
        Dim nDatumOd As New Date(bDatumOd.Year, bDatumOd.Month, bDatumOd.Day, 0, 0, 0)
        Dim nDatumDo As New Date(bDatumDo.Year, bDatumDo.Month, bDatumDo.Day, 23, 59, 59)

        bFilterString = "Datum >= " + Vratidatum(nDatumOd, False, True) + " AND Datum <= " + Vratidatum(nDatumDo, True, True)
        If bIDPartner > -1 Then
            bFilterString += " AND IDPartner = " + bIDPartner.ToString
        End If
        RaiseEvent FilterPromijenjen()
    End Sub
#End Region

#Region "Events"

    ''' <summary>
    ''' Raised after each rebuild of FilterString so bound views can apply the new filter.
    ''' </summary>
    Public Event FilterPromijenjen()
#End Region


#Region "INotify"
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Every property setter except SelektiraniPeriodID reports its change through here; info is
    ''' the property name.
    ''' </summary>
    Public Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(info))
    End Sub
#End Region
End Class
