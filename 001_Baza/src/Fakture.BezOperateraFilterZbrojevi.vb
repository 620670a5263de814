' Loads chosen invoices from the local SQLite database into a small table for assigning an
' operator, then writes those operator IDs back. It also builds a row filter from the date range,
' partner and operator, and recomputes sum, max, min and average figures over m_Tablica. _Sustav
' decides whether the Fakture or FaktureMalo table is used. FilterString stores m_StringFilter and
' then calls Tabla_RowChanged, which reads it. The database methods swallow every exception, so a
' failure shows up only as a partial table, a False result or a default date.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports Tipovi
Partial Public Class Fakture
    Implements System.ComponentModel.INotifyPropertyChanged
    Implements IDisposable
#Region "Varijable"

#End Region
    ''' <summary>
    ''' Builds a table with one row per invoice whose ID is in FaktureID, placed into an IN list by
    ''' DajIndexiSqlIn. Each row gets the ID, the date and a display number, and the caller fills in
    ''' IDOperater.
    ''' </summary>
    Public Function PopuniFaktureBezOperatera(ByVal FaktureID() As Integer) As DataTable
        Dim NewTable As New DataTable

        NewTable.Columns.Add("ID", GetType(Integer))
        NewTable.Columns.Add("Broj", GetType(String))
        NewTable.Columns.Add("Datum", GetType(Date))

        ' This column is never set here and stays DBNull in every row. The caller fills it before
        ' passing the table to UpdateFaktureBezOperatera.
        NewTable.Columns.Add("IDOperater", GetType(Integer))

        Using Conn As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                Conn.Open()
                ' In SQLite, concatenation with NULL gives NULL, and a subquery with no row gives
                ' NULL. So FiskalniBroj is NULL when the invoice has no matching fiscalization
                ' record, and the reader then returns an empty string for it.
                Dim Komanda As String = "SELECT ID, Broj, Datum, Broj || (SELECT '/' || PoslovnaJedinica || '/' || NaplatniUredjaj FROM FiskalizacijaRacuni WHERE VrstaRacun = 0 AND IDRacun= F.ID) AS FiskalniBroj FROM Fakture AS F WHERE ID IN " & DajIndexiSqlIn(FaktureID)

                Dim Cmd As New SQLite.SQLiteCommand(Komanda, Conn)

                ' The swaps need the exact spacing " Fakture " and " VrstaRacun = 0 ". The spaces
                ' keep FiskalizacijaRacuni from being touched. Reformatting the query text would
                ' quietly stop retail mode from switching tables.
                If _Sustav = Enumi.iSustav.Maloprodaja Then
                    Cmd.CommandText = Cmd.CommandText.Replace(" Fakture ", " FaktureMalo ")
                    Cmd.CommandText = Cmd.CommandText.Replace(" VrstaRacun = 0 ", " VrstaRacun = 1 ")
                End If

                ' CloseConnection ties the connection's lifetime to the reader, so closing the
                ' reader after the loop also closes Conn.
                Dim SQLReader As SQLite.SQLiteDataReader = Cmd.ExecuteReader(CommandBehavior.CloseConnection)

                Dim SelectRow As DataRow
                Do While SQLReader.Read

                    SelectRow = NewTable.NewRow

                    ' The ordinals 0 and 2 follow the column order in the SELECT, so reordering
                    ' the query breaks these reads.
                    SelectRow("ID") = SQLReader.GetInt32(0)

                    SelectRow("Datum") = SQLReader.GetDateTime(2)

                    Dim Broj = String.Empty

                    ' Broj is chosen in priority order. If fiscalization is on and a record
                    ' exists, the stored fiscal number is used, e.g. Broj 15 with unit PJ1 and
                    ' device 3 gives "15/PJ1/3". Otherwise, if FakturaIspisFiskal is set, the unit
                    ' and device come from company settings. If neither applies, the four-digit
                    ' year of Datum is appended.
                    If kGlavna.Fiskalizacija AndAlso SQLReader("FiskalniBroj").ToString.Length > 0 Then
                        Broj = SQLReader("FiskalniBroj").ToString

                    ElseIf bOpcijeTvrtka.FakturaIspisFiskal Then
                        ' Only Veleprodaja uses the wholesale settings; every other _Sustav value
                        ' uses the retail ones.
                        If _Sustav = Enumi.iSustav.Veleprodaja Then
                            Broj = SQLReader("Broj").ToString & "/" & bOpcijeTvrtka.FakturaNazivPoslovneVeleprodaja & "/" & bOpcijeTvrtka.FakturaBrojUredjajaVeleprodaja
                        Else
                            Broj = SQLReader("Broj").ToString & "/" & bOpcijeTvrtka.FakturaNazivPoslovneMaloprodaja & "/" & bOpcijeTvrtka.FakturaBrojUredjajaMaloprodaja
                        End If
                    Else
                        Broj = SQLReader("Broj").ToString & "/" & Format(CDate(SelectRow("Datum")), "yyyy")
                    End If

                    SelectRow("Broj") = Broj

                    NewTable.Rows.Add(SelectRow)
                Loop
                SQLReader.Close()
                SQLReader = Nothing
            Catch ex As Exception

            Finally
                Conn.Close()
            End Try
        End Using

        ' If an exception occurs part way through reading, the rows added so far are returned, so
        ' the table may be partial or empty.
        Return NewTable
    End Function
    ''' <summary>
    ''' Sends one parameterized UPDATE per row without a transaction. A failure stops the loop,
    ''' keeps the updates already made, and returns False. An empty table returns True.
    ''' </summary>
    Public Function UpdateFaktureBezOperatera(ByVal dt As DataTable) As Boolean
        Dim uspjeh As Boolean = False

        Using Conn As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Dim Cmd As SQLite.SQLiteCommand
            Try
                Conn.Open()
                For Each row As DataRow In dt.Rows
                    ' A fresh command is built per row, so the table-name swap below runs on clean
                    ' text each time.
                    Cmd = New SQLite.SQLiteCommand("UPDATE Fakture Set IDOperater = @IDOperater WHERE ID = @ID", Conn)
                    Cmd.Parameters.AddWithValue("@IDOperater", row("IDOperater"))
                    Cmd.Parameters.AddWithValue("@ID", row("ID"))
                    If _Sustav = Enumi.iSustav.Maloprodaja Then
                        Cmd.CommandText = Cmd.CommandText.Replace(" Fakture ", " FaktureMalo ")
                    End If
                    Cmd.ExecuteNonQuery()
                Next
                ' Reached only after every row's update has run without an exception.
                uspjeh = True
            Catch ex As Exception

            Finally
                Conn.Close()
            End Try

        End Using

        Return uspjeh
    End Function
    ''' <summary>
    ''' Widens the date range to whole days, from midnight of DatumOd to 23:59:59 of DatumDo. A
    ''' DatumDo with a time of 14:30 therefore still includes that whole day. A partner or operator
    ''' value of -1 adds no condition. The result is kept in m_StringFilter and the totals are
    ''' refreshed, so the aggregates always match the filter just returned.
    ''' </summary>
    Public Function FilterString() As String
        Dim fOd As Date = New Date(m_DatumOd.Year, m_DatumOd.Month, m_DatumOd.Day, 0, 0, 0)
        Dim fDo As Date = New Date(m_DatumDo.Year, m_DatumDo.Month, m_DatumDo.Day, 23, 59, 59)

        m_StringFilter = "Datum >= " & Vratidatum(fOd, False, True) & " And Datum <= " & Vratidatum(fDo, True, True)
        If m_Partner > -1 Then
            m_StringFilter = m_StringFilter & " And Partner = " & m_Partner.ToString
        End If

        If _IDOperater > -1 Then
            m_StringFilter = m_StringFilter & " And IDOperater = " & _IDOperater.ToString
        End If

        ' This must run after m_StringFilter is assigned, because Tabla_RowChanged reads it to
        ' compute the totals.
        Tabla_RowChanged()

        Return m_StringFilter
    End Function
    ''' <summary>
    ''' The table is chosen by the maloprodaja argument, not by _Sustav. If the query throws, Datum
    ''' keeps its default Date value.
    ''' </summary>
    Public Function DajDatumDokument(IDDokument As Integer, maloprodaja As Boolean) As Date

        Dim Datum As Date = Nothing

        Using Conn As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)

            Try
                Conn.Open()
                Dim Komanda As String = "Select Datum FROM Fakture WHERE ID = @ID"
                If maloprodaja Then
                    Komanda = "Select Datum FROM FaktureMalo WHERE ID = @ID"
                End If

                Dim Cmd As New SQLite.SQLiteCommand(Komanda, Conn)
                Cmd.Parameters.AddWithValue("@ID", IDDokument)

                Datum = CDate(Cmd.ExecuteScalar)

            Catch ex As Exception

            Finally
                Conn.Close()
            End Try
        End Using

        Return Datum
    End Function
    ''' <summary>
    ''' Does nothing while _Popunjavam is true or m_Tablica is Nothing, and then earlier totals stay
    ''' unchanged. Every figure uses the filter "&lt;column&gt; Is Not NULL", then the current
    ''' filter, then "storno = 0", so rows with storno set are excluded. Each Compute has its own
    ''' Try, so one failing figure becomes 0 without affecting the others.
    ''' </summary>
    Public Sub Tabla_RowChanged()

        If Not _Popunjavam AndAlso Not m_Tablica Is Nothing Then
            If m_Tablica.Rows.Count > 0 Then
                Dim And_ As String
                ' And_ joins the NULL check to the filter only when there is one. With an empty
                ' filter the condition becomes "Iznos Is Not NULL  And storno = 0", with no
                ' dangling And.
                If m_StringFilter.Length = 0 Then
                    And_ = String.Empty
                Else
                    And_ = " And  "
                End If

                Try
                    ' When no row matches, Compute returns DBNull and CDec throws, so the catch
                    ' turns "no matching rows" into 0. For example, two rows with Iznos 100 and 50
                    ' give a SUM of 150 and an AVG of 75.
                    IznosSUM = CDec(m_Tablica.Compute("SUM(Iznos)", "Iznos Is Not NULL " & And_ & m_StringFilter & " And storno = 0"))
                Catch exS As Exception
                    IznosSUM = 0
                End Try

                Try
                    IznosMAX = CDec(m_Tablica.Compute("MAX(Iznos)", "Iznos Is Not NULL " & And_ & m_StringFilter & " And storno = 0"))
                Catch exMX As Exception
                    IznosMAX = 0
                End Try

                Try
                    IznosMIN = CDec(m_Tablica.Compute("MIN(Iznos)", "Iznos Is Not NULL " & And_ & m_StringFilter & " And storno = 0"))
                Catch exMN As Exception
                    IznosMIN = 0
                End Try

                Try
                    IznosAVG = CDec(m_Tablica.Compute("AVG(Iznos)", "Iznos Is Not NULL " & And_ & m_StringFilter & " And storno = 0"))
                Catch exA As Exception
                    IznosAVG = 0
                End Try


                Try
                    ' Rabat uses the same pattern as Iznos, with its own NULL check so that rows
                    ' with no Rabat do not lower MIN or AVG.
                    RabatSUM = CDec(m_Tablica.Compute("SUM(Rabat)", "Rabat Is Not NULL " & And_ & m_StringFilter & " And storno = 0"))
                Catch exS As Exception
                    RabatSUM = 0
                End Try

                Try
                    RabatMAX = CDec(m_Tablica.Compute("MAX(Rabat)", "Rabat Is Not NULL " & And_ & m_StringFilter & " And storno = 0"))
                Catch exMX As Exception
                    RabatMAX = 0
                End Try

                Try
                    RabatMIN = CDec(m_Tablica.Compute("MIN(Rabat)", "Rabat Is Not NULL " & And_ & m_StringFilter & " And storno = 0"))
                Catch exMN As Exception
                    RabatMIN = 0
                End Try

                Try
                    RabatAVG = CDec(m_Tablica.Compute("AVG(Rabat)", "Rabat Is Not NULL " & And_ & m_StringFilter & " And storno = 0"))
                Catch exA As Exception
                    RabatAVG = 0
                End Try

                Try
                    ' Popust follows the same four-figure pattern; a missing column or a filter
                    ' naming an unknown column also lands in the catch as 0.
                    PopustSUM = CDec(m_Tablica.Compute("SUM(Popust)", "Popust Is Not NULL " & And_ & m_StringFilter & " And storno = 0"))
                Catch exS As Exception
                    PopustSUM = 0
                End Try

                Try
                    PopustMAX = CDec(m_Tablica.Compute("MAX(Popust)", "Popust Is Not NULL " & And_ & m_StringFilter & " And storno = 0"))
                Catch exMX As Exception
                    PopustMAX = 0
                End Try

                Try
                    PopustMIN = CDec(m_Tablica.Compute("MIN(Popust)", "Popust Is Not NULL " & And_ & m_StringFilter & " And storno = 0"))
                Catch exMN As Exception
                    PopustMIN = 0
                End Try

                Try
                    PopustAVG = CDec(m_Tablica.Compute("AVG(Popust)", "Popust Is Not NULL " & And_ & m_StringFilter & " And storno = 0"))
                Catch exA As Exception
                    PopustAVG = 0
                End Try

                '
                ' UKUPNO
                '
                Try
                    ' Ukupno is aggregated under the same condition, so its totals cover exactly
                    ' the rows counted for Iznos when both columns are filled.
                    UkupnoSUM = CDec(m_Tablica.Compute("SUM(Ukupno)", "Ukupno Is Not NULL " & And_ & m_StringFilter & " And storno = 0"))
                Catch exS As Exception
                    UkupnoSUM = 0
                End Try

                Try
                    UkupnoMAX = CDec(m_Tablica.Compute("MAX(Ukupno)", "Ukupno Is Not NULL " & And_ & m_StringFilter & " And storno = 0"))
                Catch exMX As Exception
                    UkupnoMAX = 0
                End Try

                Try
                    UkupnoMIN = CDec(m_Tablica.Compute("MIN(Ukupno)", "Ukupno Is Not NULL " & And_ & m_StringFilter & " And storno = 0"))
                Catch exMN As Exception
                    UkupnoMIN = 0
                End Try

                Try
                    UkupnoAVG = CDec(m_Tablica.Compute("AVG(Ukupno)", "Ukupno Is Not NULL " & And_ & m_StringFilter & " And storno = 0"))
                Catch exA As Exception
                    UkupnoAVG = 0
                End Try

                '
                ' POREZ
                '
                Try
                    ' Porez totals use the same filter, so they stay consistent with the Ukupno
                    ' figures above for the same set of rows.
                    PorezSUM = CDec(m_Tablica.Compute("SUM(Porez)", "Porez Is Not NULL " & And_ & m_StringFilter & " And storno = 0"))
                Catch exS As Exception
                    PorezSUM = 0
                End Try

                Try
                    PorezMAX = CDec(m_Tablica.Compute("MAX(Porez)", "Porez Is Not NULL " & And_ & m_StringFilter & " And storno = 0"))
                Catch exMX As Exception
                    PorezMAX = 0
                End Try

                Try
                    PorezMIN = CDec(m_Tablica.Compute("MIN(Porez)", "Porez Is Not NULL " & And_ & m_StringFilter & " And storno = 0"))
                Catch exMN As Exception
                    PorezMIN = 0
                End Try

                Try
                    PorezAVG = CDec(m_Tablica.Compute("AVG(Porez)", "Porez Is Not NULL " & And_ & m_StringFilter & " And storno = 0"))
                Catch exA As Exception
                    PorezAVG = 0
                End Try

                '
                ' SVEUKUPNO
                '
                Try
                    ' The Sveukupno column is referenced with a lowercase u in the expression,
                    ' while the fields use SveUkupno.
                    SveUkupnoSUM = CDec(m_Tablica.Compute("SUM(Sveukupno)", "Sveukupno Is Not NULL " & And_ & m_StringFilter & " And storno = 0"))
                Catch exS As Exception
                    SveUkupnoSUM = 0
                End Try

                Try
                    SveUkupnoMAX = CDec(m_Tablica.Compute("MAX(Sveukupno)", "Sveukupno Is Not NULL " & And_ & m_StringFilter & " And storno = 0"))
                Catch exMX As Exception
                    SveUkupnoMAX = 0
                End Try

                Try
                    SveUkupnoMIN = CDec(m_Tablica.Compute("MIN(Sveukupno)", "Sveukupno Is Not NULL " & And_ & m_StringFilter & " And storno = 0"))
                Catch exMN As Exception
                    SveUkupnoMIN = 0
                End Try

                Try
                    SveUkupnoAVG = CDec(m_Tablica.Compute("AVG(Sveukupno)", "Sveukupno Is Not NULL " & And_ & m_StringFilter & " And storno = 0"))
                Catch exA As Exception
                    SveUkupnoAVG = 0
                End Try

                '
                ' PLACENO
                '
                Try
                    ' Paid amounts come from the PlacenoIznos column, but the results are stored
                    ' in the Placeno fields.
                    PlacenoSUM = CDec(m_Tablica.Compute("SUM(PlacenoIznos)", "PlacenoIznos Is Not NULL " & And_ & m_StringFilter & " And storno = 0"))
                Catch exS As Exception
                    PlacenoSUM = 0
                End Try

                Try
                    PlacenoMAX = CDec(m_Tablica.Compute("MAX(PlacenoIznos)", "PlacenoIznos Is Not NULL " & And_ & m_StringFilter & " And storno = 0"))
                Catch exMX As Exception
                    PlacenoMAX = 0
                End Try

                Try
                    PlacenoMIN = CDec(m_Tablica.Compute("MIN(PlacenoIznos)", "PlacenoIznos Is Not NULL " & And_ & m_StringFilter & " And storno = 0"))
                Catch exMN As Exception
                    PlacenoMIN = 0
                End Try

                Try
                    PlacenoAVG = CDec(m_Tablica.Compute("AVG(PlacenoIznos)", "PlacenoIznos Is Not NULL " & And_ & m_StringFilter & " And storno = 0"))
                Catch exA As Exception
                    PlacenoAVG = 0
                End Try

                '
                ' RAZLIKA
                '

                Try
                    ' RazlikaIznos gets only max, min and average; RazlikaSUM is set to 0 below
                    ' whatever rows match.
                    RazlikaMAX = CDec(m_Tablica.Compute("MAX(RazlikaIznos)", "RazlikaIznos Is Not NULL " & And_ & m_StringFilter & " And storno = 0"))
                Catch exMX As Exception
                    RazlikaMAX = 0
                End Try

                Try
                    RazlikaMIN = CDec(m_Tablica.Compute("MIN(RazlikaIznos)", "RazlikaIznos Is Not NULL " & And_ & m_StringFilter & " And storno = 0"))
                Catch exMN As Exception
                    RazlikaMIN = 0
                End Try

                Try
                    RazlikaAVG = CDec(m_Tablica.Compute("AVG(RazlikaIznos)", "RazlikaIznos Is Not NULL " & And_ & m_StringFilter & " And storno = 0"))
                Catch exA As Exception
                    RazlikaAVG = 0
                End Try

                'RAZLIKA SUM
                RazlikaSUM = 0

            Else
                ' When the table exists but has no rows, every figure is reset to 0, so no values
                ' from an earlier load remain.
                IznosSUM = 0
                IznosMAX = 0
                IznosMIN = 0
                IznosAVG = 0

                RabatSUM = 0
                RabatMAX = 0
                RabatMIN = 0
                RabatAVG = 0

                PopustSUM = 0
                PopustMAX = 0
                PopustMIN = 0
                PopustAVG = 0

                'UKUPNO
                UkupnoSUM = 0
                UkupnoMAX = 0
                UkupnoMIN = 0
                UkupnoAVG = 0

                'POREZ
                PorezSUM = 0
                PorezMAX = 0
                PorezMIN = 0
                PorezAVG = 0

                'sveukupno
                SveUkupnoSUM = 0
                SveUkupnoMAX = 0
                SveUkupnoMIN = 0
                SveUkupnoAVG = 0

                'placeno
                PlacenoSUM = 0
                PlacenoMAX = 0
                PlacenoMIN = 0
                PlacenoAVG = 0

                'RAZLIKA
                RazlikaMAX = 0
                RazlikaMIN = 0
                RazlikaAVG = 0

                'RAZLIKA SUM
                RazlikaSUM = 0
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs the same cleanup whatever the value of disposing: it disposes m_Tablica and clears
    ''' kFakture only on the first call.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            Me.m_Tablica.Dispose()
            kFakture = Nothing
        End If
        ' Setting the flag after the cleanup makes any later Dispose call do nothing.
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' This code added by Visual Basic to correctly implement the disposable pattern.


    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' The cleanup has already run, so finalization is suppressed for this instance.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
