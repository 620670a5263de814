' Loads invoice records from the SQLite table UFakture and related tables into an in-memory
' DataTable for a date range, and loads the article lines of the selected invoice into a second
' table. Row changes, row deletions and changes to the date, partner or operator filter recompute
' SUM, MAX, MIN and AVG figures over the rows that pass the current filter and have storno = 0,
' and publish them through PropertyChanged. Methods that change the database (storno, delete,
' renumber, toggle Placeno) each work inside one SQLite transaction. Afterwards they patch the
' in-memory rows of this and other global modules and write a bLog entry. The m_Popunjavam flag is
' the shared switch: while it is True, row events and selection changes skip their work, so bulk
' loads set it, fill the table, clear it and then recompute once.
Imports System.ComponentModel
Imports System.Data.SQLite
Public Class UFakture
    Implements INotifyPropertyChanged, IDisposable

    ''' <summary>
    ''' Holds one row per loaded UFakture record, covering the widest date range loaded so far.
    ''' Narrower date, partner and operator choices are applied in memory through m_StringFilter
    ''' instead of by reloading.
    ''' </summary>
    Private m_Tablica As DataTable
    ''' <summary>
    ''' Holds the article lines of the invoice in _SelektiraniID. PopuniArtikle rebuilds it whenever
    ''' the selection changes outside a bulk load.
    ''' </summary>
    Private m_TablicaArtikli As DataTable
    ''' <summary>
    ''' The aggregate fields from here down are written through their public properties, so
    ''' PropertyChanged fires, by Tabla_RowChanged and PopuniPartnerDuguje. A figure is set to 0
    ''' when its Compute call fails or finds no matching row.
    ''' </summary>
    Private m_IznosSUM As Decimal
    Private m_IznosMAX As Decimal
    Private m_IznosMIN As Decimal
    Private m_IznosAVG As Decimal
    Private m_OvisniSUM As Decimal
    Private m_OvisniMAX As Decimal
    Private m_OvisniMIN As Decimal
    Private m_OvisniAVG As Decimal
    Private m_ProdajaSUM As Decimal
    Private m_ProdajaMAX As Decimal
    Private m_ProdajaMIN As Decimal
    Private m_ProdajaAVG As Decimal
    Private m_UkupnoSUM As Decimal
    Private m_UkupnoMAX As Decimal
    Private m_UkupnoMIN As Decimal
    Private m_UkupnoAVG As Decimal
    Private m_PorezSUM As Decimal
    Private m_PorezMAX As Decimal
    Private m_PorezMIN As Decimal
    Private m_PorezAVG As Decimal
    Private m_RabatSUM As Decimal
    Private m_RabatMAX As Decimal
    Private m_RabatMIN As Decimal
    Private m_RabatAVG As Decimal
    Private m_KupovnaSUM As Decimal
    Private m_KupovnaMAX As Decimal
    Private m_KupovnaMIN As Decimal
    Private m_KupovnaAVG As Decimal
    Private m_PlacenoSUM As Decimal
    Private m_PlacenoMAX As Decimal
    Private m_PlacenoMIN As Decimal
    Private m_PlacenoAVG As Decimal
    ''' <summary>
    ''' Razlika has MAX, MIN and AVG fields but no SUM field, because RazlikaSUM is derived on read
    ''' as UkupnoSUM minus PlacenoSUM.
    ''' </summary>
    Private m_RazlikaMAX As Decimal
    Private m_RazlikaMIN As Decimal
    Private m_RazlikaAVG As Decimal

    Private m_DatumOd As Date
    Private m_DatumDo As Date
    Private m_Partner As Integer
    ''' <summary>
    ''' Holds the current in-memory filter expression, rebuilt by FilterString and PopuniFilter and
    ''' ANDed by Tabla_RowChanged into every Compute condition. It starts empty so the length check
    ''' there works before the first build.
    ''' </summary>
    Private m_StringFilter As String = String.Empty
    ''' <summary>
    ''' Bulk-load switch. While it is True, Tabla_RowChanged and the SelektiraniID setter skip their
    ''' work, so adding many rows does not recompute the aggregates or reload the articles once per
    ''' row.
    ''' </summary>
    Private m_Popunjavam As Boolean
    ''' <summary>
    ''' A value of -1 means no invoice is selected; PopuniArtikle then empties the article table
    ''' instead of querying.
    ''' </summary>
    Private _SelektiraniID As Integer = -1
    ''' <summary>
    ''' Earliest start and latest end ever loaded from the database. Popuni queries with these
    ''' rather than the current DatumOd and DatumDo, so the loaded table only widens and narrower
    ''' ranges are handled by the in-memory filter.
    ''' </summary>
    Private _StariDatumOd As Date
    Private _StariDatumDo As Date
    ''' <summary>
    ''' A value of -1 leaves the operator out of the filter; any value above -1 adds an IDOperater
    ''' condition.
    ''' </summary>
    Private _IDOperater As Integer = -1


    Public Property TablicaArtikli As DataTable
        Set(value As DataTable)

        End Set
        Get
            Return m_TablicaArtikli
        End Get
    End Property

    ''' <summary>
    ''' Setting the selection reloads the article lines at once, except during a bulk load, where
    ''' each loaded row could otherwise trigger one database query.
    ''' </summary>
    Public Property SelektiraniID As Integer
        Set(value As Integer)
            _SelektiraniID = value
            If m_Popunjavam = False Then
                Call PopuniArtikle()
            End If
        End Set
        Get
            Return _SelektiraniID
        End Get
    End Property

    Public Property Popunjavam As Boolean
        Set(value As Boolean)
            m_Popunjavam = value
        End Set
        Get
            Return m_Popunjavam
        End Get
    End Property

    ''' <summary>
    ''' Reading this property rebuilds the filter and, through FilterString, recomputes every
    ''' aggregate, so a binding that reads it also refreshes the figures. Values written to it are
    ''' not stored.
    ''' </summary>
    Public Property BindFilter As String
        Set(value As String)

        End Set
        Get
            Return FilterString()
        End Get
    End Property

    Public Property DatumOd() As Date
        Set(value As Date)
            m_DatumOd = value
            ' Compare greater than 0 means the new start is earlier than anything loaded, so
            ' Popuni reloads with the widened range. A later start only narrows the in-memory
            ' filter. Example: with rows loaded from the start of the year, moving the start into
            ' March queries nothing, while moving it into the previous year reloads.
            If System.DateTime.Compare(_StariDatumOd, m_DatumOd) > 0 Then
                _StariDatumOd = m_DatumOd
                If Popunjavam = False Then
                    Call Popuni()
                End If
            End If

            ' The filter is rebuilt on every assignment, reloaded or not, which also recomputes
            ' the aggregates for the new range.
            Call FilterString()
        End Set
        Get
            Return m_DatumOd
        End Get
    End Property

    Public Property DatumDo() As Date
        Set(value As Date)
            m_DatumDo = value
            ' Mirrors DatumOd: Compare less than 0 means the new end is later than the latest
            ' loaded end, and that is the only case here that makes Popuni reload.
            If System.DateTime.Compare(_StariDatumDo, m_DatumDo) < 0 Then
                _StariDatumDo = m_DatumDo
                If Popunjavam = False Then
                    Call Popuni()
                End If
            End If
            Call FilterString()
        End Set
        Get
            Return m_DatumDo
        End Get
    End Property

    Public Property Partner() As Integer
        Set(value As Integer)
            m_Partner = value
            ' Partner -1 means no partner condition. The filter and the figures change in memory
            ' without a database query.
            Call FilterString()
        End Set

        Get
            Return m_Partner
        End Get
    End Property

    Public Property IDOperater() As Integer
        Set(value As Integer)
            _IDOperater = value
            ' Like Partner, this only rebuilds the in-memory filter and recomputes the figures.
            Call FilterString()
        End Set

        Get
            Return _IDOperater
        End Get
    End Property


    ''' <summary>
    ''' Columns are added in the exact order of the SELECT lists in Popuni and PopuniPartnerDuguje,
    ''' which copy reader fields into the row by position. Reader field 5 (Kupovni) lands in
    ''' Kupovna, field 8 (UFakture.Ukupno) in Iznos, field 10 (Sveukupno) in Ukupno and field 11
    ''' (ProdajaUkupno) in Prodaja. Inserting or reordering a column here shifts every later value.
    ''' </summary>
    Private Function InicijalizirajTablice() As Byte
        m_Tablica = New DataTable

        With m_Tablica
            Dim Kolone As DataColumnCollection = m_Tablica.Columns
            Kolone.Add("ID", GetType(Integer))
            ' The auto-increment numbers a row only until a loader writes the database ID over it.
            Kolone.Item(0).AutoIncrement = True
            Kolone.Item(0).AutoIncrementStep = 1
            Kolone.Add("Broj", GetType(Integer))
            Kolone.Add("Datum", GetType(Date))
            Kolone.Add("Partner", GetType(Integer))
            Kolone.Add("partBroj", GetType(String))
            Kolone.Add("Kupovna", GetType(Decimal))
            Kolone.Add("Rabat", GetType(Decimal))
            Kolone.Add("Ovisni", GetType(Decimal))
            Kolone.Add("Iznos", GetType(Decimal))
            Kolone.Add("Porez", GetType(Decimal))
            Kolone.Add("Ukupno", GetType(Decimal))
            Kolone.Add("Prodaja", GetType(Decimal))
            Kolone.Add("storno", GetType(Integer))
            Kolone.Add("Placeno", GetType(Integer))
            Kolone.Add("PlacenoDatum", GetType(Date))
            Kolone.Add("Odgoda", GetType(Integer))
            Kolone.Add("Komentar", GetType(String))
            Kolone.Add("IDValute", GetType(Integer))
            ' This column is filled from the SUM over UFakturePlacanje in the SELECT, and by
            ' PopuniPlacanjeFaktura; it is DBNull when an invoice has no UFakturePlacanje rows.
            Kolone.Add("PlacenoIznos", GetType(Decimal))
            Kolone.Add("IDDostavnicaDobavljaca", GetType(Integer))
            Kolone.Add("Model", GetType(String))
            Kolone.Add("PozivBroj", GetType(String))
            Kolone.Add("ImaPrivitke", GetType(Integer))
            Kolone.Add("IDOperater", GetType(Integer))
            Kolone.Add("PartnerString", GetType(String))
            ' This expression column is computed by the DataTable and never written by a loader.
            ' It sits at position 25, just after the 25 fields (0 to 24) that Popuni copies, so
            ' the copy loop never reaches it.
            Kolone.Add("PozivNaBroj", GetType(String), "Model + '-' + PozivBroj")
            ' DatumValute is set explicitly after each copy, as Datum plus Odgoda days.
            Kolone.Add("DatumValute", GetType(Date))
            ' Outstanding amount per row. Ukupno 1250 with PlacenoIznos 1000 gives 250; with no
            ' payments PlacenoIznos is null, ISNULL makes it 0, and the result is the full 1250.
            Kolone.Add("RazlikaIznos", GetType(Decimal), "Ukupno - ISNULL(PlacenoIznos,0)")
        End With

        ' RowDeleted is routed to the same handler, so removing a row also recomputes the figures.
        AddHandler m_Tablica.RowChanged, AddressOf Tabla_RowChanged
        AddHandler m_Tablica.RowDeleted, AddressOf Tabla_RowChanged

        ' Column order must match the ten fields PopuniArtikle reads, which are again copied by
        ' position. The query's Kupovna lands in NabCijena, its NabCijena in Cijena, NabCijena *
        ' Kolicina in Iznos and PorezNabava in Porez. The eleventh column, rbr, is filled locally.
        m_TablicaArtikli = New DataTable("Artikli")
        With m_TablicaArtikli
            Dim Kolone As DataColumnCollection = m_TablicaArtikli.Columns
            Kolone.Clear()
            Kolone.Add("Sifra", GetType(String))
            Kolone.Add("Naziv", GetType(String))
            Kolone.Add("Kolicina", GetType(Decimal))
            Kolone.Add("NabCijena", GetType(Decimal))
            Kolone.Add("Rabat", GetType(Decimal))
            Kolone.Add("Cijena", GetType(Decimal))
            Kolone.Add("Iznos", GetType(Decimal))
            Kolone.Add("Porez", GetType(Decimal))
            Kolone.Add("Ukupno", GetType(Decimal))
            Kolone.Add("artikal", GetType(Integer))
            Kolone.Add("rbr", GetType(Integer))
        End With
    End Function

    ''' <summary>
    ''' Rebuilds the article table for _SelektiraniID. BeginLoadData suspends notifications, index
    ''' maintenance and constraints during the refill. The Finally runs EndLoadData even when the
    ''' query fails; a failure is shown in a message box and the table stays empty or partly filled.
    ''' </summary>
    Public Function PopuniArtikle() As Byte
        If _SelektiraniID <= -1 Then GoTo BezIDa
        Using dbKonekcija As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                m_TablicaArtikli.BeginLoadData()
                m_TablicaArtikli.Rows.Clear()
                dbKonekcija.Open()
                ' The line number restarts at 1 on every refill and follows the query's ORDER BY
                ' rbr, so gaps in stored values disappear: stored 1, 3, 7 are shown as 1, 2, 3.
                Dim RedniBroj As Integer = 1
                Dim dbNaredba As String
                ' Ukupno is the line value plus PorezNabava, with a null PorezNabava counted as 0.
                ' Example: Kolicina 3, NabCijena 10 and PorezNabava 7.5 give Iznos 30 and Ukupno
                ' 37.5.
                dbNaredba = "SELECT ifnull(Sifra,''), " &
                    " ifnull(Naziv,''), Kolicina, Kupovna, Rabat, NabCijena, (NabCijena * Kolicina), " &
                    " ifnull(PorezNabava,0), ifnull( (NabCijena * Kolicina) + ifnull(PorezNabava,0),0), artikal " &
                    "FROM UFaktureArtikli WHERE IDUFaktura  = " & _SelektiraniID.ToString & " ORDER BY rbr"
                Dim dbKomanda As New SQLiteCommand(dbNaredba, dbKonekcija)
                Dim dbRead As SQLiteDataReader
                dbRead = dbKomanda.ExecuteReader(CommandBehavior.CloseConnection)
                Dim dbRow As DataRow = Nothing
                While dbRead.Read = True
                    dbRow = m_TablicaArtikli.NewRow
                    For brPolja = 0 To dbRead.FieldCount - 1
                        dbRow(brPolja) = dbRead.Item(brPolja)
                    Next
                    dbRow("rbr") = RedniBroj
                    m_TablicaArtikli.Rows.Add(dbRow)
                    RedniBroj += 1

                End While
                dbRead.Close()
                dbRead = Nothing
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                dbKonekcija.Close()
                m_TablicaArtikli.EndLoadData()
            End Try
        End Using
        GoTo Zavrsi
' This path is reached with no selection. The grid is emptied so it does not keep showing the
' lines of an invoice selected earlier.
BezIDa:
        m_TablicaArtikli.Rows.Clear()
Zavrsi:
    End Function

    ''' <summary>
    ''' Replaces the whole invoice table with the partner's rows that have storno = 0, ordered by
    ''' Datum. It then computes the aggregates once, over rows with Placeno = 0 only and without
    ''' m_StringFilter. These figures stay until the next Tabla_RowChanged call replaces them with
    ''' filter-based ones.
    ''' </summary>
    Public Function PopuniPartnerDuguje(IDTraziPartner As Integer) As Byte

        Dim Row As DataRow = Nothing
        Using dbKonekcija As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                m_Popunjavam = True
                m_Tablica.Rows.Clear()
                dbKonekcija.Open()
                Dim dbKomanda As SQLiteCommand
                ' This SELECT has 20 fields, so only the first 20 columns are filled. Model,
                ' PozivBroj, ImaPrivitke, IDOperater and PartnerString stay null on these rows.
                dbKomanda = New SQLiteCommand("SELECT ID, Broj, Datum, Partner,  DobavljacBroj, Kupovni, " &
                                              "Rabat, Ovisni, Ukupno, Porez, Sveukupno, ProdajaUkupno, storno, Placeno, " &
                                              "PlacenoDatum, Odgoda, Komentar, IDValuta, " &
                                              "(SELECT SUM(Iznos) FROM UFakturePlacanje WHERE IDUFakture = UFakture.ID), " &
                                              "IDDostavnicaDobavljaca " &
                                              "FROM UFakture WHERE Partner = " & IDTraziPartner.ToString & " AND storno = 0 " &
                                              "ORDER BY Datum", dbKonekcija)
                Dim dbRead As SQLiteDataReader
                dbRead = dbKomanda.ExecuteReader(CommandBehavior.CloseConnection)
                While dbRead.Read = True
                    Row = m_Tablica.NewRow
                    For x = 0 To dbRead.FieldCount - 1
                        Row.Item(x) = dbRead.Item(x)
                    Next
                    ' Due date: a row with Odgoda 30 gets a DatumValute 30 days after its Datum.
                    Row("DatumValute") = CDate(Row("Datum")).AddDays(CInt(Row("Odgoda")))
                    m_Tablica.Rows.Add(Row)
                End While
                dbRead.Close()
                dbRead = Nothing
            Catch ex As SQLiteException
                MsgBox(ex.Message)
            Finally
                dbKonekcija.Close()
            End Try
            ' The flag is cleared only after loading has finished. The row events raised during
            ' the load were ignored, and the Compute calls below see the complete table.
            m_Popunjavam = False
            Try
                ' Each figure has its own Try. Compute returns DBNull when no row matches,
                ' assigning that to the Decimal property throws, and the Catch turns it into 0
                ' without affecting the other figures.
                KupovnaSUM = m_Tablica.Compute("SUM(Kupovna)", "Kupovna IS NOT NULL " & " AND Placeno = 0")
            Catch ex As Exception
                KupovnaSUM = 0
            End Try

            Try
                KupovnaMAX = m_Tablica.Compute("MAX(Kupovna)", "Kupovna IS NOT NULL " & " AND Placeno = 0")
            Catch ex As Exception
                KupovnaMAX = 0
            End Try

            Try
                KupovnaMIN = m_Tablica.Compute("MIN(Kupovna)", "Kupovna IS NOT NULL " & " AND Placeno = 0")
            Catch ex As Exception
                KupovnaMIN = 0
            End Try

            Try
                KupovnaAVG = m_Tablica.Compute("AVG(Kupovna)", "Kupovna IS NOT NULL " & " AND Placeno = 0")
            Catch ex As Exception
                KupovnaAVG = 0
            End Try

            Try
                RabatSUM = m_Tablica.Compute("SUM(Rabat)", "Rabat IS NOT NULL " & " AND Placeno = 0")
            Catch ex As Exception
                RabatSUM = 0
            End Try

            Try
                RabatMAX = m_Tablica.Compute("MAX(Rabat)", "Rabat IS NOT NULL " & " AND Placeno = 0")
            Catch ex As Exception
                RabatMAX = 0
            End Try

            Try
                RabatMIN = m_Tablica.Compute("MIN(Rabat)", "Rabat IS NOT NULL " & " AND Placeno = 0")
            Catch ex As Exception
                RabatMIN = 0
            End Try

            Try
                RabatAVG = m_Tablica.Compute("AVG(Rabat)", "Rabat IS NOT NULL " & " AND Placeno = 0")
            Catch ex As Exception
                RabatAVG = 0
            End Try

            Try
                IznosSUM = m_Tablica.Compute("SUM(Iznos)", "Iznos IS NOT NULL " & " AND Placeno = 0")
            Catch ex As Exception
                IznosSUM = 0
            End Try

            Try
                IznosMAX = m_Tablica.Compute("MAX(Iznos)", "Iznos IS NOT NULL " & " AND Placeno = 0")
            Catch ex As Exception
                IznosMAX = 0
            End Try

            Try
                IznosMIN = m_Tablica.Compute("MIN(Iznos)", "Iznos IS NOT NULL " & " AND Placeno = 0")
            Catch ex As Exception
                IznosMIN = 0
            End Try

            Try
                IznosAVG = m_Tablica.Compute("AVG(Iznos)", "Iznos IS NOT NULL " & " AND Placeno = 0")
            Catch ex As Exception
                IznosAVG = 0
            End Try

            Try
                PorezSUM = m_Tablica.Compute("SUM(Porez)", "Porez IS NOT NULL " & " AND Placeno = 0")
            Catch ex As Exception
                PorezSUM = 0
            End Try

            Try
                PorezMAX = m_Tablica.Compute("MAX(Porez)", "Porez IS NOT NULL " & " AND Placeno = 0")
            Catch ex As Exception
                PorezMAX = 0
            End Try

            Try
                PorezMIN = m_Tablica.Compute("MIN(Porez)", "Porez IS NOT NULL " & " AND Placeno = 0")
            Catch ex As Exception
                PorezMIN = 0
            End Try

            Try
                PorezAVG = m_Tablica.Compute("AVG(Porez)", "Porez IS NOT NULL " & " AND Placeno = 0")
            Catch ex As Exception
                PorezAVG = 0
            End Try

            Try
                UkupnoSUM = m_Tablica.Compute("SUM(Ukupno)", "Ukupno IS NOT NULL " & " AND Placeno = 0")
            Catch ex As Exception
                UkupnoSUM = 0
            End Try

            Try
                UkupnoMAX = m_Tablica.Compute("MAX(Ukupno)", "Ukupno IS NOT NULL " & " AND Placeno = 0")
            Catch ex As Exception
                UkupnoMAX = 0
            End Try

            Try
                UkupnoMIN = m_Tablica.Compute("MIN(Ukupno)", "Ukupno IS NOT NULL " & " AND Placeno = 0")
            Catch ex As Exception
                UkupnoMIN = 0
            End Try

            Try
                UkupnoAVG = m_Tablica.Compute("AVG(Ukupno)", "Ukupno IS NOT NULL " & " AND Placeno = 0")
            Catch ex As Exception
                UkupnoAVG = 0
            End Try

            Try
                ProdajaSUM = m_Tablica.Compute("SUM(Prodaja)", "Prodaja IS NOT NULL " & " AND Placeno = 0")
            Catch ex As Exception
                ProdajaSUM = 0
            End Try

            Try
                ProdajaMAX = m_Tablica.Compute("MAX(Prodaja)", "Prodaja IS NOT NULL " & " AND Placeno = 0")
            Catch ex As Exception
                ProdajaMAX = 0
            End Try

            Try
                ProdajaMIN = m_Tablica.Compute("MIN(Prodaja)", "Prodaja IS NOT NULL " & " AND Placeno = 0")
            Catch ex As Exception
                ProdajaMIN = 0
            End Try

            Try
                ProdajaAVG = m_Tablica.Compute("AVG(Prodaja)", "Prodaja IS NOT NULL " & " AND Placeno = 0")
            Catch ex As Exception
                ProdajaAVG = 0
            End Try

            Try
                OvisniSUM = m_Tablica.Compute("SUM(Ovisni)", "Ovisni IS NOT NULL " & " AND Placeno = 0")
            Catch ex As Exception
                OvisniSUM = 0
            End Try

            Try
                OvisniMAX = m_Tablica.Compute("MAX(Ovisni)", "Ovisni IS NOT NULL " & " AND Placeno = 0")
            Catch ex As Exception
                OvisniMAX = 0
            End Try

            Try
                OvisniMIN = m_Tablica.Compute("MIN(Ovisni)", "Ovisni IS NOT NULL " & " AND Placeno = 0")
            Catch ex As Exception
                OvisniMIN = 0
            End Try

            Try
                OvisniAVG = m_Tablica.Compute("AVG(Ovisni)", "Ovisni IS NOT NULL " & " AND Placeno = 0")
            Catch ex As Exception
                OvisniAVG = 0
            End Try

            Try
                PlacenoSUM = m_Tablica.Compute("SUM(PlacenoIznos)", "PlacenoIznos IS NOT NULL " & " AND Placeno = 0")
            Catch ex As Exception
                PlacenoSUM = 0
            End Try

            Try
                PlacenoMAX = m_Tablica.Compute("MAX(PlacenoIznos)", "PlacenoIznos IS NOT NULL " & " AND Placeno = 0")
            Catch ex As Exception
                PlacenoMAX = 0
            End Try

            Try
                PlacenoMIN = m_Tablica.Compute("MIN(PlacenoIznos)", "PlacenoIznos IS NOT NULL " & " AND Placeno = 0")
            Catch ex As Exception
                PlacenoMIN = 0
            End Try

            Try
                PlacenoAVG = m_Tablica.Compute("AVG(PlacenoIznos)", "PlacenoIznos IS NOT NULL " & " AND Placeno = 0")
            Catch ex As Exception
                PlacenoAVG = 0
            End Try
        End Using

    End Function

    ''' <summary>
    ''' Removes one invoice from the in-memory table only; the database is not touched. The result
    ''' is True only when exactly one row has that ID, otherwise it stays at the default False. The
    ''' flag hides the RowDeleted event, and the Finally recomputes the figures once whether or not
    ''' a row was removed.
    ''' </summary>
    Public Function MrezaBrisiUlazniRacun(_id_racun As Integer) As Boolean
        Try
            m_Popunjavam = True
            If m_Tablica.Select("ID = " & _id_racun.ToString).Length = 1 Then
                Dim dbRow As DataRow = m_Tablica.Select("ID = " & _id_racun.ToString)(0)
                m_Tablica.Rows.Remove(dbRow)
                MrezaBrisiUlazniRacun = True
            End If
        Catch ex As Exception

        Finally
            m_Popunjavam = False
            Call Tabla_RowChanged(Nothing, Nothing)
        End Try
    End Function


    ''' <summary>
    ''' With the default -1, reloads every invoice between the widest loaded dates and returns the
    ''' last row read. With an invoice ID, re-reads just that invoice and either updates its
    ''' existing row in place or adds it as a new row, returning that row. The result is Nothing
    ''' when the query yields no rows.
    ''' </summary>
    Public Function Popuni(Optional _id_racun As Integer = -1) As DataRow

        Dim jeliStariRed As Boolean

        Dim returnRow As DataRow = Nothing
        Using dbKonekcija As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                ' The bounds cover whole days, and the query compares with >= and <=. An
                ' invoice stamped exactly 00:00:00 on the first day, or 23:59:59 on the last, is
                ' loaded.
                Dim _DatumOd As New Date(_StariDatumOd.Year, _StariDatumOd.Month, _StariDatumOd.Day, 0, 0, 0)
                ' The widest-loaded bounds are used here, not the current DatumOd and DatumDo, so
                ' the load covers everything already loaded and the in-memory filter narrows it.
                Dim _DatumDo As New Date(_StariDatumDo.Year, _StariDatumDo.Month, _StariDatumDo.Day, 23, 59, 59)
                ' Only a full reload clears the table and suppresses row events. A single-invoice
                ' refresh keeps the other rows, and its own row change reaches the handler.
                If _id_racun = -1 Then
                    m_Popunjavam = True
                    m_Tablica.Rows.Clear()
                End If
                dbKonekcija.Open()
                Dim sqlSelect As String
                sqlSelect = "SELECT UFakture.ID, UFakture.Broj, Datum, Partner,  DobavljacBroj, Kupovni, " &
                    "UFakture.Rabat, Ovisni, Ukupno, Porez, Sveukupno, ProdajaUkupno, storno, Placeno, " &
                    "PlacenoDatum, Odgoda, Komentar, IDValuta, " &
                    "(SELECT SUM(Iznos) FROM UFakturePlacanje WHERE IDUFakture = UFakture.ID), " &
                    "IDDostavnicaDobavljaca, Model, PozivBroj, " &
                    "(SELECT COUNT(*) FROM UFakturePrivitci WHERE IDUFaktura = UFakture.ID) AS ImaPrivitke, " &
                    "CASE WHEN UFakture.IDOperater <>-1 THEN UFakture.IDOperater ELSE -4 END AS IDOperater, Partneri.Naziv AS PartnerString " &
                    "FROM UFakture LEFT JOIN Partneri ON UFakture.Partner = Partneri.ID "
                ' The full reload binds the bounds as parameters. The single-invoice path selects
                ' by ID with no date limit, so an invoice outside the loaded range can be added
                ' this way.
                If _id_racun = -1 Then
                    sqlSelect &= " WHERE Datum >= @DatumOd And Datum <= @DatumDo ORDER BY Datum"
                Else
                    sqlSelect &= " WHERE UFakture.ID=" & _id_racun.ToString
                End If

                Dim dbKomanda As New SQLiteCommand(sqlSelect, dbKonekcija)
                If _id_racun = -1 Then
                    dbKomanda.Parameters.AddWithValue("@DatumOd", _DatumOd)
                    dbKomanda.Parameters.AddWithValue("@DatumDo", _DatumDo)
                End If

                Dim dbRead As SQLiteDataReader

                dbRead = dbKomanda.ExecuteReader(CommandBehavior.CloseConnection)
                While dbRead.Read = True
                    If _id_racun = -1 Then
                        returnRow = m_Tablica.NewRow
                    Else
                        ' An existing row is changed between BeginEdit and EndEdit, so all its
                        ' columns change as one edit and RowChanged fires once, on EndEdit,
                        ' instead of once per column.
                        If m_Tablica.Select("ID = " & _id_racun.ToString).Length = 1 Then
                            jeliStariRed = True
                            returnRow = m_Tablica.Select("ID = " & _id_racun.ToString)(0)
                            returnRow.BeginEdit()
                        Else
                            jeliStariRed = False
                            returnRow = m_Tablica.NewRow
                        End If

                    End If
                    For x = 0 To dbRead.FieldCount - 1
                        returnRow(x) = dbRead.Item(x)
                    Next
                    returnRow("DatumValute") = CDate(returnRow("Datum")).AddDays(CInt(returnRow("Odgoda")))
                    If _id_racun = -1 Then
                        m_Tablica.Rows.Add(returnRow)
                    Else
                        If jeliStariRed = True Then
                            returnRow.EndEdit()
                            jeliStariRed = False
                        Else
                            m_Tablica.Rows.Add(returnRow)
                        End If
                    End If

                End While
                dbRead.Close()
                dbRead = Nothing
            Catch ex As SQLiteException
                MsgBox(ex.Message)
            Finally
                dbKonekcija.Close()
            End Try
            ' The flag is cleared in both modes, and then one explicit recomputation runs with all
            ' rows present.
            m_Popunjavam = False
            Call Tabla_RowChanged(Nothing, New DataRowChangeEventArgs(Nothing, DataRowAction.Add))
        End Using
        Return returnRow

    End Function

    ''' <summary>
    ''' Renumbers Broj of every invoice whose Datum falls in the year of DatumOd, as 1, 2, 3 in date
    ''' order, inside one transaction, and copies each new number into the loaded row. Example:
    ''' three invoices of that year, dated in the order A, B, C, become 1, 2 and 3 whatever their
    ''' old numbers were. Any failure rolls back all numbers and returns False.
    ''' </summary>
    Public Function Renumeriraj() As Boolean


        Dim transDB As SQLiteTransaction = Nothing

        Using dbKonekcija As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                m_Popunjavam = True
                Dim htRenumeriranje As New Hashtable


                dbKonekcija.Open()
                transDB = dbKonekcija.BeginTransaction
                ' The year is compared as text: strftime gives the year as a string, which is
                ' matched against m_DatumOd.Year.ToString.
                Dim dbKomanda As New SQLiteCommand("SELECT ID FROM UFakture WHERE strftime('%Y',datum) = '" & m_DatumOd.Year.ToString & "' ORDER BY Datum", dbKonekcija)
                dbKomanda.Transaction = transDB
                Dim dbRead As SQLiteDataReader = dbKomanda.ExecuteReader
                Dim brojac As Integer = 1
                While dbRead.Read = True
                    ' The key is the invoice ID and the value its new number. Hashtable
                    ' enumeration has no defined order, but each ID already carries its own
                    ' number, so the order of the UPDATEs below does not matter.
                    htRenumeriranje.Add(dbRead(0), brojac)
                    brojac += 1
                End While
                dbRead.Close()
                dbRead = Nothing
                Dim dbEnum As IDictionaryEnumerator = htRenumeriranje.GetEnumerator
                While dbEnum.MoveNext
                    Dim kljuc As DictionaryEntry = CType(dbEnum.Current(), DictionaryEntry)

                    dbKomanda.CommandText = "UPDATE UFakture SET Broj = " & kljuc.Value.ToString & " WHERE ID = " & kljuc.Key.ToString
                    ' The loaded row changes only after its database row was updated, and only
                    ' when that ID is present in the table.
                    If dbKomanda.ExecuteNonQuery > 0 Then
                        Dim drRows() As DataRow = m_Tablica.Select("ID=" & kljuc.Key.ToString)
                        If drRows.Length = 1 Then
                            drRows(0)("Broj") = kljuc.Value
                        End If
                    End If
                End While
                transDB.Commit()
                Renumeriraj = True
            Catch ex As Exception
                Renumeriraj = False
                If Not transDB Is Nothing Then transDB.Rollback()
                MsgBox(ex.Message)
            Finally
                dbKonekcija.Close()
                m_Popunjavam = False
            End Try
        End Using
        ' Logging runs only after a successful commit. A logging failure is ignored and does not
        ' change the result.
        If Renumeriraj = True Then
            If Not bLog Is Nothing Then
                Try
                    bLog.Upis(92, " godina " & m_DatumOd.Year.ToString, String.Empty, -1, -1)
                Catch ex As Exception

                End Try
            End If
        End If
    End Function


    ''' <summary>
    ''' strArtikli is a SQL condition placed as is into the WHERE of a query over UFaktureArtikli
    ''' joined to UFakture. The IDs of invoices with matching lines become an OR list in a new
    ''' in-memory filter, which is stored in m_StringFilter, returned and used to recompute the
    ''' figures. A Nothing or empty strArtikli returns an empty string and leaves the current filter
    ''' untouched.
    ''' </summary>
    Public Function PopuniFilter(strArtikli As String, strUsluge As String) As String

        If strArtikli Is Nothing Then GoTo BezFiltera
        If strArtikli.Length = 0 Then GoTo BezFiltera
        Dim strIDovi As String = String.Empty

        Dim bVecJeDodao As Boolean

        Using dbKonekcija As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                dbKonekcija.Open()
                Dim dbNaredba As String = String.Empty
                dbNaredba &= "SELECT UFakture.ID " & _
                    "FROM UFaktureArtikli LEFT JOIN UFakture ON UFaktureArtikli.IDUFaktura = UFakture.ID " & _
                    "WHERE " & strArtikli & " GROUP BY UFakture.ID"

                Dim dbKomanda As New SQLiteCommand(dbNaredba, dbKonekcija)

                Dim dbRead As SQLiteDataReader

                dbRead = dbKomanda.ExecuteReader(CommandBehavior.CloseConnection)
                While dbRead.Read = True
                    ' The first match gives "ID = 5", and each later one appends " OR ID = 9",
                    ' producing "ID = 5 OR ID = 9".
                    If bVecJeDodao = False Then
                        strIDovi = "ID = " & dbRead.Item(0).ToString
                        bVecJeDodao = True
                    Else
                        strIDovi &= " OR ID = " & dbRead.Item(0).ToString
                    End If

                End While
                dbRead.Close()
                dbRead = Nothing
            Catch ex As SQLiteException
                MsgBox(ex.Message)
            Finally
                dbKonekcija.Close()
            End Try
        End Using
        ' This filter uses DatumOd and DatumDo as they are and adds no IDOperater condition,
        ' unlike FilterString.
        PopuniFilter = "Datum >= " & Vratidatum(m_DatumOd, False, True) & " AND Datum <= " & Vratidatum(m_DatumDo, True, True)
        If m_Partner > -1 Then PopuniFilter &= " AND Partner = " & m_Partner.ToString

        If strIDovi.Length > 0 Then
            PopuniFilter &= " AND (" & strIDovi & ")"
        Else
            ' When no invoice matched, the ID = -1 condition keeps the article restriction in
            ' force, so the filter does not fall back to the whole date range.
            PopuniFilter &= " AND ID = -1"
        End If

        m_StringFilter = PopuniFilter

        Call Tabla_RowChanged(Nothing, New DataRowChangeEventArgs(Nothing, DataRowAction.Nothing))

        Exit Function
BezFiltera:
        PopuniFilter = String.Empty
    End Function

    ''' <summary>
    ''' Builds the in-memory filter from the current dates widened to whole days, plus Partner and
    ''' IDOperater when they are above -1. It stores the filter, recomputes the figures and returns
    ''' it. Example: partner 12 and operator -1 give a date range condition followed by " AND
    ''' Partner = 12".
    ''' </summary>
    Public Function FilterString() As String

        Dim _DatumOd As New Date(m_DatumOd.Year, m_DatumOd.Month, m_DatumOd.Day, 0, 0, 0)
        Dim _DatumDo As New Date(m_DatumDo.Year, m_DatumDo.Month, m_DatumDo.Day, 23, 59, 59)

        m_StringFilter = "Datum >= " & Vratidatum(_DatumOd, False, True) & " AND Datum <= " & Vratidatum(_DatumDo, True, True)
        If m_Partner > -1 Then
            m_StringFilter &= " AND Partner = " & m_Partner.ToString
        End If
        If _IDOperater > -1 Then
            m_StringFilter &= " AND IDOperater = " & _IDOperater.ToString
        End If

        ' The constructor calls this before the table exists. The handler's Nothing check makes
        ' that first call only store the filter.
        Call Tabla_RowChanged(Nothing, New DataRowChangeEventArgs(Nothing, DataRowAction.Nothing))
        Return m_StringFilter
    End Function

    ''' <summary>
    ''' Marks one invoice as storno in a single transaction. When stornirana is 0, Artikli.Kolicina
    ''' is reduced through UpdateKolicinaMinus and the affected article IDs come back in
    ''' indexiArtikli. Links from DostavniceDobavljaca and Narudzbenica are cleared, and then storno
    ''' is set to 1. The commit happens only when that last UPDATE hits exactly one row; otherwise
    ''' the thrown exception rolls everything back and the result is False.
    ''' </summary>
    Public Function Storno(m_IDFakture As Integer, stornirana As Integer, ByRef indexiArtikli() As Integer) As Boolean

        Dim TransDB As SQLiteTransaction = Nothing
        Using dbKonekcija As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                dbKonekcija.Open()
                TransDB = dbKonekcija.BeginTransaction
                Dim dbKomanda As New SQLiteCommand(String.Empty, dbKonekcija)
                dbKomanda.Transaction = TransDB

                If stornirana = 0 Then
                    indexiArtikli = UpdateKolicinaMinus(dbKomanda, m_IDFakture)
                End If

                ' Unlinks the DostavniceDobavljaca rows in the database. When
                ' kDostavniceDobavljaca is not Nothing, its loaded rows are patched to match so
                ' its grid drops the link without a reload.
                dbKomanda.CommandText = "UPDATE DostavniceDobavljaca SET IDUFaktura = NULL WHERE IDUFaktura = " & m_IDFakture.ToString
                dbKomanda.ExecuteNonQuery()
                If Not kDostavniceDobavljaca Is Nothing Then
                    Dim redoviDostave() As DataRow = kDostavniceDobavljaca.Tablica.Select("IDUFaktura = " & m_IDFakture.ToString)
                    If redoviDostave.Length > 0 Then
                        For i = 0 To redoviDostave.Length - 1
                            redoviDostave(i)("IDUFaktura") = DBNull.Value
                            redoviDostave(i)("UFakturaString") = DBNull.Value
                            redoviDostave(i)("UFakturaDatum") = DBNull.Value
                        Next
                    End If
                End If

                ' In the database the link column of Narudzbenica is IDUFaktura, while the loaded
                ' rows of kNarudzbenice are matched and cleared through UlazniRacun and its two
                ' display columns.
                dbKomanda.CommandText = "UPDATE Narudzbenica SET IDUFaktura = NULL WHERE IDUFaktura = " & m_IDFakture.ToString
                dbKomanda.ExecuteNonQuery()

                If Not kNarudzbenice Is Nothing Then
                    Dim narudzbeniceRows() As DataRow = kNarudzbenice.Tablica.Select("UlazniRacun = " & m_IDFakture.ToString)
                    If narudzbeniceRows.Length > 0 Then
                        For i = 0 To narudzbeniceRows.Length - 1
                            narudzbeniceRows(i)("UlazniRacun") = DBNull.Value
                            narudzbeniceRows(i)("UlazniRacunString") = DBNull.Value
                            narudzbeniceRows(i)("UlazniRacunDatum") = DBNull.Value
                        Next
                    End If
                End If

                dbKomanda.CommandText = "UPDATE UFakture SET storno = 1 WHERE ID = " & m_IDFakture.ToString
                If dbKomanda.ExecuteNonQuery = 1 Then
                    Storno = True
                    TransDB.Commit()
                Else
                    Throw New Exception("Storniranje ulazne fakture nije uspijelo !!!")
                End If
            Catch ex As Exception
                Storno = False
                If Not TransDB Is Nothing Then TransDB.Rollback()
                MsgBox(ex.Message)
            Finally
                dbKonekcija.Close()
                kGlavna.Popunjavam = False
            End Try
        End Using
        ' The log entry is built from the row in Tablica. If the invoice is not loaded there,
        ' indexing the empty Select result throws, and the entry is skipped silently.
        If Storno = True Then
            If Not bLog Is Nothing Then
                Try
                    Dim dbRow As DataRow = Tablica.Select("ID = " & m_IDFakture.ToString)(0)
                    Dim logRow As String = bLog.SerijalizirajXML(dbRow)
                    bLog.Upis(91, dbRow("Broj").ToString & " - " & kGlavna.DajPartnerNaziv(CInt(dbRow("Partner"))), logRow, CInt(dbRow("ID")), -1)
                Catch ex As Exception

                End Try
            End If
        End If

    End Function

    ''' <summary>
    ''' Reads one invoice's Datum straight from the database. When the row is missing, the date is
    ''' null or the read fails, the default Date value is returned.
    ''' </summary>
    Public Function DajDatumDokument(IDDokument As Integer) As Date
        DajDatumDokument = Nothing
        Using dbKonekcija As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                dbKonekcija.Open()
                Dim dbKomanda As New SQLiteCommand("SELECT Datum FROM UFakture WHERE ID = " & IDDokument.ToString, dbKonekcija)
                DajDatumDokument = CDate(dbKomanda.ExecuteScalar)
            Catch ex As Exception

            Finally
                dbKonekcija.Close()

            End Try
        End Using
    End Function

    ''' <summary>
    ''' Refreshes PlacenoIznos of one loaded invoice from the sum of its UFakturePlacanje rows. With
    ''' no payments the sum is DBNull, which RazlikaIznos treats as 0. The Finally recomputes the
    ''' figures even when the query fails.
    ''' </summary>
    Public Function PopuniPlacanjeFaktura(FakturaID As Integer) As Byte
        Using dbKonekcija As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                dbKonekcija.Open()
                Dim Suma As Object = New SQLiteCommand("SELECT SUM(Iznos) FROM UFakturePlacanje WHERE IDUFakture = " & FakturaID.ToString, dbKonekcija).ExecuteScalar
                Dim RazmatraniRedovi() As DataRow = m_Tablica.Select("ID = " & FakturaID.ToString)
                If RazmatraniRedovi.Length = 1 Then
                    RazmatraniRedovi(0)("PlacenoIznos") = Suma
                End If

            Catch ex As Exception

            Finally
                dbKonekcija.Close()
                Call Tabla_RowChanged(Nothing, Nothing)
            End Try
        End Using
    End Function


    ''' <summary>
    ''' Runs on the caller's command and so inside the caller's transaction. Collects IDArtikal for
    ''' every line with artikal = 1 and IDArtikal above -1, one entry per line, then subtracts each
    ''' article's summed line quantity from Artikli.Kolicina. Example: two lines for article 7 with
    ''' quantities 2 and 3 lower its Kolicina by 5 and put 7 twice in the result. Returns Nothing
    ''' when there are no such lines.
    ''' </summary>
    Private Function UpdateKolicinaMinus(dbKomanda As SQLiteCommand, IDUFakture As Integer) As Int32()


        dbKomanda.CommandText = "SELECT IDArtikal FROM UFaktureArtikli WHERE IDUFaktura = " & IDUFakture.ToString & " AND IDArtikal > -1 AND artikal = 1"
        Dim dbRead As SQLiteDataReader = dbKomanda.ExecuteReader
        Dim htArtikli() As Int32
        Dim brojac As Integer = 0
        While dbRead.Read = True
            ' The array grows by one element for each row read.
            Array.Resize(htArtikli, brojac + 1)
            htArtikli.SetValue(CInt(dbRead(0)), brojac)
            brojac += 1
        End While
        dbRead.Close()
        dbRead = Nothing
        If Not htArtikli Is Nothing Then
            If htArtikli.Length > 0 Then
                ' GROUP BY IDArtikal makes the subquery return one summed quantity per article, so
                ' an article on several lines is updated once, with the total. UpdatedAt is
                ' stamped with SQLite's DATETIME().
                dbKomanda.CommandText = "UPDATE Artikli" & vbCrLf &
                                        "SET Kolicina = Kolicina - (" & vbCrLf &
                                        "    SELECT SUM(Kolicina)" & vbCrLf &
                                        "    FROM UFaktureArtikli" & vbCrLf &
                                        "    WHERE IDUFaktura = " & IDUFakture.ToString & vbCrLf &
                                        "        AND IDArtikal = Artikli.ID" & vbCrLf &
                                        "        AND artikal = 1" & vbCrLf &
                                        "    GROUP BY IDArtikal" & vbCrLf &
                                        "), UpdatedAt = DATETIME()" & vbCrLf &
                                        "WHERE ID IN (SELECT IDArtikal" & vbCrLf &
                                        "    FROM UFaktureArtikli" & vbCrLf &
                                        "    WHERE IDUFaktura = " & IDUFakture.ToString & vbCrLf &
                                        "        AND artikal = 1" & vbCrLf &
                                        "    GROUP BY IDArtikal)"
                dbKomanda.ExecuteNonQuery()
            End If
        End If
        Return htArtikli
    End Function

    ''' <summary>
    ''' Deletes an invoice and its dependent rows in one transaction. The opening steps match
    ''' Storno: Kolicina is reduced when stornirana is 0, and the DostavniceDobavljaca and
    ''' Narudzbenica links are cleared. Child rows are then deleted before the UFakture row. The
    ''' commit depends on that final DELETE removing exactly one row; otherwise everything is rolled
    ''' back and the result is False. The loaded row in Tablica is not removed here.
    ''' </summary>
    Public Function BrisiFakturu(m_IDFakture As Integer, stornirana As Integer, ByRef indexiArtikli() As Integer) As Boolean

        Dim TransDB As SQLiteTransaction = Nothing
        Using dbKonekcija As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                dbKonekcija.Open()
                TransDB = dbKonekcija.BeginTransaction
                Dim dbKomanda As New SQLiteCommand(String.Empty, dbKonekcija)
                dbKomanda.Transaction = TransDB

                ' Storno runs the same reduction when stornirana is 0, so an invoice that was
                ' marked storno there and is then deleted has its Kolicina reduced once.
                If stornirana = 0 Then
                    indexiArtikli = UpdateKolicinaMinus(dbKomanda, m_IDFakture)
                End If

                dbKomanda.CommandText = "UPDATE DostavniceDobavljaca SET IDUFaktura = NULL WHERE IDUFaktura = " & m_IDFakture.ToString
                dbKomanda.ExecuteNonQuery()
                If Not kDostavniceDobavljaca Is Nothing Then
                    Dim redoviDostave() As DataRow = kDostavniceDobavljaca.Tablica.Select("IDUFaktura = " & m_IDFakture.ToString)
                    If redoviDostave.Length > 0 Then
                        For i = 0 To redoviDostave.Length - 1
                            redoviDostave(i)("IDUFaktura") = DBNull.Value
                            redoviDostave(i)("UFakturaString") = DBNull.Value
                            redoviDostave(i)("UFakturaDatum") = DBNull.Value
                        Next
                    End If
                End If

                dbKomanda.CommandText = "UPDATE Narudzbenica SET IDUFaktura = NULL WHERE IDUFaktura = " & m_IDFakture.ToString
                dbKomanda.ExecuteNonQuery()

                If Not kNarudzbenice Is Nothing Then
                    Dim narudzbeniceRows() As DataRow = kNarudzbenice.Tablica.Select("UlazniRacun = " & m_IDFakture.ToString)
                    If narudzbeniceRows.Length > 0 Then
                        For i = 0 To narudzbeniceRows.Length - 1
                            narudzbeniceRows(i)("UlazniRacun") = DBNull.Value
                            narudzbeniceRows(i)("UlazniRacunString") = DBNull.Value
                            narudzbeniceRows(i)("UlazniRacunDatum") = DBNull.Value
                        Next
                    End If
                End If

                ' This must run before the UFaktureArtikli delete, because its subquery finds the
                ' rows through this invoice's article lines.
                dbKomanda.CommandText = "DELETE FROM UFaktureArtikliDodatno " &
                    "WHERE ID IN (SELECT ID FROM UFaktureArtikli WHERE IDUFaktura = " & m_IDFakture.ToString & ")"
                dbKomanda.ExecuteNonQuery()


                dbKomanda.CommandText = "DELETE FROM UFaktureArtikli WHERE IDUFaktura = " & m_IDFakture.ToString
                dbKomanda.ExecuteNonQuery()
                dbKomanda.CommandText = "DELETE FROM UFakturePlacanje WHERE IDUFakture = " & m_IDFakture.ToString
                dbKomanda.ExecuteNonQuery()
                dbKomanda.CommandText = "DELETE FROM UFakturePrivitci WHERE IDUFaktura = " & m_IDFakture.ToString
                dbKomanda.ExecuteNonQuery()
                dbKomanda.CommandText = "DELETE FROM UFakture WHERE ID = " & m_IDFakture.ToString
                If dbKomanda.ExecuteNonQuery = 1 Then
                    BrisiFakturu = True
                    TransDB.Commit()
                Else
                    Throw New Exception("Brisanje ulazne fakture nije uspijelo !!!")
                End If
            Catch ex As Exception
                BrisiFakturu = False
                If Not TransDB Is Nothing Then TransDB.Rollback()
                MsgBox(ex.Message)
            Finally
                dbKonekcija.Close()
                kGlavna.Popunjavam = False
            End Try
        End Using
        ' As in Storno, the log entry is read from the row in Tablica, which is still present at
        ' this point if it was loaded.
        If BrisiFakturu = True Then
            If Not bLog Is Nothing Then
                Try
                    Dim dbRow As DataRow = Tablica.Select("ID = " & m_IDFakture.ToString)(0)
                    Dim logRow As String = bLog.SerijalizirajXML(dbRow)
                    bLog.Upis(74, dbRow("Broj").ToString & " - " & kGlavna.DajPartnerNaziv(CInt(dbRow("Partner"))), logRow, CInt(dbRow("ID")), -1)
                Catch ex As Exception

                End Try
            End If
        End If

    End Function

    ''' <summary>
    ''' Recomputes every aggregate over rows that pass m_StringFilter and have storno = 0. It
    ''' returns at once during a bulk load or before the table exists, and sets every figure to 0
    ''' when the table has no rows. The sender and event arguments are not read, so other methods
    ''' call it directly with Nothing.
    ''' </summary>
    Private Sub Tabla_RowChanged(sender As Object, e As DataRowChangeEventArgs)

        If m_Popunjavam = True Then Exit Sub
        If m_Tablica Is Nothing Then Exit Sub

        If Not m_Tablica.Rows.Count > 0 Then
            GoTo Kraj
        End If
        Dim AndString As String
        ' The filter is joined with AND only when one exists. With an empty filter the condition
        ' is "Kupovna IS NOT NULL AND storno = 0"; otherwise the filter sits between those two
        ' parts.
        If m_StringFilter.Length = 0 Then
            AndString = String.Empty
        Else
            AndString = " AND  "
        End If

        Try
            ' Example: two matching rows with Kupovna 100 and 300 give SUM 400, MAX 300, MIN 100
            ' and AVG 200. When no row matches, Compute returns DBNull, the Decimal conversion
            ' throws, and the Catch sets 0.
            KupovnaSUM = m_Tablica.Compute("SUM(Kupovna)", "Kupovna IS NOT NULL" & AndString & m_StringFilter & " AND storno = 0")
        Catch ex As Exception
            KupovnaSUM = 0
        End Try

        Try
            KupovnaMAX = m_Tablica.Compute("MAX(Kupovna)", "Kupovna IS NOT NULL" & AndString & m_StringFilter & " AND storno = 0")
        Catch ex As Exception
            KupovnaMAX = 0
        End Try

        Try
            KupovnaMIN = m_Tablica.Compute("MIN(Kupovna)", "Kupovna IS NOT NULL" & AndString & m_StringFilter & " AND storno = 0")
        Catch ex As Exception
            KupovnaMIN = 0
        End Try

        Try
            KupovnaAVG = m_Tablica.Compute("AVG(Kupovna)", "Kupovna IS NOT NULL" & AndString & m_StringFilter & " AND storno = 0")
        Catch ex As Exception
            KupovnaAVG = 0
        End Try

        ''''''''''''''''''''''' Pocetak dizanja plaćenog '''''''''''''''''''''''

        Try
            ' PlacenoIznos rows without any payment are null and drop out through IS NOT NULL, so
            ' MIN and AVG cover only invoices that have payments.
            PlacenoSUM = m_Tablica.Compute("SUM(PlacenoIznos)", "PlacenoIznos IS NOT NULL" & AndString & m_StringFilter & " AND storno = 0")
        Catch ex As Exception
            PlacenoSUM = 0
        End Try

        Try
            PlacenoMAX = m_Tablica.Compute("MAX(PlacenoIznos)", "PlacenoIznos IS NOT NULL" & AndString & m_StringFilter & " AND storno = 0")
        Catch ex As Exception
            PlacenoMAX = 0
        End Try

        Try
            PlacenoMIN = m_Tablica.Compute("MIN(PlacenoIznos)", "PlacenoIznos IS NOT NULL" & AndString & m_StringFilter & " AND storno = 0")
        Catch ex As Exception
            PlacenoMIN = 0
        End Try

        Try
            PlacenoAVG = m_Tablica.Compute("AVG(PlacenoIznos)", "PlacenoIznos IS NOT NULL" & AndString & m_StringFilter & " AND storno = 0")
        Catch ex As Exception
            PlacenoAVG = 0
        End Try

        ''''''''''''''''''''''' Kraj dizanja plaćenog '''''''''''''''''''''''

        Try
            RabatSUM = m_Tablica.Compute("SUM(Rabat)", "Rabat IS NOT NULL" & AndString & m_StringFilter & " AND storno = 0")
        Catch ex As Exception
            RabatSUM = 0
        End Try

        Try
            RabatMAX = m_Tablica.Compute("MAX(Rabat)", "Rabat IS NOT NULL" & AndString & m_StringFilter & " AND storno = 0")
        Catch ex As Exception
            RabatMAX = 0
        End Try

        Try
            RabatMIN = m_Tablica.Compute("MIN(Rabat)", "Rabat IS NOT NULL" & AndString & m_StringFilter & " AND storno = 0")
        Catch ex As Exception
            RabatMIN = 0
        End Try

        Try
            RabatAVG = m_Tablica.Compute("AVG(Rabat)", "Rabat IS NOT NULL" & AndString & m_StringFilter & " AND storno = 0")
        Catch ex As Exception
            RabatAVG = 0
        End Try

        Try
            OvisniSUM = m_Tablica.Compute("SUM(Ovisni)", "Ovisni IS NOT NULL" & AndString & m_StringFilter & " AND storno = 0")
        Catch ex As Exception
            OvisniSUM = 0
        End Try

        Try
            OvisniMAX = m_Tablica.Compute("MAX(Ovisni)", "Ovisni IS NOT NULL" & AndString & m_StringFilter & " AND storno = 0")
        Catch ex As Exception
            OvisniMAX = 0
        End Try

        Try
            OvisniMIN = m_Tablica.Compute("MIN(Ovisni)", "Ovisni IS NOT NULL" & AndString & m_StringFilter & " AND storno = 0")
        Catch ex As Exception
            OvisniMIN = 0
        End Try

        Try
            OvisniAVG = m_Tablica.Compute("AVG(Ovisni)", "Ovisni IS NOT NULL" & AndString & m_StringFilter & " AND storno = 0")
        Catch ex As Exception
            OvisniAVG = 0
        End Try

        Try
            IznosSUM = m_Tablica.Compute("SUM(Iznos)", "Iznos IS NOT NULL" & AndString & m_StringFilter & " AND storno = 0")
        Catch ex As Exception
            IznosSUM = 0
        End Try

        Try
            IznosMAX = m_Tablica.Compute("MAX(Iznos)", "Iznos IS NOT NULL" & AndString & m_StringFilter & " AND storno = 0")
        Catch ex As Exception
            IznosMAX = 0
        End Try

        Try
            IznosMIN = m_Tablica.Compute("MIN(Iznos)", "Iznos IS NOT NULL" & AndString & m_StringFilter & " AND storno = 0")
        Catch ex As Exception
            IznosMIN = 0
        End Try

        Try
            IznosAVG = m_Tablica.Compute("AVG(Iznos)", "Iznos IS NOT NULL" & AndString & m_StringFilter & " AND storno = 0")
        Catch ex As Exception
            IznosAVG = 0
        End Try
        Try
            PorezSUM = m_Tablica.Compute("SUM(Porez)", "Porez IS NOT NULL" & AndString & m_StringFilter & " AND storno = 0")
        Catch ex As Exception
            PorezSUM = 0
        End Try
        Try
            PorezMAX = m_Tablica.Compute("MAX(Porez)", "Porez IS NOT NULL" & AndString & m_StringFilter & " AND storno = 0")
        Catch ex As Exception
            PorezMAX = 0
        End Try

        Try
            PorezMIN = m_Tablica.Compute("MIN(Porez)", "Porez IS NOT NULL" & AndString & m_StringFilter & " AND storno = 0")
        Catch ex As Exception
            PorezMIN = 0
        End Try

        Try
            PorezAVG = m_Tablica.Compute("AVG(Porez)", "Porez IS NOT NULL" & AndString & m_StringFilter & " AND storno = 0")
        Catch ex As Exception
            PorezAVG = 0
        End Try
        Try
            UkupnoSUM = m_Tablica.Compute("SUM(Ukupno)", "Ukupno IS NOT NULL" & AndString & m_StringFilter & " AND storno = 0")
        Catch ex As Exception
            UkupnoSUM = 0
        End Try

        Try
            UkupnoMAX = m_Tablica.Compute("MAX(Ukupno)", "Ukupno IS NOT NULL" & AndString & m_StringFilter & " AND storno = 0")
        Catch ex As Exception
            UkupnoMAX = 0
        End Try

        Try
            UkupnoMIN = m_Tablica.Compute("MIN(Ukupno)", "Ukupno IS NOT NULL" & AndString & m_StringFilter & " AND storno = 0")
        Catch ex As Exception
            UkupnoMIN = 0
        End Try

        Try
            UkupnoAVG = m_Tablica.Compute("AVG(Ukupno)", "Ukupno IS NOT NULL" & AndString & m_StringFilter & " AND storno = 0")
        Catch ex As Exception
            UkupnoAVG = 0
        End Try

        Try
            ProdajaSUM = m_Tablica.Compute("SUM(Prodaja)", "Prodaja IS NOT NULL" & AndString & m_StringFilter & " AND storno = 0")
        Catch ex As Exception
            ProdajaSUM = 0
        End Try

        Try
            ProdajaMAX = m_Tablica.Compute("MAX(Prodaja)", "Prodaja IS NOT NULL" & AndString & m_StringFilter & " AND storno = 0")
        Catch ex As Exception
            ProdajaMAX = 0
        End Try

        Try
            ProdajaMIN = m_Tablica.Compute("MIN(Prodaja)", "Prodaja IS NOT NULL" & AndString & m_StringFilter & " AND storno = 0")
        Catch ex As Exception
            ProdajaMIN = 0
        End Try

        Try
            ProdajaAVG = m_Tablica.Compute("AVG(Prodaja)", "Prodaja IS NOT NULL" & AndString & m_StringFilter & " AND storno = 0")
        Catch ex As Exception
            ProdajaAVG = 0
        End Try

        ' No SUM is computed for RazlikaIznos, since RazlikaSUM is derived from UkupnoSUM and
        ' PlacenoSUM. Only MAX, MIN and AVG of the outstanding amounts are computed here.
        Try
            RazlikaMAX = m_Tablica.Compute("MAX(RazlikaIznos)", "RazlikaIznos IS NOT NULL" & AndString & m_StringFilter & " AND storno = 0")
        Catch ex As Exception
            RazlikaMAX = 0
        End Try

        Try
            RazlikaMIN = m_Tablica.Compute("MIN(RazlikaIznos)", "RazlikaIznos IS NOT NULL" & AndString & m_StringFilter & " AND storno = 0")
        Catch ex As Exception
            RazlikaMIN = 0
        End Try

        Try
            RazlikaAVG = m_Tablica.Compute("AVG(RazlikaIznos)", "RazlikaIznos IS NOT NULL" & AndString & m_StringFilter & " AND storno = 0")
        Catch ex As Exception
            RazlikaAVG = 0
        End Try
        GoTo Zavrsi
' When the table has no rows, every figure is reset to 0 so the figures of an earlier load do not
' remain.
Kraj:
        KupovnaSUM = 0
        KupovnaMAX = 0
        KupovnaMIN = 0
        KupovnaAVG = 0
        PlacenoSUM = 0
        PlacenoMAX = 0
        PlacenoMIN = 0
        PlacenoAVG = 0
        RabatSUM = 0
        RabatMAX = 0
        RabatMIN = 0
        RabatAVG = 0
        OvisniSUM = 0
        OvisniMAX = 0
        OvisniMIN = 0
        OvisniAVG = 0
        IznosSUM = 0
        IznosMAX = 0
        IznosMIN = 0
        IznosAVG = 0
        PorezSUM = 0
        PorezMAX = 0
        PorezMIN = 0
        PorezAVG = 0
        UkupnoSUM = 0
        UkupnoMAX = 0
        UkupnoMIN = 0
        UkupnoAVG = 0
        ProdajaSUM = 0
        ProdajaMAX = 0
        ProdajaMIN = 0
        ProdajaAVG = 0
        RazlikaMAX = 0
        RazlikaMIN = 0
        RazlikaAVG = 0
        RazlikaSUM = 0
Zavrsi:
        ' Both paths end here. Assigning RazlikaSUM stores nothing but raises its PropertyChanged,
        ' so bindings re-read the derived value after the other figures changed.
        RazlikaSUM = 0
    End Sub

    ''' <summary>
    ''' Toggles Placeno of one invoice row in a transaction. Going from 0 to 1 adds a
    ''' UFakturePlacanje row and, when IDZiro is above -1, a ZiracPromet row. Going back to 0
    ''' deletes those rows. Along the way the partner's Potrazuje, the FondoviPrometi rows, the
    ''' Stanje in TablaZiro and the fund displays are updated. On failure the transaction is rolled
    ''' back, and the row's Placeno and the partner's Potrazuje get back the values captured before
    ''' the change.
    ''' </summary>
    Public Function CheckFakture(redak As DataRow, IDZiro As Integer) As Boolean
        Dim PromijeniUPlaceno As Integer

        Dim FondIDRefresh As New ArrayList
        ' Captured before any change so the Catch can restore the row.
        Dim StaroPlaceno As Object = redak("Placeno")
        Dim RedPartner As DataRow = Nothing
        Dim StaroPotrazuje As Object = Nothing

        Using dbKonekcija As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Dim transDB As SQLiteTransaction = Nothing
            Try
                kGlavna.Popunjavam = True
                dbKonekcija.Open()
                transDB = dbKonekcija.BeginTransaction
                ' PromijeniUPlaceno starts at 0, so it becomes 1 only when Placeno is currently 0.
                ' Any other Placeno value leads to 0.
                If CInt(redak("Placeno")) = 0 Then PromijeniUPlaceno = 1
                Dim dbNaredba As String = "UPDATE UFakture SET Placeno = " & PromijeniUPlaceno.ToString & ", "
                dbNaredba &= "PlacenoDatum = @PlacenoDatum" & " WHERE ID = " & redak("ID").ToString
                Dim dbKomanda As New SQLiteCommand(dbNaredba, dbKonekcija)
                dbKomanda.Transaction = transDB
                ' PlacenoDatum is set to Now when changing to 1 and to NULL when changing to 0.
                If PromijeniUPlaceno = 1 Then
                    dbKomanda.Parameters.AddWithValue("@PlacenoDatum", Now)
                Else
                    dbKomanda.Parameters.AddWithValue("@PlacenoDatum", DBNull.Value)
                End If

                ' The remaining steps run only when the UPDATE hit exactly one row; otherwise the
                ' thrown exception takes the rollback path.
                If dbKomanda.ExecuteNonQuery = 1 Then
                    If Not PromijeniUPlaceno = 0 Then
                        ' The payment amount is read from Sveukupno in the database, not from the
                        ' row. The statement reuses the @PlacenoDatum parameter, so the payment
                        ' Datum equals the new PlacenoDatum.
                        dbNaredba = "INSERT INTO UFakturePlacanje (IDUFakture, Datum, Iznos, rbr)" &
                        " VALUES (" & redak("ID").ToString & ", @PlacenoDatum, (SELECT Sveukupno FROM UFakture WHERE ID =" & redak("ID").ToString & "), 0)"
                    End If
                    dbKomanda.CommandText = dbNaredba

                    dbKomanda.ExecuteNonQuery()
                    ' The row changes in memory before the commit; the Catch puts the old value
                    ' back if a later step fails.
                    redak("Placeno") = PromijeniUPlaceno
                    Dim Partner() As DataRow = kGlavna.TablaPartneri.Select("ID = " & redak("Partner").ToString)

                    If Partner.Length = 1 Then
                        RedPartner = Partner(0)
                        StaroPotrazuje = Partner(0)("Potrazuje")
                        If PromijeniUPlaceno = 1 Then
                            ' Potrazuje moves by the row's Ukupno: 5000 with an invoice of 1200
                            ' becomes 3800 when Placeno goes to 1, and returns to 5000 when it
                            ' goes back to 0.
                            Partner(0)("Potrazuje") = CDec(Partner(0)("Potrazuje")) - CDec(redak("Ukupno"))
                        Else
                            Partner(0)("Potrazuje") = CDec(Partner(0)("Potrazuje")) + CDec(redak("Ukupno"))
                        End If
                    End If

                    If PromijeniUPlaceno = 1 Then
                        If IDZiro > -1 Then
                            ' last_insert_rowid gives the ID of the UFakturePlacanje row inserted
                            ' above on this connection, and that ID becomes the movement's
                            ' IDDokument.
                            dbKomanda.CommandText = "SELECT last_insert_rowid()"
                            Dim IDPlacanje As Object = dbKomanda.ExecuteScalar
                            dbKomanda.CommandText = "SELECT MAX(ID) FROM ZiracPromet"
                            ' The movement ID is the current maximum plus 1, or 0 when ZiracPromet
                            ' is empty and MAX returns NULL.
                            Dim vrati As Object = dbKomanda.ExecuteScalar
                            Dim IDPromet As Integer
                            If Not vrati Is Nothing Then
                                If Not vrati.Equals(DBNull.Value) Then
                                    IDPromet = CInt(vrati) + 1
                                Else
                                    IDPromet = 0
                                End If
                            Else
                                IDPromet = 0
                            End If
                            dbKomanda.CommandText = "INSERT INTO ZiracPromet(ID, Datum, Iznos, Vrsta, Komentar, IDZirac, IDDokument, VrstaDokumenta) VALUES (@ID, @Datum, @Iznos, 2, @Komentar, @IDZirac,@IDDokument, @VrstaDokumenta)"
                            With dbKomanda.Parameters
                                ' Clearing the parameters drops @PlacenoDatum, which is left over
                                ' from the earlier statements.
                                .Clear()
                                .AddWithValue("@ID", IDPromet)
                                .AddWithValue("@Datum", Now)
                                ' The amount is stored negated, so an invoice with Ukupno 1200
                                ' produces a ZiracPromet row of -1200.
                                .AddWithValue("@Iznos", (-CDec(redak("Ukupno"))))
                                .AddWithValue("@Komentar", "Isplata generirana plaćanjem ulaznog računa br." & Chr(34) & redak("Broj").ToString & Chr(34))
                                .AddWithValue("@IDZirac", IDZiro)
                                .AddWithValue("@IDDokument", IDPlacanje)
                                .AddWithValue("@VrstaDokumenta", 2)
                            End With
                            dbKomanda.ExecuteNonQuery()
                        End If
                    Else
                        ' The ZiracPromet rows are deleted before the UFakturePlacanje rows,
                        ' because their subquery finds them through this invoice's payment IDs.
                        dbNaredba = "DELETE FROM  ZiracPromet WHERE IDDokument " &
                        "IN (SELECT ID FROM UFakturePlacanje WHERE IDUFakture =" & redak("ID").ToString & ") And Vrsta = 2"
                        dbKomanda.CommandText = dbNaredba
                        dbKomanda.ExecuteNonQuery()

                        dbNaredba = "DELETE FROM UFakturePlacanje WHERE IDUFakture =" & redak("ID").ToString
                        dbKomanda.CommandText = dbNaredba
                        dbKomanda.ExecuteNonQuery()
                    End If
                    ' Fund bookings run on the same command and transaction, so an exception there
                    ' also rolls back the Placeno change. The fund IDs touched are collected in
                    ' FondIDRefresh.
                    RijesiFondove(dbKomanda, PromijeniUPlaceno = 1, redak("ID"), FondIDRefresh)

                    transDB.Commit()
                    CheckFakture = True
                Else
                    Throw New Exception("Promjena nije uspijela !!!")
                End If
            Catch ex As Exception
                CheckFakture = False
                transDB.Rollback()
                redak("Placeno") = StaroPlaceno
                If Not RedPartner Is Nothing Then RedPartner("Potrazuje") = StaroPotrazuje
                MsgBox(ex.Message)
            Finally
                dbKonekcija.Close()
                kGlavna.Popunjavam = False
            End Try

        End Using
        If Not kGlavna.kZiroUplateIsplate Is Nothing Then
            If kGlavna.kZiroUplateIsplate.IDOdabraniZiro = IDZiro Then
                kGlavna.kZiroUplateIsplate.IDOdabraniZiro = IDZiro
            End If
        End If
        Dim drZiro() As DataRow = kGlavna.TablaZiro.Select("ID = " & IDZiro.ToString)

        ' Stanje moves by Ukupno in the same direction as Potrazuje: 10000 becomes 8800 for an
        ' invoice of 1200 when Placeno goes to 1.
        If drZiro.Length = 1 And CheckFakture = True Then
            If PromijeniUPlaceno = 1 Then
                drZiro(0)("Stanje") = CDec(drZiro(0)("Stanje")) - CDec(redak("Ukupno"))
            Else
                drZiro(0)("Stanje") = CDec(drZiro(0)("Stanje")) + CDec(redak("Ukupno"))
            End If
        End If

        ' Each collected fund is refreshed once per time it was added, so a fund added twice is
        ' refreshed twice.
        If FondIDRefresh.Count > 0 And CheckFakture = True Then
            For iFond = 0 To FondIDRefresh.Count - 1
                kGlavna.RefreshFond(CInt(FondIDRefresh(iFond)), True)
            Next
        End If
        Exit Function
    End Function
    ''' <summary>
    ''' Books or removes the FondoviPrometi rows of one invoice (VrstaDokument 2) on the caller's
    ''' command and transaction. When _Placeno is True, earlier rows are replaced with one row for
    ''' the purchase value and one per IDPorez; when it is False, the rows are deleted. Fund IDs
    ''' whose rows changed are appended to _TablicaFondRefresh. Exceptions are rethrown so the
    ''' caller can roll back.
    ''' </summary>
    Public Function RijesiFondove(dbKomanda As SQLiteCommand, _Placeno As Boolean, id_faktura As Integer, _TablicaFondRefresh As ArrayList) As Boolean
        ' This lookup runs before the Try. If no fund has Uvjetan = -1, indexing the empty result
        ' throws straight to the caller.
        Dim IDFondRabat As Integer = kGlavna.TablicaFondovi.Select("Uvjetan = -1")(0).Item("ID")
        Try
            dbKomanda.Parameters.Clear()
            If _Placeno = True Then ' Faktura se oznacava kao placena
                Dim tablicaPrometi As New DataTable("Prometi")
                With tablicaPrometi.Columns
                    .Add("ID", GetType(Integer))
                    .Item("ID").AutoIncrementSeed = 1
                    .Item("ID").AutoIncrement = True
                    .Add("IDFond", GetType(Integer))
                    .Add("Iznos", GetType(Decimal))
                    .Add("Komentar", GetType(String))
                    .Add("IDPrometParent", GetType(Integer))
                End With
                ' IFNULL turns an empty FondoviPrometi into 0, so local IDs start at 1. Otherwise
                ' they continue after the current maximum, for example 41, 42, 43 after 40.
                dbKomanda.CommandText = "SELECT IFNULL(MAX(ID),0) FROM FondoviPrometi"
                Dim max As Object = dbKomanda.ExecuteScalar
                If Not max Is Nothing Then
                    tablicaPrometi.Columns("ID").AutoIncrementSeed = CInt(max) + 1
                End If

                Dim IDFondPDV As Integer = kGlavna.TablicaFondovi.Select("Uvjetan = -3")(0).Item("ID")

                ' Holds one accumulator per TablaPorezi ID, each starting at 0, so an IDPorez with
                ' no lines on the invoice produces no movement.
                Dim hashFondPorez As New Hashtable
                For i = 0 To kGlavna.TablaPorezi.Rows.Count - 1
                    hashFondPorez.Add(CInt(kGlavna.TablaPorezi.Rows(i)("ID")), 0.0)
                Next
                Dim nabavaIznos As Decimal = 0D
                ' Groups the invoice's lines by T2.tbp, with each sum rounded to two decimals.
                ' Example: group 1 lines worth 100 with PorezNabava 25, and group 2 lines worth 50
                ' with PorezNabava 6.5, give a purchase value of 150 and accumulators of 25 and
                ' 6.5.
                dbKomanda.CommandText = "SELECT T2.tbp AS IDPorez, ROUND(SUM(PorezNabava),2) AS PorezIznos, ROUND(SUM(T2.NabCijena * T2.Kolicina),2) AS NabavaIznos " & _
                                        "FROM UFakture T1 LEFT OUTER JOIN UFaktureArtikli T2 ON T1.ID = T2.IDUfaktura " & _
                                        " INNER JOIN Artikli T3 ON T2.IDArtikal = T3.ID " & _
                                        "WHERE IDUfaktura = " & id_faktura.ToString & " AND IDArtikal IS NOT NULL AND IDArtikal >-1 GROUP BY T2.tbp "

                Dim dbread As SQLiteDataReader = dbKomanda.ExecuteReader
                While dbread.Read

                    ' Keeps a running purchase value over all groups, rounded again to two
                    ' decimals at each step.
                    nabavaIznos = Math.Round(CDec(dbread("NabavaIznos")) + nabavaIznos, 2)

                    ' Adds the group's rounded sum to its IDPorez accumulator. An IDPorez absent
                    ' from TablaPorezi is added as a new key by the Hashtable indexer.
                    hashFondPorez(CInt(dbread("IDPorez"))) = Math.Round(CDec(dbread("PorezIznos")) + CDec(hashFondPorez(CInt(dbread("IDPorez")))), 2) ' IznosPorez
                End While
                dbread.Close()
                dbread = Nothing

                ' Only a positive purchase value produces a row, booked negated on the fund with
                ' Uvjetan = -3: 150 becomes -150.
                If nabavaIznos > 0D Then
                    Dim drNabava As DataRow = tablicaPrometi.NewRow
                    drNabava("IDFond") = kGlavna.TablicaFondovi.Select("Uvjetan = -3")(0).Item("ID")
                    _TablicaFondRefresh.Add(CInt(drNabava("IDFond")))
                    drNabava("Iznos") = -(nabavaIznos)
                    drNabava("Komentar") = "Nabavna vrijednost robe"
                    tablicaPrometi.Rows.Add(drNabava)
                End If
                Dim Hashtab As IDictionaryEnumerator = hashFondPorez.GetEnumerator
                While Hashtab.MoveNext
                    Dim Entry As DictionaryEntry = Hashtab.Current
                    ' Each positive accumulator goes, negated, to the fund whose IDPorez matches
                    ' its key: 25 becomes -25.
                    If CDec(Entry.Value) > 0D Then

                        Dim drPDV As DataRow = tablicaPrometi.NewRow
                        drPDV("IDFond") = kGlavna.TablicaFondovi.Select("IDPorez = " & Entry.Key.ToString)(0).Item("ID")
                        _TablicaFondRefresh.Add(CInt(drPDV("IDFond")))
                        drPDV("Iznos") = -CDec(Entry.Value)
                        tablicaPrometi.Rows.Add(drPDV)
                        Entry.Value = 0
                    End If
                End While
                ' The document's existing rows are removed first, so repeating the operation does
                ' not double them. If any rows were removed, the Uvjetan = -1 fund is also flagged
                ' for refresh.
                dbKomanda.CommandText = "DELETE FROM FondoviPrometi WHERE IDDokument  = " & id_faktura.ToString & " AND VrstaDokument= 2 "

                If dbKomanda.ExecuteNonQuery > 0 Then
                    _TablicaFondRefresh.Add(IDFondRabat)
                End If
                If tablicaPrometi.Rows.Count > 0 Then
                    Dim Datum As Date = Now

                    dbKomanda.CommandText = "INSERT INTO FondoviPrometi(ID, IDFond, IDDokument, VrstaDokument, Datum, Iznos, Komentar) VALUES (@ID, @IDFond, @IDDokument, @VrstaDokument, @Datum, @Iznos, @Komentar)"
                    With dbKomanda.Parameters
                        ' The parameters are created once with their types; only their values
                        ' change for each inserted row.
                        .Add("@ID", DbType.Int32)
                        .Add("@IDFond", DbType.Int32)
                        .Add("@IDDokument", DbType.Int32)
                        .Add("@VrstaDokument", DbType.Int32)
                        .Add("@Datum", DbType.DateTime)
                        .Add("@Iznos", DbType.Decimal)
                        .Add("@Komentar", DbType.String)
                        .Add("@IDPrometParent", DbType.String)
                    End With
                    For i = 0 To tablicaPrometi.Rows.Count - 1
                        With dbKomanda.Parameters
                            .Item("@ID").Value = tablicaPrometi.Rows(i).Item("ID")
                            .Item("@IDFond").Value = tablicaPrometi.Rows(i).Item("IDFond")
                            .Item("@IDDokument").Value = id_faktura
                            .Item("@VrstaDokument").Value = 2
                            .Item("@Datum").Value = Datum
                            .Item("@Iznos").Value = tablicaPrometi.Rows(i).Item("Iznos")
                            .Item("@Komentar").Value = tablicaPrometi.Rows(i).Item("Komentar")
                        End With
                        dbKomanda.ExecuteNonQuery()
                    Next
                    ' The result is True only after at least one row was inserted. With nothing to
                    ' insert, the function ends at the default False, even though the old rows
                    ' were still deleted.
                    Return True
                End If
            Else    ' Faktura se oznacava kao neplacena
                ' FondoviPrometi
                dbKomanda.CommandText = "SELECT IDFond FROM FondoviPrometi WHERE IDDokument = " & id_faktura.ToString & " AND VrstaDokument = 2 AND IDPrometParent IS NULL " & _
                    "GROUP BY IDFond"
                ' Before the deletes remove them, collects the funds of rows that have no
                ' IDPrometParent.
                Dim dbRead As SQLiteDataReader = dbKomanda.ExecuteReader
                While dbRead.Read
                    _TablicaFondRefresh.Add(CInt(dbRead(0)))
                End While
                dbRead.Close()
                dbRead = Nothing
                ' The Uvjetan = -1 fund's rows are deleted on their own, so that fund is flagged
                ' only when it actually had rows. The next DELETE removes every remaining row of
                ' the document.
                dbKomanda.CommandText = "DELETE FROM FondoviPrometi WHERE IDDokument = " & id_faktura.ToString & " AND VrstaDokument= 2 AND IDFond =" & IDFondRabat.ToString
                If dbKomanda.ExecuteNonQuery > 0 Then
                    _TablicaFondRefresh.Add(IDFondRabat)
                End If
                dbKomanda.CommandText = "DELETE FROM FondoviPrometi WHERE IDDokument = " & id_faktura.ToString & " AND VrstaDokument =2 "

                dbKomanda.ExecuteNonQuery()
                RijesiFondove = True

                ' The Uvjetan = -3 fund is flagged on this path whether or not it had any rows.
                _TablicaFondRefresh.Add(CInt(kGlavna.TablicaFondovi.Select("Uvjetan = -3")(0).Item("ID")))

            End If
        Catch ex As Exception
            Throw
        End Try
    End Function


#Region "IDisposable Support"

    Private disposedValue As Boolean = False ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Runs the cleanup once: it disposes the invoice table and clears the global kUFakture
        ' reference set in the constructor. disposedValue stops a second call from touching the
        ' disposed table.
        If Not Me.disposedValue Then
            Me.m_Tablica.Dispose()
            kUFakture = Nothing
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region


    Sub New()
        ' The default range runs from the first day of the current year, one second after
        ' midnight, to the end of today. Both widest-loaded bounds start equal to it, so the first
        ' Popuni loads exactly this range.
        m_DatumOd = New Date(Now.Year, 1, 1, 0, 0, 1)
        _StariDatumOd = m_DatumOd
        m_DatumDo = New Date(Now.Year, Now.Month, Now.Day, 23, 59, 59)
        _StariDatumDo = m_DatumDo
        m_Partner = -1
        ' This runs before the tables exist, so it only builds the filter; the handler returns at
        ' its Nothing check.
        Call FilterString()

        Call InicijalizirajTablice()
        ' Loads the initial rows. Its closing handler call computes the first figures with the
        ' filter built above.
        Call Popuni()
        ' Registers this instance in kUFakture, which Dispose clears again.
        kUFakture = Me
        AddHandler m_Tablica.RowChanged, AddressOf Tabla_RowChanged

    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Every aggregate setter raises this with its own property name, so bound controls re-read
    ''' only that figure.
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    Public Property Tablica As DataTable
        Set(value As DataTable)
        End Set
        Get
            Return m_Tablica
        End Get
    End Property

    '''''''''''''' KUPOVNE VRIJEDNOSTI

    'Kupovna
    Public Property KupovnaSUM() As Decimal
        Set(ByVal value As Decimal)
            ' All the aggregate properties below follow the same pattern: store the value, then
            ' notify. Each Compute result is converted to Decimal on assignment, and that
            ' conversion is where a DBNull result throws for the callers' Catch blocks.
            m_KupovnaSUM = value
            Call NotifyPropertyChanged("KupovnaSUM")
        End Set
        Get
            Return m_KupovnaSUM
        End Get
    End Property

    Public Property KupovnaMAX() As Decimal
        Set(ByVal value As Decimal)
            m_KupovnaMAX = value
            Call NotifyPropertyChanged("KupovnaMAX")
        End Set
        Get
            Return m_KupovnaMAX
        End Get
    End Property

    Public Property KupovnaMIN() As Decimal
        Set(ByVal value As Decimal)
            m_KupovnaMIN = value
            Call NotifyPropertyChanged("KupovnaMIN")
        End Set
        Get
            Return m_KupovnaMIN
        End Get
    End Property

    Public Property KupovnaAVG() As Decimal
        Set(ByVal value As Decimal)
            m_KupovnaAVG = value
            Call NotifyPropertyChanged("KupovnaAVG")
        End Set
        Get
            Return m_KupovnaAVG
        End Get
    End Property

    ''''''''''''''' PLACENA VRIJEDNOST
    ''Placeno
    Public Property PlacenoSUM() As Decimal
        Set(ByVal value As Decimal)
            m_PlacenoSUM = value
            Call NotifyPropertyChanged("PlacenoSUM")
        End Set
        Get
            Return m_PlacenoSUM
        End Get
    End Property

    Public Property PlacenoMAX() As Decimal
        Set(ByVal value As Decimal)
            m_PlacenoMAX = value
            Call NotifyPropertyChanged("PlacenoMAX")
        End Set
        Get
            Return m_PlacenoMAX
        End Get
    End Property

    Public Property PlacenoMIN() As Decimal
        Set(ByVal value As Decimal)
            m_PlacenoMIN = value
            Call NotifyPropertyChanged("PlacenoMIN")
        End Set
        Get
            Return m_PlacenoMIN
        End Get
    End Property

    Public Property PlacenoAVG() As Decimal
        Set(ByVal value As Decimal)
            m_PlacenoAVG = value
            Call NotifyPropertyChanged("PlacenoAVG")
        End Set
        Get
            Return m_PlacenoAVG
        End Get
    End Property

    '''''''''''''' RABAT

    'Rabat
    Public Property RabatSUM() As Decimal
        Set(ByVal value As Decimal)
            m_RabatSUM = value
            Call NotifyPropertyChanged("RabatSUM")
        End Set
        Get
            Return m_RabatSUM
        End Get
    End Property

    Public Property RabatMAX() As Decimal
        Set(ByVal value As Decimal)
            m_RabatMAX = value
            Call NotifyPropertyChanged("RabatMAX")
        End Set
        Get
            Return m_RabatMAX
        End Get
    End Property

    Public Property RabatMIN() As Decimal
        Set(ByVal value As Decimal)
            m_RabatMIN = value
            Call NotifyPropertyChanged("RabatMIN")
        End Set
        Get
            Return m_RabatMIN
        End Get
    End Property

    Public Property RabatAVG() As Decimal
        Set(ByVal value As Decimal)
            m_RabatAVG = value
            Call NotifyPropertyChanged("RabatAVG")
        End Set
        Get
            Return m_RabatAVG
        End Get
    End Property


    '''''' IZNOS

    'Iznos
    Public Property IznosSUM() As Decimal
        Set(ByVal value As Decimal)
            m_IznosSUM = value
            Call NotifyPropertyChanged("IznosSUM")
        End Set
        Get
            Return m_IznosSUM
        End Get
    End Property

    Public Property IznosMAX() As Decimal
        Set(ByVal value As Decimal)
            m_IznosMAX = value
            Call NotifyPropertyChanged("IznosMAX")
        End Set
        Get
            Return m_IznosMAX
        End Get
    End Property

    Public Property IznosMIN() As Decimal
        Set(ByVal value As Decimal)
            m_IznosMIN = value
            Call NotifyPropertyChanged("IznosMIN")
        End Set
        Get
            Return m_IznosMIN
        End Get
    End Property


    Public Property IznosAVG() As Decimal
        Set(ByVal value As Decimal)
            m_IznosAVG = value
            Call NotifyPropertyChanged("IznosAVG")
        End Set
        Get
            Return m_IznosAVG
        End Get
    End Property


    ''''' OVISNI

    'Ovisni
    Public Property OvisniSUM() As Decimal
        Set(ByVal value As Decimal)
            m_OvisniSUM = value
            Call NotifyPropertyChanged("OvisniSUM")
        End Set
        Get
            Return m_OvisniSUM
        End Get
    End Property

    Public Property OvisniMAX() As Decimal
        Set(ByVal value As Decimal)
            m_OvisniMAX = value
            Call NotifyPropertyChanged("OvisniMAX")
        End Set
        Get
            Return m_OvisniMAX
        End Get
    End Property

    Public Property OvisniMIN() As Decimal
        Set(ByVal value As Decimal)
            m_OvisniMIN = value
            Call NotifyPropertyChanged("OvisniMIN")
        End Set
        Get
            Return m_OvisniMIN
        End Get
    End Property


    Public Property OvisniAVG() As Decimal
        Set(ByVal value As Decimal)
            m_OvisniAVG = value
            Call NotifyPropertyChanged("OvisniAVG")
        End Set
        Get
            Return m_OvisniAVG
        End Get
    End Property

    ''''' PRODAJA

    'Prodaja
    Public Property ProdajaSUM() As Decimal
        Set(ByVal value As Decimal)
            m_ProdajaSUM = value
            Call NotifyPropertyChanged("ProdajaSUM")
        End Set
        Get
            Return m_ProdajaSUM
        End Get
    End Property

    Public Property ProdajaMAX() As Decimal
        Set(ByVal value As Decimal)
            m_ProdajaMAX = value
            Call NotifyPropertyChanged("ProdajaMAX")
        End Set
        Get
            Return m_ProdajaMAX
        End Get
    End Property

    Public Property ProdajaMIN() As Decimal
        Set(ByVal value As Decimal)
            m_ProdajaMIN = value
            Call NotifyPropertyChanged("ProdajaMIN")
        End Set
        Get
            Return m_ProdajaMIN
        End Get
    End Property

    Public Property ProdajaAVG() As Decimal
        Set(ByVal value As Decimal)
            m_ProdajaAVG = value
            Call NotifyPropertyChanged("ProdajaAVG")
        End Set
        Get
            Return m_ProdajaAVG
        End Get
    End Property


    ''''' RAZLIKA

    'Razlika
    Public Property RazlikaSUM() As Decimal
        Set(ByVal value As Decimal)
            ' The assigned value is not stored; setting RazlikaSUM only raises its notification.
            Call NotifyPropertyChanged("RazlikaSUM")
        End Set
        Get
            ' The value is derived on each read: UkupnoSUM 400 and PlacenoSUM 150 give 250.
            Return m_UkupnoSUM - m_PlacenoSUM
        End Get
    End Property


    Public Property RazlikaMAX() As Decimal
        Set(ByVal value As Decimal)
            m_RazlikaMAX = value
            Call NotifyPropertyChanged("RazlikaMAX")
        End Set
        Get
            Return m_RazlikaMAX
        End Get
    End Property

    Public Property RazlikaMIN() As Decimal
        Set(ByVal value As Decimal)
            m_RazlikaMIN = value
            Call NotifyPropertyChanged("RazlikaMIN")
        End Set
        Get
            Return m_RazlikaMIN
        End Get
    End Property


    Public Property RazlikaAVG() As Decimal
        Set(ByVal value As Decimal)
            m_RazlikaAVG = value
            Call NotifyPropertyChanged("RazlikaAVG")
        End Set
        Get
            Return m_RazlikaAVG
        End Get
    End Property

    '''''''' UKUPNO SA PDV

    'Ukupno
    Public Property UkupnoSUM() As Decimal
        Set(ByVal value As Decimal)
            m_UkupnoSUM = value
            Call NotifyPropertyChanged("UkupnoSUM")
        End Set
        Get
            Return m_UkupnoSUM
        End Get
    End Property

    Public Property UkupnoMAX() As Decimal
        Set(ByVal value As Decimal)
            m_UkupnoMAX = value
            Call NotifyPropertyChanged("UkupnoMAX")
        End Set
        Get
            Return m_UkupnoMAX
        End Get
    End Property

    Public Property UkupnoMIN() As Decimal
        Set(ByVal value As Decimal)
            m_UkupnoMIN = value
            Call NotifyPropertyChanged("UkupnoMIN")
        End Set
        Get
            Return m_UkupnoMIN
        End Get
    End Property

    Public Property UkupnoAVG() As Decimal
        Set(ByVal value As Decimal)
            m_UkupnoAVG = value
            Call NotifyPropertyChanged("UkupnoAVG")
        End Set
        Get
            Return m_UkupnoAVG
        End Get
    End Property

    Public Property PorezSUM() As Decimal
        Set(ByVal value As Decimal)
            m_PorezSUM = value
            Call NotifyPropertyChanged("PorezSUM")
        End Set
        Get
            Return m_PorezSUM
        End Get
    End Property

    Public Property PorezMAX() As Decimal
        Set(ByVal value As Decimal)
            m_PorezMAX = value
            Call NotifyPropertyChanged("PorezMAX")
        End Set
        Get
            Return m_PorezMAX
        End Get
    End Property

    Public Property PorezMIN() As Decimal
        Set(ByVal value As Decimal)
            m_PorezMIN = value
            Call NotifyPropertyChanged("PorezMIN")
        End Set
        Get
            Return m_PorezMIN
        End Get
    End Property

    Public Property PorezAVG() As Decimal
        Set(ByVal value As Decimal)
            m_PorezAVG = value
            Call NotifyPropertyChanged("PorezAVG")
        End Set
        Get
            Return m_PorezAVG
        End Get
    End Property

End Class
