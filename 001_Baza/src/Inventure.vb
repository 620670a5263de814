Imports System.Data
Imports System.Data.SQLite

''' <summary>
''' Holds the inventories for a date range in Tablica and the article lines of one selected
''' inventory in TablicaArtikli, and raises PropertyChanged for the totals and after rows are
''' removed from the grid.
''' </summary>
Public Class Inventure
    Implements IDisposable, ComponentModel.INotifyPropertyChanged


    ''' <summary>
    ''' Setting this reloads TablicaArtikli for the new ID unless a fill is in progress; -1 means
    ''' nothing is selected and empties the article table.
    ''' </summary>
    Public Property SelektiraniID As Integer
        Get
            Return _SelektiraniID
        End Get
        Set
            _SelektiraniID = Value
            If (Not _Popunjavam) Then PopuniArtikle()
        End Set
    End Property

    Private m_Tablica As DataTable
    ''' <summary>
    ''' Article lines of the inventory in SelektiraniID; its first nine columns are filled by
    ''' position from PopuniArtikle's query, and the rest are computed expressions.
    ''' </summary>
    Private _TablicaArtikli As DataTable

    Public Property TablicaArtikli As DataTable
        Get
            Return _TablicaArtikli
        End Get
        Set
        End Set
    End Property

    ''' <summary>
    ''' While True, changes to SelektiraniID do not reload articles, so selection changes made while
    ''' rows are being replaced or removed trigger no article queries.
    ''' </summary>
    Public Property Popunjavam As Boolean
        Get
            Return _Popunjavam
        End Get
        Set
            _Popunjavam = Value
        End Set
    End Property


    Private m_SveUkupnoSUM As Decimal
    Private m_SveUkupnoMAX As Decimal
    Private m_SveUkupnoMIN As Decimal
    Private m_SveUkupnoAVG As Decimal

    Private m_DatumOd As Date
    Private m_DatumDo As Date
    Private m_StringFilter As String = String.Empty
    Private m_Zakljucena As Integer = 0
    ''' <summary>
    ''' Starts True, so no article load happens until the constructor's Popuni finishes and clears
    ''' it.
    ''' </summary>
    Private _Popunjavam As Boolean = True
    Private _SelektiraniID As Integer = -1


    Public Property BindFilter As String
        Get
            Return m_StringFilter
        End Get
        Set
        End Set
    End Property


    ''' <summary>
    ''' Earliest start date already loaded into Tablica; only moving DatumOd before it needs a
    ''' database reload.
    ''' </summary>
    Private _StariDatumOd As Date
    Public Property DatumOd As Date
        Get
            Return m_DatumOd
        End Get
        Set
            m_DatumOd = Value
            ' Narrowing the range needs no query because the loaded rows already cover it, and
            ' only widening reloads. E.g. with data loaded from 1 January, setting 1 March only
            ' changes the filter, while setting the previous 1 December reloads from 1 December.
            If _StariDatumOd > m_DatumOd Then
                _StariDatumOd = m_DatumOd
                Popuni()
            End If
            FilterString()
        End Set
    End Property


    ''' <summary>
    ''' Latest end date already loaded into Tablica, the counterpart of _StariDatumOd.
    ''' </summary>
    Private _StariDatumDo As Date
    Public Property DatumDo As Date
        Get
            Return m_DatumDo
        End Get
        Set
            m_DatumDo = Value
            ' Same widening rule as DatumOd: a later end reloads, and an earlier one only
            ' refilters.
            If _StariDatumDo < m_DatumDo Then
                _StariDatumDo = m_DatumDo
                Popuni()

            End If
            FilterString()
        End Set
    End Property

    ''' <summary>
    ''' 0 means no filter on Zakljucena; other values are shifted down by one in FilterString.
    ''' </summary>
    Public Property Zakljucena As Integer
        Get
            Return m_Zakljucena
        End Get
        Set
            m_Zakljucena = Value
            FilterString()
        End Set
    End Property

    Public Property Tablica As DataTable
        Get
            Return m_Tablica
        End Get
        Set
        End Set
    End Property

    Public Property SveUkupnoSUM As Decimal
        Get
            Return m_SveUkupnoSUM
        End Get
        Set
            m_SveUkupnoSUM = Value
            NotifyPropertyChanged("SveUkupnoSUM")
        End Set
    End Property

    Public Property SveUkupnoMAX As Decimal
        Get
            Return m_SveUkupnoMAX
        End Get
        Set
            m_SveUkupnoMAX = Value
            NotifyPropertyChanged("SveUkupnoMAX")
        End Set
    End Property

    Public Property SveUkupnoMIN As Decimal
        Get
            Return m_SveUkupnoMIN
        End Get
        Set
            m_SveUkupnoMIN = Value
            NotifyPropertyChanged("SveUkupnoMIN")
        End Set
    End Property

    Public Property SveUkupnoAVG As Decimal
        Get
            Return m_SveUkupnoAVG
        End Get
        Set
            m_SveUkupnoAVG = Value
            NotifyPropertyChanged("SveUkupnoAVG")
        End Set
    End Property


    ''' <summary>
    ''' Builds the empty schemas. It must run before Popuni and PopuniArtikle, because both write
    ''' into these tables by column position.
    ''' </summary>
    Private Function InicijalizirajTablice() As Byte

        Me.m_Tablica = New DataTable

        With m_Tablica.Columns

            ' Columns ID through Artikala receive, in order, the ten fields of Popuni's SELECT, so
            ' BrojArtikala lands in Artikala; BrojString is filled separately.
            .Add("ID", GetType(System.Int32))

            .Add("Broj", GetType(System.String))

            .Add("Datum", GetType(System.DateTime))

            .Add("Komentar", GetType(System.String))

            .Add("Zakljucena", GetType(System.Int32))

            .Add("NabavnaVrijednost", GetType(System.Decimal))
            .Add("ProdajnaVrijednost", GetType(System.Decimal))
            .Add("NabavnaRazlika", GetType(System.Decimal))
            .Add("ProdajnaRazlika", GetType(System.Decimal))

            .Add("Artikala", GetType(System.Int32))
            .Add("BrojString", GetType(System.String))

        End With

        _TablicaArtikli = New DataTable("Artikli")

        With _TablicaArtikli.Columns
            .Add("IDArtikal", GetType(System.Int32))
            .Add("Sifra", GetType(System.String))
            .Add("Naziv", GetType(System.String))
            .Add("KolicinaStara", GetType(System.Decimal))
            .Add("KolicinaNova", GetType(System.Decimal))

            .Add("NabCijena", GetType(System.Decimal))
            .Add("ProdCijena", GetType(System.Decimal))
            .Add("AVGNabCijena", GetType(System.Decimal))

            .Add("rbr", GetType(System.Int32))
            ' The DataTable recalculates these expression columns. E.g. KolicinaStara 10,
            ' KolicinaNova 7 and NabCijena 2 give Razlika -3, NabVrijednost 14 and NabRazlika -6.
            .Add("Razlika", GetType(System.Decimal), "KolicinaNova - KolicinaStara")

            .Add("NabVrijednost", GetType(System.Decimal), "KolicinaNova * NabCijena")
            .Add("ProdVrijednost", GetType(System.Decimal), "KolicinaNova * ProdCijena")
            .Add("AVGNabVrijednost", GetType(System.Decimal), "KolicinaNova * AVGNabCijena")

            .Add("NabRazlika", GetType(System.Decimal), "Razlika * NabCijena")
            .Add("ProdRazlika", GetType(System.Decimal), "Razlika * ProdCijena")
            .Add("AVGNabRazlika", GetType(System.Decimal), "Razlika * AVGNabCijena")

        End With

    End Function

    ''' <summary>
    ''' Builds a row filter keeping inventories in the date range that contain any article whose
    ''' Sifra is in strArtikli. That argument is pasted after IN, so it must already be a
    ''' parenthesised SQL list. The result is stored for BindFilter and returned.
    ''' </summary>
    Public Function PopuniFilter(strArtikli As String) As String

        Dim daLiJePrazno As Boolean

        Dim m_StrFilter As String = String.Empty
        Dim m_JeStroki As String = String.Empty


        Using sqlKonekcija As New SQLiteConnection(bOpcijeLokalno.ConnectionString)

            Try
                sqlKonekcija.Open()

                ' GROUP BY returns each inventory ID once, even when several matching articles are
                ' on it.
                Dim sqlUpit As String = "SELECT Inventure.ID FROM InventureArtikli LEFT JOIN Inventure ON InventureArtikli.IDInventure = Inventure.ID WHERE Sifra IN " & strArtikli & " GROUP BY Inventure.ID"

                ' CloseConnection closes the connection together with the reader.
                Dim sqlReader As SQLiteDataReader = (New SQLiteCommand(sqlUpit, sqlKonekcija)).ExecuteReader(CommandBehavior.CloseConnection)

                While sqlReader.Read

                    ' The first ID starts the expression and later ones are joined with OR; e.g.
                    ' IDs 3 and 8 give "ID = 3 OR ID = 8".
                    If Not daLiJePrazno Then

                        m_JeStroki = "ID = " & sqlReader(0).ToString
                        daLiJePrazno = True
                    Else
                        m_JeStroki &= " OR ID = " & sqlReader(0).ToString
                    End If

                End While

                sqlReader.Close()
                sqlReader = Nothing

            Catch ex As SQLiteException
                MsgBox(ex.Message)
            Finally

                sqlKonekcija.Close()
            End Try

        End Using

        ' Unlike FilterString, these bounds use DatumOd and DatumDo as stored, without stretching
        ' them to whole days.
        m_StrFilter = "Datum >= " & Vratidatum(m_DatumOd, False, True) & " AND Datum <= " & Vratidatum(m_DatumDo, True, True)

        If m_Zakljucena > -1 Then m_StringFilter &= " AND Zakljucena = " & m_Zakljucena.ToString

        If m_JeStroki.Length > 0 Then
            m_StrFilter &= " AND (" & m_JeStroki & ")"
        Else
            ' With no matching inventory, the filter gets a condition on ID -1, so the view shows
            ' no rows instead of falling back to the date condition alone.
            m_StrFilter &= " AND ID = -1"
        End If

        m_StringFilter = m_StrFilter

        Return m_StrFilter

    End Function

    ''' <summary>
    ''' Replaces the contents of TablicaArtikli with the article lines of SelektiraniID in rbr
    ''' order; a negative ID only empties the table.
    ''' </summary>
    Private Function PopuniArtikle() As Byte

        If _SelektiraniID > -1 Then

            Dim TablicaReda As DataRow = Nothing

            Using sqlKonekcija As New SQLiteConnection(bOpcijeLokalno.ConnectionString)

                Try

                    ' BeginLoadData suspends notifications and constraints during the bulk load.
                    ' EndLoadData in Finally restores them even when the query fails.
                    _TablicaArtikli.BeginLoadData()
                    _TablicaArtikli.Rows.Clear()
                    sqlKonekcija.Open()
                    ' The field order must match the first nine columns of TablicaArtikli. The
                    ' nested subquery yields AVGNabCijena: the average NabCijena of invoice lines
                    ' for the same article with artikal = 1 and storno = 0, dated before this
                    ' inventory's date. Prices on invoices from years before the one in the query
                    ' are divided by the constant shown. ifnull turns "no earlier purchase" into
                    ' 0.
                    Dim sqlUpit As String = "SELECT IDArtikal," & vbCrLf &
                                             "                                                       Sifra," & vbCrLf &
                                             "                                                       Naziv," & vbCrLf &
                                             "                                                       KolicinaStara," & vbCrLf &
                                             "                                                       KolicinaNova," & vbCrLf &
                                             "                                                       T1.NabCijena," & vbCrLf &
                                             "                                                       ProdCijena," & vbCrLf &
                                             "                                                       ifnull( (" & vbCrLf &
                                             "                                                                   SELECT AVG(CASE WHEN strftime('%Y', UFakture.Datum) < '2023' THEN NabCijena / 7.5345 ELSE NabCijena END) " & vbCrLf &
                                             "                                                                     FROM UFaktureArtikli" & vbCrLf &
                                             "                                                                          LEFT OUTER JOIN" & vbCrLf &
                                             "                                                                          UFakture ON IDUFaktura = UFakture.ID" & vbCrLf &
                                             "                                                                    WHERE artikal = 1 AND " & vbCrLf &
                                             "                                                                          UFaktureArtikli.IDArtikal = T1.IDArtikal AND " & vbCrLf &
                                             "                                                                          storno = 0 AND " & vbCrLf &
                                             "                                                                          UFakture.Datum < T3.Datum" & vbCrLf &
                                             "                                                               ), 0)," & vbCrLf &
                                             "                                                       rbr" & vbCrLf &
                                             "                                                  FROM InventureArtikli T1" & vbCrLf &
                                             "                                                       LEFT OUTER JOIN" & vbCrLf &
                                             "                                                       Inventure T3 ON IDInventure = T3.ID" & vbCrLf &
                                             "                                                       INNER JOIN" & vbCrLf &
                                             "                                                       Artikli T2 ON T1.IDArtikal = T2.ID" & vbCrLf &
                                             "                                                  WHERE IDInventure = " & _SelektiraniID.ToString & " ORDER BY rbr"

                    Dim sqlCMD As New SQLiteCommand(sqlUpit, sqlKonekcija)

                    Dim sqlReader As SQLiteDataReader = sqlCMD.ExecuteReader

                    While sqlReader.Read

                        TablicaReda = _TablicaArtikli.NewRow

                        ' Copies by ordinal, so reordering either the SELECT or the column list
                        ' shifts values into the wrong columns.
                        For i = 0 To sqlReader.FieldCount - 1
                            TablicaReda(i) = sqlReader(i)
                        Next

                        _TablicaArtikli.Rows.Add(TablicaReda)

                    End While

                    sqlReader.Close()
                    sqlReader = Nothing

                Catch ex As Exception
                    MsgBox(ex.Message)
                Finally

                    _TablicaArtikli.EndLoadData()
                    sqlKonekcija.Close()

                End Try

            End Using
        Else
            If _TablicaArtikli.Rows.Count > 0 Then _TablicaArtikli.Rows.Clear()
        End If

    End Function

    ''' <summary>
    ''' Removes one inventory row from Tablica only, without touching the database. Returns True
    ''' only when exactly one row has that ID, otherwise False.
    ''' </summary>
    Public Function MrezaBrisiInventuru(_id_inventura As Integer) As Boolean

        Try

            ' Raised so that a selection change caused by the removal does not load articles.
            Popunjavam = True

            If (Me.m_Tablica.Select("ID = " & _id_inventura.ToString)).Length = 1 Then
                Dim dRed As DataRow = Me.m_Tablica.Select("ID = " & _id_inventura.ToString)(0)
                Me.m_Tablica.Rows.Remove(dRed)
                Return True
            End If

        Catch ex As Exception
        Finally
            Popunjavam = False
            ' Raised in Finally, so listeners refresh whether the row was removed, not found or
            ' the removal failed.
            NotifyPropertyChanged("Tablica")
        End Try

    End Function

    ''' <summary>
    ''' With the default -1, clears Tablica and reloads every inventory between the widest loaded
    ''' dates. With an ID, re-reads only that inventory and updates its row in place, or appends it
    ''' if Tablica lacks it.
    ''' </summary>
    Public Function Popuni(Optional _id_inventura As Integer = -1) As Byte

        Dim TablicaReda As DataRow = Nothing

        Using sqlKonekcija As New SQLiteConnection(bOpcijeLokalno.ConnectionString)

            Try

                _Popunjavam = True

                ' Uses the widest loaded bounds, not DatumOd and DatumDo, since narrowing is left
                ' to the filter. The bounds cover whole days, from 00:00:00 to 23:59:59.
                Dim lDatumOd As New DateTime(_StariDatumOd.Year, _StariDatumOd.Month, _StariDatumOd.Day, 0, 0, 0)
                Dim lDatumDo As New DateTime(_StariDatumDo.Year, _StariDatumDo.Month, _StariDatumDo.Day, 23, 59, 59)

                If _id_inventura = -1 Then m_Tablica.Rows.Clear()

                sqlKonekcija.Open()

                Dim sqlUpit As String = "SELECT ID, Broj, Datum,Komentar, Zakljucena, NabavnaVrijednost, ProdajnaVrijednost, NabavnaRazlika, ProdajnaRazlika, BrojArtikala FROM Inventure "

                If _id_inventura = -1 Then
                    sqlUpit &= " WHERE Datum >= @DatumOd AND Datum <= @DatumDo "
                Else
                    ' A single-ID refresh ignores the date range, so a row outside it can be added
                    ' and is then hidden only by the filter.
                    sqlUpit &= " WHERE ID =" & _id_inventura.ToString
                End If

                sqlUpit &= " ORDER BY Datum"

                Dim sqlCMD As New SQLiteCommand(sqlUpit, sqlKonekcija)

                If _id_inventura = -1 Then
                    sqlCMD.Parameters.AddWithValue("@DatumOd", lDatumOd)
                    sqlCMD.Parameters.AddWithValue("@DatumDo", lDatumDo)
                End If

                Dim sqlReader As SQLiteDataReader = sqlCMD.ExecuteReader

                Dim JeZamijena As Boolean = False

                While sqlReader.Read

                    If _id_inventura = -1 Then
                        TablicaReda = m_Tablica.NewRow
                    Else
                        ' An existing row is changed between BeginEdit and EndEdit, so all its
                        ' field updates are committed as one edit.
                        If (m_Tablica.Select("ID = " & _id_inventura.ToString)).Length = 1 Then
                            JeZamijena = True

                            TablicaReda = Me.m_Tablica.Select("ID = " & _id_inventura.ToString)(0)
                            TablicaReda.BeginEdit()
                        Else
                            JeZamijena = False
                            TablicaReda = m_Tablica.NewRow
                        End If
                    End If

                    ' Fills the first ten columns by position from the SELECT list above.
                    For i = 0 To sqlReader.FieldCount - 1
                        TablicaReda(i) = sqlReader(i)
                    Next

                    ' The display number is Broj padded to at least three digits, plus the year of
                    ' Datum; a numeric Broj of 7 dated in 2024 gives "007/2024".
                    TablicaReda("BrojString") = (Format(sqlReader("Broj"), "00#") & "/" & Format(sqlReader("Datum"), "yyyy"))

                    If _id_inventura = -1 Then
                        m_Tablica.Rows.Add(TablicaReda)
                    Else
                        If JeZamijena Then
                            TablicaReda.EndEdit()
                            JeZamijena = False
                        Else
                            m_Tablica.Rows.Add(TablicaReda)
                        End If
                    End If

                End While

                sqlReader.Close()
                sqlReader = Nothing

            Catch ex As SQLite.SQLiteException
                MsgBox(ex.Message)
            Finally

                sqlKonekcija.Close()

            End Try
            _Popunjavam = False
        End Using

    End Function

    ''' <summary>
    ''' Rebuilds the row filter from DatumOd and DatumDo, stretched to whole days, plus the
    ''' Zakljucena choice. It stores the result for BindFilter and returns it.
    ''' </summary>
    Public Function FilterString() As String

        Dim lDatumOd As New DateTime(m_DatumOd.Year, m_DatumOd.Month, m_DatumOd.Day, 0, 0, 0)
        Dim lDatumDo As New DateTime(m_DatumDo.Year, m_DatumDo.Month, m_DatumDo.Day, 23, 59, 59)

        m_StringFilter = "Datum >= " & Vratidatum(lDatumOd, False, True) & " AND Datum <= " & Vratidatum(lDatumDo, True, True)

        ' Zakljucena is offset by one so that 0 can mean "any": 1 filters Zakljucena = 0, and 2
        ' filters Zakljucena = 1.
        If m_Zakljucena > 0 Then m_StringFilter &= " AND Zakljucena = " & (m_Zakljucena - 1).ToString

        Return m_StringFilter

    End Function


#Region "IDisposable Support"
    Private disposedValue As Boolean = False
    ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            ' Also clears kInventure, which the constructor set to this instance.
            Me.m_Tablica.Dispose()
            kInventure = Nothing
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)

        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' Deletes an inventory and its article lines in one transaction, then writes a log entry from
    ''' the row still held in Tablica. Returns True only when the commit succeeded.
    ''' </summary>
    Public Function BrisiInventuru(ByVal m_IDFakture As Integer) As Boolean

        Dim sqlTrans As SQLiteTransaction = Nothing

        Using sqlKonekcija As New SQLiteConnection(bOpcijeLokalno.ConnectionString)

            Try
                sqlKonekcija.Open()

                sqlTrans = sqlKonekcija.BeginTransaction

                Dim sqlCMD As New SQLiteCommand(String.Empty, sqlKonekcija)
                sqlCMD.Transaction = sqlTrans

                ' Child lines are deleted first. If the header delete then affects anything other
                ' than one row, the thrown exception rolls back the line deletes too.
                sqlCMD.CommandText = "DELETE FROM InventureArtikli WHERE IDInventure = " & m_IDFakture.ToString
                sqlCMD.ExecuteNonQuery()

                sqlCMD.CommandText = "DELETE FROM Inventure WHERE ID = " & m_IDFakture.ToString
                Dim iCount = sqlCMD.ExecuteNonQuery()

                If iCount <> 1 Then
                    Throw New Exception("Brisanje inventure nije uspijelo !!!")
                End If
                BrisiInventuru = True
                sqlTrans.Commit()

            Catch ex As Exception
                BrisiInventuru = False
                If sqlTrans IsNot Nothing Then sqlTrans.Rollback()
                MsgBox(ex.Message)

            Finally
                sqlKonekcija.Close()

            End Try

        End Using
        ' The log entry is built from the row in Tablica, so this method must run before
        ' MrezaBrisiInventuru removes it. A missing row throws at (0), and the log write is then
        ' skipped silently.
        If BrisiInventuru AndAlso bLog IsNot Nothing Then
            Try
                Dim drDokument As DataRow = Me.Tablica.Select("ID = " & m_IDFakture.ToString)(0)
                Dim strXML As String = bLog.SerijalizirajXML(drDokument)
                bLog.Upis(56, drDokument("Broj").ToString, strXML, CInt(drDokument("ID")), -1)
            Catch ex As Exception

            End Try
        End If

    End Function

    ''' <summary>
    ''' Registers itself in kInventure and sets the range from 1 January of the current year to the
    ''' end of today, then builds and loads the tables. The dates must be set first, because Popuni
    ''' reads the saved bounds.
    ''' </summary>
    Public Sub New()

        kInventure = Me
        m_DatumOd = New Date(Now.Year, 1, 1, 0, 0, 1)
        _StariDatumOd = m_DatumOd
        m_DatumDo = New Date(Now.Year, Now.Month, Now.Day, 23, 59, 59)
        _StariDatumDo = m_DatumDo
        FilterString()
        ' Must come before Popuni, which writes into m_Tablica.
        InicijalizirajTablice()

        Popuni()

    End Sub

    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(info))
    End Sub
    Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

End Class
