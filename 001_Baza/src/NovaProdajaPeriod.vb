' Collects the settings of a repeating schedule for one existing document, identified by a kind
' code and an ID, and saves them through SpremiPeriod in one SQLite transaction. The save inserts
' a Periodicni row and copies the document header into PeriodOsnovni and its line items into
' PeriodOsnovniArtikli. It then logs a PeriodicniIzvrseno row and marks the cached document row
' with the negated ID of that log row. Each insert takes the key of the one before it from
' last_insert_rowid, so the statements must run in this order on the same connection. Only the
' DatumDo and SvakogDatumaUMjesecu setters raise PropertyChanged.
Imports System.Data.SQLite
Public Class NovaProdajaPeriod
    Implements ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Chooses the source tables in SpremiPeriod: 0 reads Ponude and PonudaArtikli, 2 reads
    ''' FaktureMalo and FakturaArtikliMalo, and any other value keeps Fakture and FakturaArtikli.
    ''' </summary>
    Dim _VrstaDokumenta As Integer
    Dim _IDDokumenta As Integer
    ''' <summary>
    ''' Defaults to 12 and is saved as BrojIzvrsiti.
    ''' </summary>
    Dim _BrojPutaIzvrsiti As Integer = 12
    Dim _OpcijaRate As Integer
    Dim _BoolArtikalNaziv As Boolean
    Dim _UkupnoIznosRacuna As Decimal
    ''' <summary>
    ''' Takes the day of the month at the moment the object is constructed, so an instance built on
    ''' the 15th starts at 15.
    ''' </summary>
    Dim _SvakogDatumaUMjesecu As Integer = Now.Day
    Dim _SvakihBrojDana As Integer = 30
    Dim _SvakihBrojDanaValuta As Integer
    Dim _SvakogDanaUMjesecuKoji As Integer
    Dim _SvakogDanaUMjesecuDan As Integer
    Dim _DodatniTekstArtikli As String = String.Empty
    ''' <summary>
    ''' Stays Date.MaxValue unless a caller sets DatumDo, and is saved as the DatumDo column.
    ''' </summary>
    Dim _DatumDo As Date = Date.MaxValue
    Dim _OpcijaZavrsetak As Integer

    Public Sub New(m_vrsta_Dokumenta As Integer, m_id_dokumenta As Integer)
        _VrstaDokumenta = m_vrsta_Dokumenta
        _IDDokumenta = m_id_dokumenta
        _DatumDo = Date.MaxValue
    End Sub

    Public Property OpcijaZavrsetak As Integer
        Get
            Return _OpcijaZavrsetak
        End Get
        Set(value As Integer)
            _OpcijaZavrsetak = value
        End Set
    End Property

    Public Property DatumDo As Date
        Get
            Return _DatumDo
        End Get
        Set(value As Date)
            _DatumDo = value
            NotifyPropertyChanged("DatumDo")
        End Set
    End Property

    ''' <summary>
    ''' Returns True only after Commit. On any exception it rolls back every insert, shows the
    ''' message in a box and returns False.
    ''' </summary>
    Public Function SpremiPeriod() As Boolean
        Using konekcijaLite As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Dim transakcija As SQLiteTransaction = Nothing
            Try
                konekcijaLite.Open()
                transakcija = konekcijaLite.BeginTransaction
                Dim naredba As New SQLiteCommand("INSERT INTO Periodicni (Datum, BrojIzvrsiti, OpcijaRate, SDUM, SBD, SBDV, SDUMK, SDUMD, BoolArtikliTekst, DodatniTekstArtikli, DatumDo, OpcijaZavrsetak) VALUES (@Datum, @BrojIzvrsiti, @OpcijaRate, @SDUM, @SBD, @SBDV, @SDUMK, @SDUMD, @BoolArtikliTekst, @DodatniTekstArtikli, @DatumDo, @OpcijaZavrsetak)", konekcijaLite)
                naredba.Transaction = transakcija
                ' The one command object is reused for every statement, so its parameters are
                ' cleared before each new statement to keep earlier names from carrying over.
                Dim parmsIP = naredba.Parameters : parmsIP.Clear()
                parmsIP.AddWithValue("@Datum", Now())
                parmsIP.AddWithValue("@BrojIzvrsiti", _BrojPutaIzvrsiti)
                parmsIP.AddWithValue("@OpcijaRate", _OpcijaRate)
                parmsIP.AddWithValue("@SDUM", _SvakogDatumaUMjesecu)
                parmsIP.AddWithValue("@SBD", _SvakihBrojDana)
                parmsIP.AddWithValue("@SBDV", _SvakihBrojDanaValuta)
                parmsIP.AddWithValue("@SDUMK", _SvakogDanaUMjesecuKoji)
                parmsIP.AddWithValue("@SDUMD", _SvakogDanaUMjesecuDan)
                Dim intClearArtikliBool As Integer = If(_BoolArtikalNaziv, 1, 0) ' Boolean u Integer :) zbog baze
                parmsIP.AddWithValue("@BoolArtikliTekst", intClearArtikliBool)
                parmsIP.AddWithValue("@DodatniTekstArtikli", _DodatniTekstArtikli)
                parmsIP.AddWithValue("@DatumDo", _DatumDo)
                parmsIP.AddWithValue("@OpcijaZavrsetak", _OpcijaZavrsetak)
                naredba.ExecuteNonQuery()
                ' last_insert_rowid is scoped to this connection, so it yields the Periodicni row
                ' just inserted. If it returns nothing, lastIDPeriodicni stays 0.
                naredba.CommandText = "SELECT last_insert_rowid()"
                Dim res = naredba.ExecuteScalar
                Dim lastIDPeriodicni As Integer
                If res IsNot Nothing AndAlso Not res.Equals(DBNull.Value) Then
                    lastIDPeriodicni = res
                End If
                ' INSERT ... SELECT copies Partner, Odgoda and Datum from the source header. If no
                ' row has that ID, nothing is inserted, and the next last_insert_rowid still
                ' reports the previous insert.
                Dim sSQL As String = "INSERT INTO PeriodOsnovni (IDPeriod, IDPartner, Odgoda,DatumIzvrsen, IDDokument, VrstaDokumenta) SELECT @IDPeriod, Partner, Odgoda, Datum, @IDDokument, @VrstaDokumenta FROM Fakture WHERE ID = @IDDokument"
                ' Switches tables by text replacement. For example, kind 2 turns "FROM Fakture
                ' WHERE" into "FROM FaktureMalo WHERE". The template holds "Fakture" only once.
                Select Case _VrstaDokumenta
                    Case 0
                        sSQL = sSQL.Replace("Fakture", "Ponude")
                    Case 2
                        sSQL = sSQL.Replace("Fakture", "FaktureMalo")
                End Select
                naredba.CommandText = sSQL
                parmsIP = naredba.Parameters : parmsIP.Clear()
                parmsIP.AddWithValue("@IDPeriod", lastIDPeriodicni)
                parmsIP.AddWithValue("@IDDokument", _IDDokumenta)
                parmsIP.AddWithValue("@VrstaDokumenta", _VrstaDokumenta)
                naredba.ExecuteNonQuery()
                naredba.CommandText = "SELECT last_insert_rowid()"
                Dim res1 = naredba.ExecuteScalar
                Dim lastIDPeriodOsnovni As Integer
                If res1 IsNot Nothing AndAlso Not res1.Equals(DBNull.Value) Then
                    lastIDPeriodOsnovni = res1
                End If
                ' Copies every line item of the source document, with quantity, discounts, rbr and
                ' extra text, under the new PeriodOsnovni key.
                sSQL = "INSERT INTO PeriodOsnovniArtikli (IDPeriodOsnovni, IDArtikal, artikal, Kolicina, RabatPosto, rbr, DodatniTekst, SkontoPosto) SELECT @IDPeriodOsnovni, IDArtikal, artikal, Kolicina, RabatPosto, rbr, DodatniTekst, SkontoPosto FROM FakturaArtikli WHERE IDFaktura = @IDDokument"
                Select Case _VrstaDokumenta
                    Case 0
                        sSQL = sSQL.Replace("FakturaArtikli", "PonudaArtikli")
                        ' Ponuda items point to their header through IDPonuda, so the filter
                        ' column is swapped as well. Kind 2 keeps IDFaktura.
                        sSQL = sSQL.Replace("IDFaktura", "IDPonuda")
                    Case 2
                        sSQL = sSQL.Replace("FakturaArtikli", "FakturaArtikliMalo")
                End Select
                naredba.CommandText = sSQL
                parmsIP = naredba.Parameters : parmsIP.Clear()
                parmsIP.AddWithValue("@IDPeriodOsnovni", lastIDPeriodOsnovni)
                parmsIP.AddWithValue("@IDDokument", _IDDokumenta)
                naredba.ExecuteNonQuery()

                'za proknjiženo - da bi vozio sa periodicni
                naredba.CommandText = "INSERT INTO PeriodicniIzvrseno (IDPeriodicni, IDDokument, VrstaDokumenta, Datum) VALUES (@IDPeriodicni, @IDDokument, @VrstaDokumenta, @Datum)"
                ' Logs an execution row that links the new Periodicni ID to the source document
                ' and kind, stamped with the current time.
                parmsIP = naredba.Parameters : parmsIP.Clear()
                parmsIP.AddWithValue("@IDPeriodicni", lastIDPeriodicni)
                parmsIP.AddWithValue("@IDDokument", _IDDokumenta)
                parmsIP.AddWithValue("@VrstaDokumenta", _VrstaDokumenta)
                parmsIP.AddWithValue("@Datum", Now())
                naredba.ExecuteNonQuery()

                ' A missing ID here raises the exception below, which rolls back all four inserts.
                naredba.CommandText = "SELECT last_insert_rowid()"
                Dim resPP = naredba.ExecuteScalar
                If resPP IsNot Nothing AndAlso Not resPP.Equals(DBNull.Value) Then
                    Dim rowData As DataRow()
                    ' Looks up the document in the in-memory tables. Kinds 1 and 2 are handled
                    ' only when kFakture.Sustav is 0 or 1 respectively. Otherwise rowData stays
                    ' Nothing and no cached row changes.
                    Select Case _VrstaDokumenta
                        Case 0
                            rowData = kPonude.Tablica.Select("ID = " & _IDDokumenta)
                        Case 1
                            If kFakture.Sustav = 0 Then
                                rowData = kFakture.Tablica.Select("ID = " & _IDDokumenta)
                            End If
                        Case 2
                            If kFakture.Sustav = 1 Then
                                rowData = kFakture.Tablica.Select("ID = " & _IDDokumenta)
                            End If
                    End Select
                    ' Requires exactly one matching row, and the ID filter is built by string
                    ' concatenation of the integer.
                    If rowData IsNot Nothing AndAlso rowData.Length = 1 Then
                        ' Stores the negated log ID, so PeriodicniIzvrseno row 57 gives IDRate
                        ' -57. This edits the cached DataRow only and does not write to the
                        ' database.
                        rowData(0)("IDRate") = -(CInt(resPP))
                    End If
                Else
                    Throw New Exception("Unos periodičnog nije uspio !!!")
                End If
                ' The commit is reached only after every statement and the cache update have
                ' succeeded.
                transakcija.Commit()
                Return True
            Catch ex As Exception
                ' transakcija is still Nothing when Open fails, and the check avoids calling
                ' Rollback on it.
                If transakcija IsNot Nothing Then transakcija.Rollback()
                MsgBox(ex.Message)
                Return False
            Finally
                ' The connection is closed on every path, and Using disposes it afterwards.
                konekcijaLite.Close()
            End Try
        End Using
    End Function

    Public Property DodatniTekstArtikli As String
        Get
            Return _DodatniTekstArtikli
        End Get
        Set(value As String)
            _DodatniTekstArtikli = value
        End Set
    End Property


    Public Property SvakogDanaUMjesecuDan As Integer
        Get
            Return _SvakogDanaUMjesecuDan
        End Get
        Set(value As Integer)
            _SvakogDanaUMjesecuDan = value
        End Set
    End Property

    Public Property SvakogDanaUMjesecuKoji As Integer
        Get
            Return _SvakogDanaUMjesecuKoji
        End Get
        Set(value As Integer)
            _SvakogDanaUMjesecuKoji = value
        End Set
    End Property

    Public Property SvakihBrojDanaValuta As Integer
        Get
            Return _SvakihBrojDanaValuta
        End Get
        Set(value As Integer)
            _SvakihBrojDanaValuta = value
        End Set
    End Property

    Public Property SvakihBrojDana As Integer
        Get
            Return _SvakihBrojDana
        End Get
        Set(value As Integer)
            _SvakihBrojDana = value
        End Set
    End Property

    Public Property SvakogDatumaUMjesecu As Integer
        Get
            Return _SvakogDatumaUMjesecu
        End Get
        Set(value As Integer)
            _SvakogDatumaUMjesecu = value
            NotifyPropertyChanged("SvakogDatumaUMjesecu")
        End Set
    End Property

    Public Property BoolArtikalNaziv As Boolean
        Get
            Return _BoolArtikalNaziv
        End Get
        Set(value As Boolean)
            _BoolArtikalNaziv = value
        End Set
    End Property

    Public Property OpcijaRate As Integer
        Get
            Return _OpcijaRate
        End Get
        Set(value As Integer)
            _OpcijaRate = value
        End Set
    End Property

    Public Property BrojPutaIzvrsiti As Integer
        Get
            Return _BrojPutaIzvrsiti
        End Get
        Set(value As Integer)
            _BrojPutaIzvrsiti = value
        End Set
    End Property

    ''' <summary>
    ''' Only the DatumDo and SvakogDatumaUMjesecu setters call this, so bound controls are not told
    ''' about changes to the other properties.
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(info))
    End Sub

    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged


End Class
