' Holds the data behind a service intake form: the header fields, the item currently being edited,
' a DataTable of items and optional periodic-service settings, all of which raise PropertyChanged
' for binding. A constructor either starts a fresh intake with the next yearly number or loads an
' existing intake through PopuniUredi, to edit it or to use it as a template whose ID is then
' dropped. Items move from the edit fields into the table through DodajArtikal and back through
' UrediArtikal, and CistiArtikal resets the fields. SpremiPrimku writes the header, the periodic
' data and every table row in one SQLite transaction.
Imports System.ComponentModel
Imports System.Data.SQLite

Public Class UnosServisPrimke
    Implements INotifyPropertyChanged, IDisposable

    ''' <summary>
    ''' Raised by the IDPartner setter only when the partner actually changes, after the contact has
    ''' already been reset to -1, so handlers can reload the contacts for the new partner.
    ''' </summary>
    Public Event PartnerPromijenjen()

    ''' <summary>
    ''' Order matters: the table must exist before CistiArtikal touches the item fields, and _Datum
    ''' must be set before NoviBroj, because the number is computed within the year of that date.
    ''' </summary>
    Public Sub New()
        InicijalizirajTablice()
        InicijalneVrijednosti()
        NoviBroj()
        _JeNoviPeriodicni = False
    End Sub

    ''' <summary>
    ''' M_UREDI_ID names the intake to read. With uredjujem False, the intake gets a new number from
    ''' today's date, PopuniUredi copies only its partner, contact, comment, items and possibly its
    ''' period, and then resets the ID to -1 so that saving inserts a new intake.
    ''' </summary>
    Public Sub New(M_UREDI_ID As Integer, uredjujem As Boolean, je_novi_periodicni As Boolean)
        InicijalizirajTablice()
        InicijalneVrijednosti()
        _UrediID = M_UREDI_ID
        ' This goes through the property, so PropertyChanged fires here, before any listener can
        ' normally be attached.
        JeNoviPeriodicni = je_novi_periodicni
        If Not uredjujem Then
            NoviBroj()
        End If
        PopuniUredi(uredjujem, je_novi_periodicni)
    End Sub

    ''' <summary>
    ''' Bound to whether the item edit fields accept input: UrediArtikal turns it off and
    ''' CistiArtikal turns it back on.
    ''' </summary>
    Private _Enabled As Boolean = True
    Public Property Enabled() As Boolean
        Get
            Return _Enabled

        End Get
        Set(ByVal value As Boolean)
            _Enabled = value
            NotifyPropertyChanged("Enabled")
        End Set
    End Property

    ''' <summary>
    ''' -1 means the intake is not yet in the database. SpremiPrimku treats any value above -1 as an
    ''' update of that row, and the Datum setter only renumbers while it is -1.
    ''' </summary>
    Private _UrediID As Integer = -1
    Public Property UrediID() As Integer
        Get
            Return _UrediID

        End Get
        Set(ByVal value As Integer)
            _UrediID = value
            NotifyPropertyChanged("UrediID")
        End Set
    End Property

    Private _Broj As Integer
    Public Property Broj() As Integer
        Get
            Return _Broj

        End Get
        Set(ByVal value As Integer)
            _Broj = value
            NotifyPropertyChanged("Broj")
        End Set
    End Property

    Private _Datum As Date
    Private _StariDatum As Date
    ''' <summary>
    ''' _StariDatum keeps the last date seen, so that renumbering happens only when the calendar day
    ''' changes.
    ''' </summary>
    Public Property Datum() As Date
        Get
            Return _Datum

        End Get
        Set(ByVal value As Date)
            _Datum = value
            ' Time-of-day changes are ignored because .Date is compared. For example, a new intake
            ' moved from one day to the next asks NoviBroj again, and only then is PropertyChanged
            ' raised for Datum. A loaded intake (UrediID > -1) keeps its stored number whatever
            ' date is set.
            If (_StariDatum.Date <> _Datum.Date) And UrediID = -1 Then
                NoviBroj()
                NotifyPropertyChanged("Datum")
            End If
            ' Updated on every set, even when no renumbering happened, so the next comparison is
            ' against the latest value.
            _StariDatum = _Datum
        End Set
    End Property

    ''' <summary>
    ''' Kept apart from _IDPartner so that setting the same partner again does not wipe the chosen
    ''' contact.
    ''' </summary>
    Private _StariIdPartner As Integer = -1
    Private _IDPartner As Integer = -1
    Public Property IDPartner() As Integer
        Get
            Return _IDPartner

        End Get
        Set(ByVal value As Integer)
            _IDPartner = value
            ' Example: a change from 5 to 7 clears IDKontakt and raises PartnerPromijenjen, while
            ' setting 7 again does neither; PropertyChanged for IDPartner is raised in both cases.
            If _IDPartner <> _StariIdPartner Then
                _StariIdPartner = _IDPartner
                IDKontakt = -1
                RaiseEvent PartnerPromijenjen()
            End If
            NotifyPropertyChanged("IDPartner")
        End Set
    End Property

    Private _IDKontakt As Integer = -1
    Public Property IDKontakt() As Integer
        Get
            Return _IDKontakt

        End Get
        Set(ByVal value As Integer)
            _IDKontakt = value
            NotifyPropertyChanged("IDKontakt")
        End Set
    End Property

    Private _IDOperater As Integer = -1
    Public Property IDOperater() As Integer
        Get
            Return _IDOperater

        End Get
        Set(ByVal value As Integer)
            _IDOperater = value
            NotifyPropertyChanged("IDOperater")
        End Set
    End Property

    Private _Komentar As String = String.Empty
    Public Property Komentar() As String
        Get
            Return _Komentar

        End Get
        Set(ByVal value As String)
            _Komentar = value
            NotifyPropertyChanged("Komentar")
        End Set
    End Property

    ''' <summary>
    ''' Item rows keyed by the auto-incremented Rbr column; SpremiPrimku writes every row as it
    ''' stands, including Rbr.
    ''' </summary>
    Private _TablicaArtikli As DataTable
    Public Property TablicaArtikli() As DataTable
        Get
            Return _TablicaArtikli

        End Get
        Set(ByVal value As DataTable)
            _TablicaArtikli = value
            NotifyPropertyChanged("TablicaArtikli")
        End Set
    End Property

    ''' <summary>
    ''' When True, SpremiPrimku also writes the periodic-service tables. PopuniUredi sets it when
    ''' the loaded intake has a linked period.
    ''' </summary>
    Private _Periodicni As Boolean
    Public Property Periodicni() As Boolean
        Get
            Return _Periodicni

        End Get
        Set(ByVal value As Boolean)
            _Periodicni = value
            NotifyPropertyChanged("Periodicni")
        End Set
    End Property
    ''' <summary>
    ''' Raises PropertyChanged but is not read anywhere in this class.
    ''' </summary>
    Private _PeriodicniDefiniran As Boolean
    Public Property PeriodicniDefiniran() As Boolean
        Get
            Return _PeriodicniDefiniran

        End Get
        Set(ByVal value As Boolean)
            _PeriodicniDefiniran = value
            NotifyPropertyChanged("PeriodicniDefiniran")
        End Set
    End Property

    Private _PeriodicniPonavljanjeBroj As Integer
    Public Property PeriodicniPonavljanjeBroj() As Integer
        Get
            Return _PeriodicniPonavljanjeBroj

        End Get
        Set(ByVal value As Integer)
            _PeriodicniPonavljanjeBroj = value
            NotifyPropertyChanged("PeriodicniPonavljanjeBroj")
        End Set
    End Property

    ''' <summary>
    ''' Saved to PonavljanjeValuta next to PonavljanjeBroj; the class only stores and reloads the
    ''' pair.
    ''' </summary>
    Private _PeriodicniPonavljanjeValuta As Integer
    Public Property PeriodicniPonavljanjeValuta() As Integer
        Get
            Return _PeriodicniPonavljanjeValuta

        End Get
        Set(ByVal value As Integer)
            _PeriodicniPonavljanjeValuta = value
            NotifyPropertyChanged("PeriodicniPonavljanjeValuta")
        End Set
    End Property

    ''' <summary>
    ''' Selects how the end of the period is stored: 1 saves PeriodicniZavrsetakDatum, while 0 and 2
    ''' save a NULL end date.
    ''' </summary>
    Private _PeriodicniZavrsetak As Integer
    Public Property PeriodicniZavrsetak() As Integer
        Get
            Return _PeriodicniZavrsetak

        End Get
        Set(ByVal value As Integer)
            _PeriodicniZavrsetak = value
            NotifyPropertyChanged("PeriodicniZavrsetak")
        End Set
    End Property

    ''' <summary>
    ''' Starts at the time the object is created, and keeps that value when a loaded period has an
    ''' empty ZavrsetakDatum.
    ''' </summary>
    Private _PeriodicniZavrsetakDatum As Date = Now
    Public Property PeriodicniZavrsetakDatum() As Date
        Get
            Return _PeriodicniZavrsetakDatum

        End Get
        Set(ByVal value As Date)
            _PeriodicniZavrsetakDatum = value
            NotifyPropertyChanged("PeriodicniZavrsetakDatum")
        End Set
    End Property

    ''' <summary>
    ''' Stored as PonavljajPuta. When an existing period gets one more run, the period is marked
    ''' finished only if IzvrsenoPuta + 1 equals this value.
    ''' </summary>
    Private _PeriodicniZavrsetakBroj As Integer
    Public Property PeriodicniZavrsetakBroj() As Integer
        Get
            Return _PeriodicniZavrsetakBroj

        End Get
        Set(ByVal value As Integer)
            _PeriodicniZavrsetakBroj = value
            NotifyPropertyChanged("PeriodicniZavrsetakBroj")
        End Set
    End Property
    ''' <summary>
    ''' -1 until a period is read by PopuniUredi or created by SpremiPrimku; the link row in
    ''' ServisPrimkePeriodIzvrseno is written with this value.
    ''' </summary>
    Private _IDPeriodicni As Integer = -1
    Public Property IDPeriodicni() As Integer
        Get
            Return _IDPeriodicni

        End Get
        Set(ByVal value As Integer)
            _IDPeriodicni = value
            NotifyPropertyChanged("IDPeriodicni")
        End Set
    End Property
    ''' <summary>
    ''' Number of runs already recorded for the loaded period, used only to decide whether this save
    ''' finishes it.
    ''' </summary>
    Private _PeriodicniIzvrsenoPuta As Integer
    Public Property PeriodicniIzvrsenoPuta() As Integer
        Get
            Return _PeriodicniIzvrsenoPuta

        End Get
        Set(ByVal value As Integer)
            _PeriodicniIzvrsenoPuta = value
            NotifyPropertyChanged("PeriodicniIzvrsenoPuta")
        End Set
    End Property
    Private _JeNoviPeriodicni As Boolean
    ''' <summary>
    ''' Chooses the save path for a period: False inserts a new ServisPrimkePeriod row, True
    ''' increments the run count of the existing one given by IDPeriodicni.
    ''' </summary>
    Public Property JeNoviPeriodicni() As Boolean
        Get
            Return _JeNoviPeriodicni

        End Get
        Set(ByVal value As Boolean)
            _JeNoviPeriodicni = value
            NotifyPropertyChanged("JeNoviPeriodicni")
        End Set
    End Property

    ''' <summary>
    ''' The fields from here to GrupaString describe the single item being entered or edited;
    ''' DodajArtikal copies them into a table row.
    ''' </summary>
    Private _Naziv As String
    Public Property Naziv() As String
        Get
            Return _Naziv
        End Get
        Set(ByVal value As String)
            _Naziv = value
            NotifyPropertyChanged("Naziv")
        End Set
    End Property
    Private _Kolicina As Decimal = 1
    Public Property Kolicina() As Decimal
        Get
            Return _Kolicina
        End Get
        Set(ByVal value As Decimal)
            _Kolicina = value
            NotifyPropertyChanged("Kolicina")
        End Set
    End Property
    Private _IDMjera As Integer = -1
    Public Property IDMjera() As Integer
        Get
            Return _IDMjera
        End Get
        Set(ByVal value As Integer)
            _IDMjera = value
            NotifyPropertyChanged("IDMjera")
        End Set
    End Property
    Private _IDGrupa As Integer = -1
    Public Property IDGrupa() As Integer
        Get
            Return _IDGrupa
        End Get
        Set(ByVal value As Integer)
            _IDGrupa = value
            NotifyPropertyChanged("IDGrupa")
        End Set
    End Property

    Private _OpisKvara As String
    Public Property OpisKvara() As String
        Get
            Return _OpisKvara
        End Get
        Set(ByVal value As String)
            _OpisKvara = value
            NotifyPropertyChanged("OpisKvara")
        End Set
    End Property
    Private _ArtikalKomentar As String
    Public Property ArtikalKomentar() As String
        Get
            Return _ArtikalKomentar
        End Get
        Set(ByVal value As String)
            _ArtikalKomentar = value
            NotifyPropertyChanged("Komentar")
        End Set
    End Property
    Private _Dodatno1 As String
    Public Property Dodatno1() As String
        Get
            Return _Dodatno1
        End Get
        Set(ByVal value As String)
            _Dodatno1 = value
            NotifyPropertyChanged("Dodatno1")
        End Set
    End Property
    Private _Dodatno2 As String
    Public Property Dodatno2() As String
        Get
            Return _Dodatno2
        End Get
        Set(ByVal value As String)
            _Dodatno2 = value
            NotifyPropertyChanged("Dodatno2")
        End Set
    End Property
    Private _Dodatno3 As String
    Public Property Dodatno3() As String
        Get
            Return _Dodatno3
        End Get
        Set(ByVal value As String)
            _Dodatno3 = value
            NotifyPropertyChanged("Dodatno3")
        End Set
    End Property
    Private _Dodatno4 As String
    Public Property Dodatno4() As String
        Get
            Return _Dodatno4
        End Get
        Set(ByVal value As String)
            _Dodatno4 = value
            NotifyPropertyChanged("Dodatno4")
        End Set
    End Property
    Private _Dodatno5 As String
    Public Property Dodatno5() As String
        Get
            Return _Dodatno5
        End Get
        Set(ByVal value As String)
            _Dodatno5 = value
            NotifyPropertyChanged("Dodatno5")
        End Set
    End Property
    Private _Dodatno6 As String
    Public Property Dodatno6() As String
        Get
            Return _Dodatno6
        End Get
        Set(ByVal value As String)
            _Dodatno6 = value
            NotifyPropertyChanged("Dodatno6")
        End Set
    End Property
    ''' <summary>
    ''' Display text for the item's group. "Odaberi" is the empty-state value that CistiArtikal
    ''' restores; for loaded items it comes from bServis.DajGrupaString.
    ''' </summary>
    Private _GrupaString As String = "Odaberi"
    Public Property GrupaString() As String
        Get
            Return _GrupaString
        End Get
        Set(ByVal value As String)
            _GrupaString = value
            NotifyPropertyChanged("GrupaString")
        End Set
    End Property
    ''' <summary>
    ''' Rbr of the table row being edited, or -1 when DodajArtikal should append a new row. The
    ''' setter raises no PropertyChanged.
    ''' </summary>
    Private _UrediRbr As Integer = -1
    Public Property UrediRbr As Integer
        Get
            Return _UrediRbr
        End Get
        Set(value As Integer)
            _UrediRbr = value
        End Set
    End Property
    ''' <summary>
    ''' Builds the distinct, trimmed item names already saved, for use as autocomplete suggestions.
    ''' Any database error is swallowed, so the caller gets whatever was collected, possibly an
    ''' empty collection.
    ''' </summary>
    Public Function PopuniAutoCompleteNaziv() As AutoCompleteStringCollection
        Dim MyCollection As New AutoCompleteStringCollection
        Using sqlcConn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                sqlcConn.Open()
                Dim rdDat As SQLiteDataReader
                ' GROUP BY on the trimmed value merges names that differ only in surrounding
                ' spaces. CloseConnection closes the connection along with the reader.
                rdDat = New SQLiteCommand("SELECT TRIM(naziv) FROM ServisPrimkeArtikli GROUP BY TRIM(naziv)", sqlcConn).ExecuteReader(CommandBehavior.CloseConnection)
                While rdDat.Read
                    MyCollection.Add(rdDat.Item(0).ToString)
                End While
                rdDat.Close()
                rdDat = Nothing
            Catch ex As Exception
            End Try
        End Using
        Return MyCollection
    End Function

#Region "Funkcije vezane uz unos"
    ''' <summary>
    ''' Kreira tablicu artikala
    ''' </summary>
    Private Function InicijalizirajTablice() As Byte
        ' Column order matters: PopuniUredi copies reader fields into this table by position, so
        ' the first twelve columns must stay in the order of its item SELECT.
        _TablicaArtikli = New DataTable("Artikli")
        With _TablicaArtikli.Columns
            .Add("Naziv", GetType(String))
            .Add("OpisKvara", GetType(String))
            .Add("Komentar", GetType(String))
            ' Adds Dodatno1 to Dodatno6, matching the parameter names SpremiPrimku builds with the
            ' same loop.
            For i = 1 To 6
                .Add("Dodatno" + i.ToString, GetType(String))
            Next
            .Add("Kolicina", GetType(Decimal))
            .Add("IDGrupa", GetType(Integer))
            .Add("IDMjera", GetType(Integer))
            .Add("GrupaString", GetType(String))
            ' Uredi and Brisi hold fixed text for button-like grid cells; the defaults fill them
            ' in each new row.
            .Add("Uredi", GetType(String))
            .Item("Uredi").AllowDBNull = False
            .Item("Uredi").DefaultValue = "Uredi"
            .Add("Brisi", GetType(String))
            .Item("Brisi").AllowDBNull = False
            .Item("Brisi").DefaultValue = "Briši"
            .Add("Rbr", GetType(Integer))
            ' Rows get Rbr 1, 2, 3, ... as they are created with NewRow. This also numbers items
            ' loaded by PopuniUredi, because its SELECT does not read Rbr but follows the stored
            ' Rbr order.
            .Item("Rbr").AutoIncrement = True
            .Item("Rbr").AutoIncrementSeed = 1
        End With
    End Function

    ''' <summary>
    ''' Writes fields directly, so no PropertyChanged or renumbering fires during construction.
    ''' Setting _StariDatum equal to _Datum keeps the first Datum assignment on the same day from
    ''' asking for a new number.
    ''' </summary>
    Private Function InicijalneVrijednosti() As Byte
        _Datum = Now
        _StariDatum = _Datum
        _IDPartner = -1
        _Komentar = String.Empty
        CistiArtikal()
    End Function

    ''' <summary>
    ''' Prazni varijable, vrijednosti varijabli iz stavke
    ''' </summary>
    Public Function CistiArtikal() As Byte
        _UrediRbr = -1
        IDGrupa = -1
        IDMjera = -1
        Naziv = String.Empty
        OpisKvara = String.Empty
        ArtikalKomentar = String.Empty
        Dodatno1 = String.Empty
        Dodatno2 = String.Empty
        Dodatno3 = String.Empty
        Dodatno4 = String.Empty
        Dodatno5 = String.Empty
        Dodatno6 = String.Empty
        GrupaString = "Odaberi"
        Kolicina = 1
        Enabled = True
    End Function

    ''' <summary>
    ''' Ubacuje artikle na tablicu
    ''' </summary>
    ''' <returns>Bool</returns>
    Public Function DodajArtikal() As Boolean
        Try
            Dim red As DataRow = Nothing
            ' In edit mode the row is found by its Rbr; if none matches, indexing the empty result
            ' throws, and the catch below handles it.
            If _UrediRbr = -1 Then
                red = _TablicaArtikli.NewRow()
            Else
                red = _TablicaArtikli.Select("Rbr =" + UrediRbr.ToString)(0)
            End If
            red("Naziv") = _Naziv
            red("OpisKvara") = _OpisKvara
            red("Komentar") = _ArtikalKomentar
            red("Dodatno1") = _Dodatno1
            red("Dodatno2") = _Dodatno2
            red("Dodatno3") = _Dodatno3
            red("Dodatno4") = _Dodatno4
            red("Dodatno5") = _Dodatno5
            red("Dodatno6") = _Dodatno6
            red("IDGrupa") = _IDGrupa
            red("IDMjera") = _IDMjera
            red("Kolicina") = _Kolicina
            red("GrupaString") = _GrupaString
            ' Only a new row needs adding; an existing row was changed in place, and those changes
            ' already show in the table.
            If _UrediRbr = -1 Then
                _TablicaArtikli.Rows.Add(red)
            End If
            Return True
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Postavlja vrijednosti na vrijednosti iz tablice
    ''' </summary>
    ''' <param name="redak">Redak tablice artikala</param>
    Public Function UrediArtikal(redak As DataRow) As Byte

        UrediRbr = CInt(redak("Rbr"))
        Naziv = CStr(redak("Naziv"))
        OpisKvara = redak("OpisKvara").ToString
        ArtikalKomentar = redak("Komentar").ToString
        Dodatno1 = redak("Dodatno1").ToString
        Dodatno2 = redak("Dodatno2").ToString
        Dodatno3 = redak("Dodatno3").ToString
        Dodatno4 = redak("Dodatno4").ToString
        Dodatno5 = redak("Dodatno5").ToString
        Dodatno6 = redak("Dodatno6").ToString
        _IDGrupa = CInt(redak("IDGrupa"))
        IDMjera = CInt(redak("IDMjera"))
        Kolicina = CDec(redak("Kolicina"))
        GrupaString = redak("GrupaString").ToString
        ' Turning Enabled off marks that an existing item is being edited; CistiArtikal turns it
        ' back on.
        Enabled = False
    End Function

    ''' <summary>
    ''' Unos primke (dodaje primku, periodički servis i artikle)
    ''' </summary>
    ''' <returns>Bool</returns>
    Public Function SpremiPrimku() As Boolean
        Using sqlcConn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Dim sqltTrans As SQLiteTransaction = Nothing
            Dim IDPrijeSpremanja As Integer = _UrediID
            Try
                sqlcConn.Open()
                sqltTrans = sqlcConn.BeginTransaction()
                ' Decided once from the ID as it was on entry, because an insert below replaces
                ' _UrediID with the new row ID.
                Dim uredjujem As Boolean = (_UrediID > -1)
                Dim razlogZaGresku As String = " - unos primke"
                Dim SqlUnos As String = String.Empty
                If Not uredjujem Then
                    ' The trailing SELECT last_insert_rowid() makes ExecuteScalar return the ID of
                    ' the inserted row.
                    SqlUnos = "INSERT INTO ServisPrimke(Broj, Datum, IDPartner, IDOperater, IDKontakt, Komentar) VALUES (@Broj, @Datum, @IDPartner, @IDOperater, @IDKontakt, @Komentar);SELECT last_insert_rowid()"
                Else
                    SqlUnos = "UPDATE ServisPrimke SET Broj=@Broj, Datum=@Datum, IDPartner=@IDPartner, IDOperater=@IDOperater, IDKontakt=@IDKontakt,Komentar=@Komentar WHERE ID = @ID"
                End If

                'Unos primke u bazu
                Dim sqlcCommand As New SQLiteCommand(SqlUnos, sqlcConn)
                sqlcCommand.Transaction = sqltTrans
                With sqlcCommand.Parameters
                    .AddWithValue("@Broj", _Broj)
                    .AddWithValue("@Datum", _Datum)
                    .AddWithValue("@IDPartner", _IDPartner)
                    .AddWithValue("@IDOperater", _IDOperater)
                    .AddWithValue("@IDKontakt", _IDKontakt)
                    .AddWithValue("@Komentar", _Komentar)
                    ' Added for both statements; the INSERT has no @ID placeholder, but later
                    ' steps reuse this parameter by name.
                    .AddWithValue("@ID", _UrediID)
                End With
                Dim primkaUnesena As Boolean = False
                Dim objResult As Object
                If Not uredjujem Then
                    objResult = sqlcCommand.ExecuteScalar
                    If Not objResult Is Nothing Then
                        If Not objResult.Equals(DBNull.Value) Then
                            ' From here on _UrediID is the new row's ID, which every following
                            ' statement in the transaction uses.
                            _UrediID = CInt(objResult)
                            primkaUnesena = True
                        End If

                    End If
                Else
                    primkaUnesena = (sqlcCommand.ExecuteNonQuery() > 0)
                End If

                'ubaci insert ServisRačuni
                If (primkaUnesena And uredjujem) Then
                    razlogZaGresku = " - uređivanje postojećih podataka"
                    'očisti periodičke
                    SqlUnos = "DELETE FROM ServisPrimkePeriodIzvrseno WHERE IDPrimka = @ID"
                    sqlcCommand.CommandText = SqlUnos
                    sqlcCommand.Parameters("@ID").Value = _UrediID
                    sqlcCommand.ExecuteNonQuery()
                    primkaUnesena = True
                Else
                    ' For a new intake this adds its ServisRacuni row, keyed by the ID just
                    ' obtained.
                    SqlUnos = "INSERT INTO  ServisRacuni (IDPrimka) VALUES (@ID)"
                    sqlcCommand.CommandText = SqlUnos
                    sqlcCommand.Parameters("@ID").Value = _UrediID
                    sqlcCommand.ExecuteNonQuery()
                    primkaUnesena = True
                End If


                '--------- unos ako postoji periodički----------
                If primkaUnesena And Periodicni Then
                    If uredjujem And _IDPeriodicni > -1 Then
                        ' An edited intake keeps its period and run count; only its link is written again.
                    ElseIf Not JeNoviPeriodicni Then
                        razlogZaGresku = " - unos postavki periodičnog servisa"
                        ' A new period starts with IzvrsenoPuta 1, counting this intake as its
                        ' first run.
                        SqlUnos = "INSERT INTO ServisPrimkePeriod(IDPrimka, PonavljanjeBroj, PonavljanjeValuta, Zavrsetak, ZavrsetakDatum, PonavljajPuta, IzvrsenoPuta) VALUES (@ID,@PonavljanjeBroj, @PonavljanjeValuta, @Zavrsetak, @ZavrsetakDatum, @PonavljajPuta, 1);SELECT last_insert_rowid()"
                        sqlcCommand.CommandText = SqlUnos
                        With sqlcCommand.Parameters
                            ' Cleared because the header parameters are not needed; @ID is added
                            ' again with the same value.
                            .Clear()
                            .AddWithValue("@ID", _UrediID)
                            .AddWithValue("@PonavljanjeBroj", PeriodicniPonavljanjeBroj)
                            .AddWithValue("@PonavljanjeValuta", PeriodicniPonavljanjeValuta)
                            .AddWithValue("@Zavrsetak", PeriodicniZavrsetak)
                            Select Case PeriodicniZavrsetak
                                Case 0, 2 : .AddWithValue("@ZavrsetakDatum", DBNull.Value)
                                Case 1 : .AddWithValue("@ZavrsetakDatum", PeriodicniZavrsetakDatum)
                            End Select
                            .AddWithValue("@PonavljajPuta", PeriodicniZavrsetakBroj)
                        End With
                        objResult = sqlcCommand.ExecuteScalar
                        If Not objResult Is Nothing Then
                            If Not objResult.Equals(DBNull.Value) Then
                                ' Needed for the link row inserted after this block.
                                _IDPeriodicni = CInt(objResult)
                                primkaUnesena = True
                            End If
                        Else
                            razlogZaGresku = " - unos periodičnog servisa - baza nije vratila novi ID"
                            primkaUnesena = False
                        End If
                    Else
                        razlogZaGresku = " - unos periodičnog servisa"
                        Dim zavrseno As Integer = 0
                        ' Finished only on exact equality with the number of runs. With PonavljajPuta 3
                        ' and IzvrsenoPuta 2, 2 + 1 = 3, so Zavrseno is 1.
                        If (_PeriodicniIzvrsenoPuta + 1) = _PeriodicniZavrsetakBroj Then zavrseno = 1
                        sqlcCommand.CommandText = "UPDATE ServisPrimkePeriod SET IzvrsenoPuta=IzvrsenoPuta+1, Zavrseno= @Zavrseno WHERE ID = @IDPeriodicni"
                        ' Added to the existing collection; the statement uses only @Zavrseno and
                        ' @IDPeriodicni.
                        sqlcCommand.Parameters.AddWithValue("@Zavrseno", zavrseno)
                        sqlcCommand.Parameters.AddWithValue("@IDPeriodicni", _IDPeriodicni)
                        sqlcCommand.ExecuteNonQuery()
                        primkaUnesena = True
                    End If
                    razlogZaGresku = " - unos izvršenog periodičnog servisa"
                    ' Every periodic path ends here, linking this intake to the period by
                    ' IDPeriodicni.
                    sqlcCommand.CommandText = "INSERT INTO ServisPrimkePeriodIzvrseno(IDPrimka, IDPeriod) VALUES (@ID, @IDPeriodicni)"
                    sqlcCommand.Parameters.Clear()
                    sqlcCommand.Parameters.AddWithValue("@ID", _UrediID)
                    sqlcCommand.Parameters.AddWithValue("@IDPeriodicni", _IDPeriodicni)
                    sqlcCommand.ExecuteNonQuery()
                End If


                '-------------------dodaje artikle------------------
                If primkaUnesena Then
                    ' Items are replaced as a whole: the stored rows are deleted and the current
                    ' table is written again. @ID exists on every path here, either the original
                    ' parameter or the one added again for the link row.
                    If uredjujem Then
                        SqlUnos = "DELETE FROM ServisPrimkeArtikli WHERE IDPrimka=@ID"
                        sqlcCommand.CommandText = SqlUnos
                        sqlcCommand.Parameters("@ID").Value = _UrediID
                        sqlcCommand.ExecuteNonQuery()
                    End If


                    SqlUnos = "INSERT INTO ServisPrimkeArtikli(IDPrimka, Naziv, OpisKvara, Komentar, Kolicina, IDGrupa, IDMjera, Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Rbr) VALUES (@IDPrimka, @Naziv, @OpisKvara, @Komentar, @Kolicina, @IDGrupa,@IDMjera, @Dodatno1, @Dodatno2, @Dodatno3, @Dodatno4, @Dodatno5, @Dodatno6, @Rbr) "
                    sqlcCommand.CommandText = SqlUnos
                    With sqlcCommand.Parameters
                        .Clear()
                        ' Typed parameters are created once and only their values change for each
                        ' row in the loop below.
                        .Add("@IDPrimka", DbType.Int32)
                        .Add("@Naziv", DbType.String)
                        .Add("@OpisKvara", DbType.String)
                        .Add("@Komentar", DbType.String)
                        .Add("@Kolicina", DbType.Decimal)
                        .Add("@IDGrupa", DbType.Int32)
                        .Add("@IDMjera", DbType.Int32)
                        For i = 1 To 6
                            .Add("@Dodatno" + i.ToString, DbType.String)
                        Next
                        .Add("@Rbr", DbType.Int32)
                    End With


                    ' An empty table writes no items and the save still succeeds.
                    For i As Integer = 0 To _TablicaArtikli.Rows.Count - 1
                        With sqlcCommand.Parameters
                            .Item("@IDPrimka").Value = _UrediID
                            .Item("@Naziv").Value = _TablicaArtikli.Rows(i).Item("Naziv")
                            .Item("@OpisKvara").Value = _TablicaArtikli.Rows(i).Item("OpisKvara")
                            .Item("@Komentar").Value = _TablicaArtikli.Rows(i).Item("Komentar")
                            .Item("@Kolicina").Value = _TablicaArtikli.Rows(i).Item("Kolicina")
                            .Item("@IDGrupa").Value = _TablicaArtikli.Rows(i).Item("IDGrupa")
                            .Item("@IDMjera").Value = _TablicaArtikli.Rows(i).Item("IDMjera")
                            For j = 1 To 6
                                .Item("@Dodatno" + j.ToString).Value = _TablicaArtikli.Rows(i).Item("Dodatno" + j.ToString)
                            Next
                            .Item("@Rbr").Value = _TablicaArtikli.Rows(i).Item("Rbr")
                        End With
                        sqlcCommand.ExecuteNonQuery()
                    Next
                    primkaUnesena = True
                End If
                ' The function name holds the return value. A False result is turned into an
                ' exception so that the single catch block does the rollback and shows the stage
                ' held in razlogZaGresku.
                SpremiPrimku = primkaUnesena
                If SpremiPrimku Then
                    sqltTrans.Commit()
                Else
                    Throw New Exception(razlogZaGresku)
                End If
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical, "Greška - unos primke")
                If sqltTrans IsNot Nothing Then sqltTrans.Rollback()
                _UrediID = IDPrijeSpremanja
                Return False
            Finally
                sqltTrans = Nothing
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Popunjava objekt klase unos primke
    ''' </summary>
    ''' <param name="uredjujem">Bool</param>
    Private Function PopuniUredi(Uredjujem As Boolean, je_novi_periodicni As Boolean) As Byte
        ' Reads three result sets in one command: the header, the period linked through
        ' ServisPrimkePeriodIzvrseno, and the items ordered by Rbr. The result sets must be read
        ' in this order.
        Using sqlConn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                sqlConn.Open()
                Dim rdDat As SQLiteDataReader


                Dim sqlCommand As New SQLiteCommand("SELECT Broj, Datum, IDPartner, IDOperater, IDKontakt, Komentar FROM ServisPrimke WHERE ID = @ID;
SELECT ID, PonavljanjeBroj, PonavljanjeValuta, Zavrsetak, ZavrsetakDatum, PonavljajPuta, IzvrsenoPuta FROM ServisPrimkePeriod WHERE ID = (SELECT IDPeriod FROM ServisPrimkePeriodIzvrseno WHERE IDPrimka =@ID) ;
SELECT Naziv, OpisKvara, Komentar, Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Kolicina, IDGrupa, IDMjera FROM ServisPrimkeArtikli WHERE IDPrimka =@ID ORDER BY Rbr", sqlConn)
                sqlCommand.Parameters.AddWithValue("@ID", _UrediID)
                rdDat = sqlCommand.ExecuteReader(CommandBehavior.CloseConnection)
                If rdDat.Read Then
                    ' Broj and Datum are kept only when editing; a copied intake keeps today's
                    ' date and the number given by NoviBroj in the constructor.
                    If Uredjujem Then
                        _Broj = CInt(rdDat("Broj"))
                        _Datum = CDate(rdDat("Datum"))
                    End If
                    _IDPartner = CInt((rdDat.Item("IDPartner")))
                    _IDKontakt = CInt((rdDat.Item("IDKontakt")))
                    _Komentar = (rdDat.Item("Komentar")).ToString
                End If

                ' Moves to the period result set even when no header row was found.
                rdDat.NextResult()

                If Uredjujem Then
                    If rdDat.Read Then
                        _Periodicni = True

                        _IDPeriodicni = CInt(rdDat.Item("ID"))
                        _PeriodicniPonavljanjeBroj = CInt(rdDat.Item("PonavljanjeBroj"))
                        _PeriodicniPonavljanjeValuta = CInt(rdDat.Item("PonavljanjeValuta"))
                        _PeriodicniZavrsetak = CInt(rdDat.Item("Zavrsetak"))
                        If rdDat.Item("ZavrsetakDatum").ToString.Length > 0 Then
                            _PeriodicniZavrsetakDatum = CDate(rdDat.Item("ZavrsetakDatum"))
                        End If

                        _PeriodicniZavrsetakBroj = CInt(rdDat.Item("PonavljajPuta"))
                        _PeriodicniIzvrsenoPuta = CInt(rdDat.Item("IzvrsenoPuta"))
                        ' A period with more than one recorded run is treated as existing, so a
                        ' later save takes the increment path; a period with one run takes the
                        ' insert path.
                        _JeNoviPeriodicni = _PeriodicniIzvrsenoPuta > 1
                    Else
                        _JeNoviPeriodicni = False
                    End If
                ElseIf je_novi_periodicni Then
                    If rdDat.Read Then
                        _Periodicni = True
                        _IDPeriodicni = CInt(rdDat.Item("ID"))
                        _PeriodicniZavrsetak = CInt(rdDat.Item("Zavrsetak"))
                        _PeriodicniZavrsetakBroj = CInt(rdDat.Item("PonavljajPuta"))
                        _PeriodicniIzvrsenoPuta = CInt(rdDat.Item("IzvrsenoPuta"))
                    End If
                End If
                rdDat.NextResult()


                Do While rdDat.Read
                    Dim red As DataRow = _TablicaArtikli.NewRow()
                    ' Copies by position. The twelve SELECT fields, from Naziv to IDMjera, line up
                    ' with the first twelve table columns; Uredi and Brisi take their defaults and
                    ' Rbr takes the next auto value.
                    For i = 0 To rdDat.FieldCount - 1
                        red.Item(i) = rdDat.Item(i)
                    Next
                    red.Item("GrupaString") = bServis.DajGrupaString(CInt(red.Item("IDGrupa")))
                    _TablicaArtikli.Rows.Add(red)
                Loop
                rdDat.Close()
                rdDat = Nothing
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical, "Greška - popunjavanje primke")
            End Try
            ' Outside the Try, so a copied intake is detached from its source even when reading
            ' failed; saving it then inserts a new row.
            If Not Uredjujem Then _UrediID = -1
        End Using
    End Function

    ''' <summary>
    ''' Postavlja padajući broj računa na zadnji broj +1
    ''' </summary>
    ''' <returns> Byte</returns>
    Private Function NoviBroj() As Byte
        Using sqlConn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                sqlConn.Open()
                With New SQLiteCommand("Select ifnull(MAX(Broj),0)+1 FROM ServisPrimke WHERE strftime('%Y',Datum) = strftime('%Y',@Datum)", sqlConn)
                    .Parameters.AddWithValue("@Datum", _Datum)
                    Dim rezultat As Object = .ExecuteScalar
                    Broj = CInt(rezultat)
                End With
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical, "Greška - novi broj primke")
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Provjerava postojanost broja računa za definiranu godinu
    ''' </summary>
    ''' <returns>True - broj slobodan, False - Pronađen broj u bazi</returns>
    Public Function provjeriBroj() As Boolean
        Using sqlConn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                sqlConn.Open()
                Dim SqlQuery As String = "Select count(*) FROM ServisPrimke WHERE strftime('%Y',Datum) = strftime('%Y',@Datum) AND Broj = @Broj"
                If _UrediID > -1 Then SqlQuery += " AND ID <> @ID"
                With New SQLiteCommand(SqlQuery, sqlConn)
                    .Parameters.AddWithValue("@Datum", _Datum)
                    .Parameters.AddWithValue("@Broj", _Broj)
                    .Parameters.AddWithValue("@ID", _UrediID)
                    Dim noviBroj As Object = .ExecuteScalar
                    Dim brojac As Integer = CInt(noviBroj)
                    provjeriBroj = (brojac = 0)
                End With
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical, "Greška - novi broj primke")
            End Try
        End Using
    End Function

#End Region

    ''' <summary>
    ''' Public so other code can raise PropertyChanged for any name; every property setter except
    ''' UrediRbr calls it.
    ''' </summary>
    Public Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Only drops the reference to the item table; disposedValue makes repeated calls do nothing
    ''' more.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            _TablicaArtikli = Nothing
        End If
        Me.disposedValue = True
    End Sub

    Private disposedValue As Boolean

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub
End Class
