' Holds one supplier delivery note in memory and writes it to the local SQLite database, in one of
' three modes: new, copied from another note, or loaded for editing. The constructor picks the
' mode. A new note takes the next yearly number from NoviBroj and reserves a number-plus-year key
' in the shared list kGlavna.IntegeriDostavniceDobavljaca; a copy also pulls another note's lines
' through UcitajFakturuLIKE; an edit loads header, lines and attachments through UcitajFakturu.
' Item rows live in m_TablaArtikli, and its RowChanged handler recomputes the totals bound through
' PropertyChanged, while the flag mjenjam silences that handler during bulk loads. SpremiFakturu
' writes everything in one transaction, and Dispose releases the reserved key.
Imports System.ComponentModel
Imports System.Data.SQLite
Imports System.IO


''' <summary>
''' Each instance must be disposed so that the key it reserved in the shared list is removed; until
''' then other new notes skip that number.
''' </summary>
Public Class NovaDostavnicaDobavljaca

    Implements INotifyPropertyChanged
    Implements IDisposable

    ''' <summary>
    ''' Note date; its year scopes the numbering in NoviBroj and forms the year part of the reserved
    ''' key.
    ''' </summary>
    Private m_Datum As Date
    ''' <summary>
    ''' Database ID of the note. UcitajFakturu sets it for an edit and the insert in SpremiFakturu
    ''' sets it for a new note; line, stock and attachment queries are all scoped by it.
    ''' </summary>
    Private _IDDostavniceDobavljaca As Integer
    ''' <summary>
    ''' Item rows. Its first columns must follow the SELECT lists in UcitajFakturu and
    ''' UcitajFakturuLIKE, which copy reader fields by position.
    ''' </summary>
    Private m_TablaArtikli As DataTable
    ''' <summary>
    ''' -1 until a partner is chosen or loaded. It is saved as the header's Partner and as
    ''' IDDobavljac of every article created or updated by the save.
    ''' </summary>
    Private m_PartnerID As Integer = -1
    ''' <summary>
    ''' 0 for a new or copied note and 1 for an edited one. It chooses INSERT or UPDATE in
    ''' SpremiFakturu, enables stock reversal and attachment pruning there, excludes the note's own
    ''' row in BrojPostoji and blocks renumbering in the Datum setter.
    ''' </summary>
    Public Uredi As Integer = 0
    Private m_Broj As Integer
    Private m_Ukupno As Decimal
    Private m_NabUkupno As Decimal
    Private _Ovisni As Decimal
    ''' <summary>
    ''' While True, m_TablaArtikli_RowChanged returns at once, so bulk writes to rows do not
    ''' recompute totals per row; the loaders clear it and call the handler once at the end.
    ''' </summary>
    Private mjenjam As Boolean = False
    Private m_BrojDobavljaca As String
    Private _StariPartner As Integer
    Private _StariIznos As Decimal
    Private _StariBroj As Integer
    ''' <summary>
    ''' Saved in the header's Odgoda column; a null stored value loads as 0.
    ''' </summary>
    Private _Odgoda As Integer
    Private _Porez As Decimal
    Private _Sveukupno As Decimal
    ''' <summary>
    ''' Starts as an empty string because SpremiFakturu reads its Length, and an empty comment is
    ''' saved as NULL.
    ''' </summary>
    Private _Komentar As String = String.Empty
    ''' <summary>
    ''' Sum of the rows' KupovnaUkupno, kept by m_TablaArtikli_RowChanged and saved as the header's
    ''' Kupovni.
    ''' </summary>
    Private _Kupovna As Decimal
    ''' <summary>
    ''' Sum of the rows' RabatUkupno, kept by m_TablaArtikli_RowChanged and saved as the header's
    ''' Rabat.
    ''' </summary>
    Private _Rabat As Decimal
    ''' <summary>
    ''' Date last seen by the Datum setter; the setter renumbers only when the new calendar day
    ''' differs from this one.
    ''' </summary>
    Private _StariDatum As Date
    ''' <summary>
    ''' When True, assigning a new Ovisni total spreads it across the rows through PostelajOvisne
    ''' instead of only storing it.
    ''' </summary>
    Private m_RucnoMjenjamOvisni As Boolean
    ''' <summary>
    ''' Attachment list. A row with a null ID is a file not yet stored; a row with an ID already
    ''' exists in DostavnicaDobavljacaPrivitci.
    ''' </summary>
    Private _TablicaDatoteke As DataTable
    ''' <summary>
    ''' Order whose lines UcitajNarudzbenicu loaded, or -1 for none. Any other value makes the first
    ''' save of a new note write this note's ID into that order.
    ''' </summary>
    Private m_IDNarudzbenice As Integer = -1

    ''' <summary>
    ''' Replacing the table raises PropertyChanged; Inicijaliziraj creates the initial instance with
    ''' ID, FileName, FilePath and the computed DisplayName.
    ''' </summary>
    Public Property TablicaDatoteke As DataTable
        Get
            Return _TablicaDatoteke
        End Get
        Set(value As DataTable)
            _TablicaDatoteke = value
            NotifyPropertyChanged("TablicaDatoteke")
        End Set
    End Property
    ''' <summary>
    ''' Read-only; it is 0 for a new note until SpremiFakturu inserts the header and stores the
    ''' returned row ID.
    ''' </summary>
    Public ReadOnly Property IDDostavniceDobavljaca As Integer
        Get
            Return _IDDostavniceDobavljaca
        End Get
    End Property
    ''' <summary>
    ''' Read only by the Ovisni setter, so it must be set before Ovisni is assigned to get per-row
    ''' redistribution.
    ''' </summary>
    Public Property RucnoMjenjamOvisni As Boolean
        Get
            Return m_RucnoMjenjamOvisni
        End Get
        Set(value As Boolean)
            m_RucnoMjenjamOvisni = value
        End Set
    End Property
    Public Property Komentar As String
        Get
            Return _Komentar
        End Get
        Set(value As String)
            _Komentar = value
        End Set
    End Property
    Public Property Odgoda As Integer
        Get
            Return _Odgoda
        End Get
        Set(value As Integer)
            _Odgoda = value
        End Set
    End Property
    Public Property StariBroj As Integer
        Get
            Return _StariBroj
        End Get
        Set(value As Integer)
            _StariBroj = value
        End Set
    End Property
    Public Property TablaArtikli As DataTable
        Get
            Return m_TablaArtikli
        End Get
        Set(value As DataTable)

        End Set
    End Property
    Public Property BrojDobavljaca As String
        Get
            Return m_BrojDobavljaca
        End Get
        Set(value As String)
            m_BrojDobavljaca = value
        End Set
    End Property
    ''' <summary>
    ''' Setting the date on a new note can change its number and its reserved key; loaders write
    ''' m_Datum directly so this logic does not run while a stored note is read.
    ''' </summary>
    Public Property Datum As Date
        Get
            Return m_Datum
        End Get
        Set(value As Date)
            m_Datum = value
            ' Renumbering runs only for a new note (Uredi = 0) whose calendar day changes, so
            ' time-only changes and edits keep the current number. `And` evaluates both sides
            ' here.
            If m_Datum.Date <> _StariDatum.Date And Uredi = 0 Then
                NoviBroj()
                ' The key is the number followed by the four-digit year with no separator, the
                ' same format the constructors reserve.
                Dim validanID As String = m_Broj.ToString & m_Datum.Year.ToString
                ' With no reserved key (MojID is Nothing) the loop is skipped and the number from
                ' NoviBroj stands as it is.
                If MojID IsNot Nothing Then
                    ' Stops as soon as the candidate equals this note's own key, so moving back to
                    ' the original number and year is allowed. Example: NoviBroj gives 8, another
                    ' open note holds 8 with this year and BrojPostoji reports 9 as stored, so
                    ' Broj ends at 10.
                    While validanID <> _MojID AndAlso kGlavna.IntegeriDostavniceDobavljaca.Contains(validanID)
                        Broj = Broj + 1
                        While BrojPostoji()
                            Broj = Broj + 1
                        End While
                        validanID = m_Broj.ToString & m_Datum.Year.ToString
                    End While
                End If

                ' Replaces the old key in place, so the note keeps exactly one entry in the shared
                ' list. If the old key is not found, nothing is recorded and MojID keeps its
                ' previous value.
                If kGlavna.IntegeriDostavniceDobavljaca.IndexOf(_MojID) > -1 Then
                    kGlavna.IntegeriDostavniceDobavljaca(kGlavna.IntegeriDostavniceDobavljaca.IndexOf(_MojID)) = validanID
                    _StariBroj = m_Broj
                    _MojID = validanID
                End If
            End If
            ' Stores the requested value as the baseline for the next comparison, even when
            ' NoviBroj moved m_Datum forward.
            _StariDatum = value
        End Set
    End Property

    Public Property PartnerID As Integer
        Get
            Return m_PartnerID
        End Get
        Set(value As Integer)
            m_PartnerID = value
            ' PartnerID and the totals raise PropertyChanged, but Broj, Datum, BrojDobavljaca,
            ' Odgoda and Komentar change silently.
            NotifyPropertyChanged("PartnerID")
        End Set
    End Property
    ''' <summary>
    ''' Stores the value without checking uniqueness or updating the reserved key; the Datum setter
    ''' and the constructors handle both after they change it.
    ''' </summary>
    Public Property Broj As Integer
        Get
            Return m_Broj
        End Get
        Set(value As Integer)
            m_Broj = value
        End Set
    End Property


    ''' <summary>
    ''' Sum of the rows' Ukupno, which is sale price times quantity; it is saved in the header's
    ''' ProdajaUkupno column, not its Ukupno column.
    ''' </summary>
    Public Property Ukupno As Decimal
        Get
            Return m_Ukupno
        End Get
        Set(value As Decimal)
            m_Ukupno = value
            NotifyPropertyChanged("Ukupno")
        End Set
    End Property

    ''' <summary>
    ''' Sum of the rows' Iznos, which is nabCijena times quantity; it is saved in the header's
    ''' Ukupno column.
    ''' </summary>
    Public Property NabUkupno As Decimal
        Get
            Return m_NabUkupno
        End Get
        Set(value As Decimal)
            m_NabUkupno = value
            NotifyPropertyChanged("NabUkupno")
        End Set
    End Property

    ''' <summary>
    ''' Sum of the rows' PorezNabava, saved as the header's Porez.
    ''' </summary>
    Public Property Porez As Decimal
        Get
            Return _Porez
        End Get
        Set(value As Decimal)
            _Porez = value
            NotifyPropertyChanged("Porez")
        End Set
    End Property
    Public Property Sveukupno As Decimal
        Get
            Return _Sveukupno
        End Get
        Set(value As Decimal)
            ' The value passed in is ignored: the setter stores Porez plus NabUkupno, so any
            ' assignment recomputes it. Example: Porez 25 and NabUkupno 100 give 125.
            ' m_TablaArtikli_RowChanged assigns 0 after updating both inputs.
            _Sveukupno = CDec(_Porez + m_NabUkupno)
            NotifyPropertyChanged("Sveukupno")
        End Set
    End Property

    ''' <summary>
    ''' Total of the rows' Ovisni values. In manual mode an equal value does nothing, and a
    ''' different one is split across rows without raising PropertyChanged; otherwise the value is
    ''' stored and announced.
    ''' </summary>
    Public Property Ovisni As Decimal
        Get
            Return _Ovisni
        End Get
        Set(value As Decimal)
            If m_RucnoMjenjamOvisni Then
                If _Ovisni <> value Then
                    _Ovisni = value
                    PostelajOvisne()
                End If

            Else
                _Ovisni = value
                NotifyPropertyChanged("Ovisni")
            End If

        End Set
    End Property
    ''' <summary>
    ''' Spreads _Ovisni across every item row in equal shares rounded to two decimals, and the last
    ''' row absorbs the rounding gap so the shares add up exactly. Example: 10.00 over 3 rows gives
    ''' 3.33, 3.33 and then 10.00 - 6.66 = 3.34.
    ''' </summary>
    Private Function PostelajOvisne() As Byte
        Dim x As Integer
        Dim uk As Decimal
        Dim broj As Integer = m_TablaArtikli.Rows.Count
        Dim ovisniZaRedak As Decimal

        Try
            ' With no rows this divides by zero; the exception is caught silently and no row is
            ' written.
            ovisniZaRedak = Math.Round((_Ovisni / CDec(broj)), 2)

            ' Set so that each row write below does not fire m_TablaArtikli_RowChanged, which
            ' would reassign Ovisni from a partial sum and call this method again.
            mjenjam = True

            uk = 0
            For x = 0 To m_TablaArtikli.Rows.Count - 1
                ' Only the last row is corrected, by comparing its share plus the running sum uk
                ' with the target.
                If x = m_TablaArtikli.Rows.Count - 1 Then
                    If ovisniZaRedak + uk <> _Ovisni Then
                        ovisniZaRedak = _Ovisni - uk
                    End If
                End If
                uk += ovisniZaRedak
                m_TablaArtikli.Rows(x).Item("Ovisni") = ovisniZaRedak
            Next
        Catch ex As Exception
        Finally
            ' Cleared in Finally so that a failure during the writes cannot leave the totals
            ' handler switched off.
            mjenjam = False
        End Try

    End Function

    ''' <summary>
    ''' Looks up a catalog article in kGlavna.TablaArtikli by code (JeSifra = 1) or by name. On
    ''' success it fills the ByRef outputs: VratiString gets the other identifier, and the outputs
    ''' also get tax, unit, sale and retail price, group and warehouse from the catalog row, plus
    ''' purchase values from kGlavna.DajArtikalNabavaParametri for this note's date. Returns the
    ''' article ID, or 0 when nothing matches; outputs it does not assign keep the caller's values.
    ''' </summary>
    Public Function TraziID(ByVal JeSifra As Integer, ByRef opis As String, ByRef VratiString As String, ByRef PorezID As Integer, ByRef NabCijena As Decimal, ByRef MjeraID As Integer, ByRef Cijena As Decimal, ByRef decKupovna As Decimal, ByRef decRabat As Decimal, ByRef decRabatPosto As Decimal, ByRef strDodatno As String, ByRef intIDGrupa As Integer, ByRef TBPNabava As Integer, ByRef IDSkladiste As Integer, ByRef maloprodajna_cijena As Decimal) As Integer
        Dim upit As String
        ' Single quotes are doubled so the text stays one literal inside the DataTable.Select
        ' filter. Example: 12'A becomes 12''A.
        If JeSifra = 1 Then
            upit = "Sifra = '" & opis.Replace("'", "''") & "'"
        Else
            upit = "Naziv = '" & opis.Replace("'", "''") & "'"
        End If

        ' When the company option limits entry to active articles, Aktivan = 1 is added to the
        ' filter. IIf returns Object, hence the ToString.
        Dim Redovi As DataRow() = kGlavna.TablaArtikli.Select(IIf(bOpcijeTvrtka.ArtikliSamoAktivniUnos, upit & " AND Aktivan = 1", upit).ToString)
        Dim decNabavnaCijena As Decimal
        Dim decKupovnaCijena As Decimal
        Dim decPopust As Decimal
        Dim decPopustPosto As Decimal
        Dim decSkonto As Decimal
        Dim inttbp As Integer
        Dim IDArtikal As Integer

        ' Only a single exact match is used here; zero matches or several matches fall through to
        ' the search on the Dodatno field.
        If Redovi.Length = 1 Then
            If JeSifra = 1 Then
                VratiString = Redovi(0).Item("Naziv").ToString
            Else
                VratiString = Redovi(0).Item("Sifra").ToString
            End If
            PorezID = CInt(Redovi(0).Item("IDPorez"))
            MjeraID = CInt(Redovi(0).Item("IDMjera"))
            Cijena = CDec(Redovi(0).Item("Cijena"))
            maloprodajna_cijena = CDec(Redovi(0).Item("MaloprodajnaCijena"))
            intIDGrupa = CInt(Redovi(0).Item("IDGrupa"))
            ' strDodatno keeps the caller's value when the catalog field is null.
            If Redovi(0).Item("Dodatno").Equals(DBNull.Value) = False Then
                strDodatno = Redovi(0).Item("Dodatno").ToString
            End If

            IDSkladiste = CInt(Redovi(0)("IDSkladiste"))
            ' If no purchase parameters exist for the article on m_Datum, purchase price, discount
            ' and discount percentage are set to 0, NabCijena keeps the caller's value, and
            ' TBPNabava takes whatever the call left in inttbp.
            If kGlavna.DajArtikalNabavaParametri(CInt(Redovi(0).Item("ID")), m_Datum, decKupovnaCijena, decPopustPosto, decPopust, decSkonto, decNabavnaCijena, inttbp) Then
                decKupovna = decKupovnaCijena
                decRabat = decPopust
                decRabatPosto = decPopustPosto
                NabCijena = decNabavnaCijena
                TBPNabava = inttbp
            Else
                decKupovna = 0
                decRabat = 0
                decRabatPosto = 0
                TBPNabava = inttbp
            End If

            IDArtikal = CInt(Redovi(0).Item("ID"))
        Else
            ' Fallback: the text is matched against Dodatno and the first hit is used even if
            ' several match. opis is then rewritten with the article's real code or name, so the
            ' caller's input shows the catalog identifier.
            Redovi = kGlavna.TablaArtikli.Select(IIf(bOpcijeTvrtka.ArtikliSamoAktivniUnos, "Dodatno ='" & opis.Replace("'", "''") & "' AND Aktivan = 1", "Dodatno ='" & opis.Replace("'", "''") & "'").ToString)
            If Redovi.Length > 0 Then
                If JeSifra = 1 Then
                    VratiString = Redovi(0).Item("Naziv").ToString
                    opis = Redovi(0).Item("Sifra").ToString
                Else
                    VratiString = Redovi(0).Item("Sifra").ToString
                    opis = Redovi(0).Item("Naziv").ToString
                End If
                PorezID = CInt(Redovi(0).Item("IDPorez"))
                MjeraID = CInt(Redovi(0).Item("IDMjera"))
                Cijena = CDec(Redovi(0).Item("Cijena"))
                maloprodajna_cijena = CDec(Redovi(0).Item("MaloprodajnaCijena"))
                intIDGrupa = CInt(Redovi(0).Item("IDGrupa"))
                IDSkladiste = CInt(Redovi(0)("IDSkladiste"))
                If Redovi(0).Item("Dodatno").Equals(DBNull.Value) = False Then
                    strDodatno = Redovi(0).Item("Dodatno").ToString
                End If

                If kGlavna.DajArtikalNabavaParametri(CInt(Redovi(0).Item("ID")), m_Datum, decKupovnaCijena, decPopustPosto, decPopust, decSkonto, decNabavnaCijena, inttbp) Then
                    decKupovna = decKupovnaCijena
                    decRabat = decPopust
                    decRabatPosto = decPopustPosto
                    NabCijena = decNabavnaCijena
                    TBPNabava = inttbp
                Else
                    decKupovna = 0
                    decRabat = 0
                    decRabatPosto = 0
                    TBPNabava = inttbp
                End If
                IDArtikal = CInt(Redovi(0).Item("ID"))
            Else
                ' 0 tells the caller that nothing matched; none of the ByRef outputs are touched
                ' on this path.
                IDArtikal = 0
            End If
        End If

        Return IDArtikal
    End Function
    ''' <summary>
    ''' Returns the next row number, one past the largest rbr. Example: rbr values 1, 2 and 5 give
    ''' 6. A missing or empty table gives 1, and so does a failed Compute, for example when every
    ''' rbr is null.
    ''' </summary>
    Public Function MaxRbrArtikli() As Integer
        Dim intZadnji As Integer = 1

        If (IsNothing(m_TablaArtikli) = False) Then
            If m_TablaArtikli.Rows.Count > 0 Then
                Try
                    intZadnji = CInt(m_TablaArtikli.Compute("MAX(rbr)", String.Empty)) + 1
                Catch ex As Exception
                End Try
            End If
        End If

        Return intZadnji

    End Function

    ''' <summary>
    ''' Creates the empty item and attachment tables and attaches the totals handler. Constructors
    ''' must call it before any loader, because the loaders add rows to m_TablaArtikli.
    ''' </summary>
    Private Function Inicijaliziraj() As Byte
        Dim i As Integer
        m_TablaArtikli = New DataTable("Artikli")
        With m_TablaArtikli.Columns
            .Clear()
            ' The first 30 columns, ID_Artikla through Dodatno8, follow the SELECT order in
            ' UcitajFakturu and UcitajFakturuLIKE, which copy reader fields by index. Adding,
            ' removing or reordering one of them here shifts every loaded value.
            .Add("ID_Artikla", GetType(Integer))
            .Add("Sifra", GetType(String))
            .Add("Naziv", GetType(String))
            .Add("Kolicina", GetType(Decimal))
            .Item("Kolicina").AllowDBNull = True
            .Add("Kupovna", GetType(Decimal))
            .Add("RabatPosto", GetType(Decimal))
            .Add("Rabat", GetType(Decimal))
            .Add("Cijena", GetType(Decimal))
            .Add("rbr", GetType(Integer))
            ' Numbers rows added from outside the loaders. The loaders overwrite it with 1, 2, 3
            ' in read order, and SpremiFakturu saves lines sorted by it.
            .Item("rbr").AutoIncrement = True
            .Item("rbr").AutoIncrementStep = 1
            .Add("nabCijena", GetType(Decimal))
            .Item("nabCijena").AllowDBNull = True
            .Item("nabCijena").DefaultValue = 0
            .Add("Mjera", GetType(Integer))
            .Add("Grupa", GetType(Integer))
            .Add("TBP", GetType(Integer))
            .Add("TBPNabava", GetType(Integer))
            .Add("PorezNabava", GetType(Decimal))
            .Add("PorezStopaNabava", GetType(Decimal))
            .Add("Dodatno", GetType(String))
            .Add("Ovisni", GetType(Decimal))
            .Add("IDSkladiste", GetType(Integer))
            .Add("SkontoPosto", GetType(Decimal))
            .Add("Skonto", GetType(Decimal))
            .Add("MaloprodajnaCijena", GetType(Decimal))

            For i = 1 To 4
                .Add("Dodatno" & i.ToString, GetType(String))
            Next
            For i = 5 To 8
                .Add("Dodatno" & i.ToString, GetType(Decimal))
            Next
            ' These columns are derived per row and never read from the database: Iznos =
            ' nabCijena × quantity, UkupnoNabava = Iznos + PorezNabava, Ukupno = Cijena ×
            ' quantity, KupovnaUkupno = Kupovna × quantity, RabatUkupno = Rabat × quantity,
            ' IznosSkonto = KupovnaUkupno − RabatUkupno.
            .Add("Iznos", GetType(Decimal))
            .Add("UkupnoNabava", GetType(Decimal))
            .Item("UkupnoNabava").AllowDBNull = False
            .Add("Ukupno", GetType(Decimal))
            .Add("KupovnaUkupno", GetType(Decimal))
            .Add("RabatUkupno", GetType(Decimal))
            .Add("IznosSkonto", GetType(Decimal))

            .Item("TBP").AllowDBNull = False
            .Item("Cijena").AllowDBNull = False
            .Item("Cijena").DefaultValue = 0

            ' When kGlavna returns a base tax ID above -1, new rows default to it for both sale
            ' and purchase tax. Otherwise TBP has no default and, since it rejects nulls, must be
            ' set before a row can be added.
            If kGlavna.DajOsnovniIDPorez() > -1 Then
                .Item("TBP").DefaultValue = kGlavna.DajOsnovniIDPorez()
                .Item("TBPNabava").DefaultValue = .Item("TBP").DefaultValue
            End If
        End With
        ' RowChanged and RowDeleted share one handler, so additions, edits and deletions all
        ' refresh the header totals.
        AddHandler m_TablaArtikli.RowChanged, AddressOf m_TablaArtikli_RowChanged
        AddHandler m_TablaArtikli.RowDeleted, AddressOf m_TablaArtikli_RowChanged

        _TablicaDatoteke = New DataTable("Datoteke")
        With _TablicaDatoteke.Columns
            .Add("ID", GetType(Integer))
            .Add("FileName", GetType(String))
            .Add("FilePath", GetType(String))
            ' Expression column. With a null FilePath the concatenation is null and ISNULL drops
            ' the suffix, so stored attachments, which load without a path, show only the name,
            ' while new ones show the name followed by the path in brackets.
            .Add("DisplayName", GetType(String), "FileName + ISNULL('  (' + FilePath +')', '')")
        End With

    End Function

    ''' <summary>
    ''' Sets m_Broj to one more than the highest number stored for m_Datum's year, or to 1 when that
    ''' year has none. Example: highest stored 41 gives 42. A database error shows a message box; if
    ''' it happens before the first result, m_Broj is unchanged.
    ''' </summary>
    Private Function NoviBroj() As Byte
        Using VezaLokalna As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                VezaLokalna.Open()
                ' strftime('%Y', Datum) gives the stored date's year as text, which is compared
                ' with the year of m_Datum.
                Dim MyCommand As New SQLiteCommand("SELECT MAX(Broj) FROM DostavniceDobavljaca WHERE strftime('%Y',Datum) = '" & m_Datum.Year.ToString & "'", VezaLokalna)

                Dim iznos As Object = MyCommand.ExecuteScalar()

                If IsNothing(iznos) = False Then
                    If iznos.Equals(DBNull.Value) = False Then
                        m_Broj = CInt(iznos) + 1
                    Else
                        m_Broj = 1
                    End If
                Else
                    m_Broj = 1
                End If
                ' If the year already holds a note numbered at or above the previous highest, the
                ' date moves one second past the latest of those so numbers stay in date order. m_Datum
                ' is written directly so the Datum setter is not re-entered.
                MyCommand.CommandText = "SELECT MAX(Datum) FROM DostavniceDobavljaca WHERE strftime('%Y',Datum) = '" & m_Datum.Year.ToString & "' AND Broj >= " & (m_Broj - 1).ToString
                iznos = MyCommand.ExecuteScalar()
                If (IsNothing(iznos) = False AndAlso iznos.Equals(DBNull.Value) = False) Then
                    If (m_Datum < CDate(iznos)) Then
                        m_Datum = CDate(iznos).AddSeconds(1)
                        _StariDatum = m_Datum
                    End If
                End If

            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                VezaLokalna.Close()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Reports whether a stored note already uses m_Broj within the current clock year. When
    ''' editing (Uredi = 1) the note's own row is excluded so it does not match itself. An error
    ''' shows a message box and returns False, so the callers' loops treat the number as free.
    ''' </summary>
    Public Function BrojPostoji() As Boolean
        Using VezaLokalna As New SQLiteConnection(bOpcijeLokalno.ConnectionString)

            Try
                VezaLokalna.Open()


                Dim datumPocetak As New DateTime((Now()).Year, 1, 1, 0, 0, 0)
                Dim datumKraj As New DateTime((Now()).Year, 12, 31, 23, 59, 59)
                Dim myCommand = New SQLiteCommand("SELECT COUNT(*) FROM DostavniceDobavljaca WHERE Datum >= " & Vratidatum(datumPocetak, True, False) & " AND datum < " & Vratidatum(datumKraj, True, False) & " AND Broj = " & m_Broj.ToString, VezaLokalna)

                If Uredi = 1 Then
                    ' The exclusion relies on _IDDostavniceDobavljaca, which UcitajFakturu sets
                    ' for an edited note.
                    myCommand.CommandText = myCommand.CommandText & " AND ID <> " & _IDDostavniceDobavljaca.ToString
                End If

                Dim broj As Object = myCommand.ExecuteScalar()

                If IsNothing(broj) = False Then
                    If broj.Equals(DBNull.Value) = False Then
                        If CInt(broj) > 0 Then
                            Return True
                        Else
                            Return False
                        End If
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If

            Catch ex As Exception
                MsgBox(ex.Message)
                Return False
            Finally
                VezaLokalna.Close()
            End Try

        End Using
    End Function

    ''' <summary>
    ''' Saves the note in one transaction and returns True after commit. indexiArtikli grows with
    ''' Array.Resize and ends up holding the touched article IDs: for an edit, first those of the
    ''' old lines, then the ID of each saved line in rbr order, so an ID can appear more than once.
    ''' On failure everything is rolled back, logged and shown in a message box, and False is
    ''' returned.
    ''' </summary>
    Public Function SpremiFakturu(ByRef indexiArtikli As Integer()) As Boolean

        Dim vecDodan As Boolean
        Dim validdgdf As Boolean = False
        Dim OpisGreske As String = String.Empty

        Dim transakcija As SQLiteTransaction = Nothing
        Dim PRRow As DataRow
        Dim oznaceniRedci As DataRow() = Nothing
        Dim UTekucojSeriji As Integer
        Dim brojacIndexa As Integer = 0
        Dim PostojiID As Object

        Using VezaLokalna As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                VezaLokalna.Open()

                Dim MyCommand = New SQLiteCommand(String.Empty, VezaLokalna)
                ' Before the transaction starts, each row with a code is matched to the catalog by
                ' code, ignoring case. No match sets ID_Artikla to -1, so that line later creates
                ' a new article; rows without a code keep their ID.
                MyCommand.CommandText = "SELECT ID FROM Artikli WHERE upper(Sifra) = upper(@Sifra)"

                Dim i As Integer
                For i = 0 To m_TablaArtikli.Rows.Count - 1
                    If m_TablaArtikli.Rows(i).Item("Sifra").ToString.Length > 0 Then
                        MyCommand.Parameters.Clear()
                        MyCommand.Parameters.AddWithValue("@Sifra", m_TablaArtikli.Rows(i).Item("Sifra").ToString.Trim)
                        PostojiID = MyCommand.ExecuteScalar
                        If IsNothing(PostojiID) = False AndAlso PostojiID.Equals(DBNull.Value) = False Then
                            m_TablaArtikli.Rows(i).Item("ID_Artikla") = CInt(PostojiID)
                        Else
                            m_TablaArtikli.Rows(i).Item("ID_Artikla") = -1
                        End If


                    End If
                Next

                ' Everything from here on runs in one transaction, so header, lines, article
                ' changes, stock and attachments are committed together or not at all.
                transakcija = VezaLokalna.BeginTransaction
                If Uredi = 0 Then

                    ' The batch ends with SELECT last_insert_rowid(), so ExecuteScalar below
                    ' returns the new header's ID.
                    MyCommand.CommandText = "INSERT INTO DostavniceDobavljaca ( Broj, Datum, DobavljacBroj, Partner, Kupovni, Rabat, Ukupno, Porez, Sveukupno, ProdajaUkupno, Odgoda, storno, Komentar, Ovisni,IDOperater) VALUES (@Broj, @Datum, @DobavljacBroj, @Partner, @Kupovni, @Rabat, @Ukupno, @Porez, @Sveukupno, @ProdajaUkupno, @Odgoda, 0, @Komentar, @Ovisni,@IDOperater);SELECT last_insert_rowid()"
                Else
                    MyCommand.CommandText = "UPDATE DostavniceDobavljaca SET Broj = @Broj, Datum = @Datum, DobavljacBroj = @DobavljacBroj, Partner = @Partner, Kupovni=@Kupovni, Rabat=@Rabat, Ukupno=@Ukupno, Porez=@Porez, Sveukupno = @Sveukupno, ProdajaUkupno = @ProdajaUkupno, Odgoda = @Odgoda, Komentar=@Komentar, Ovisni = @Ovisni, IDOperater = @IDOperater WHERE ID = @ID"
                End If

                With MyCommand.Parameters
                    .Clear()
                    ' @ID is added only for an edit, because only the UPDATE text uses that
                    ' placeholder.
                    If Uredi > 0 Then
                        .AddWithValue("@ID", _IDDostavniceDobavljaca)
                    End If
                    .AddWithValue("@Broj", m_Broj)
                    .AddWithValue("@Datum", m_Datum)
                    .AddWithValue("@DobavljacBroj", m_BrojDobavljaca)
                    .AddWithValue("@Partner", m_PartnerID)
                    .AddWithValue("@Kupovni", _Kupovna)
                    .AddWithValue("@Rabat", _Rabat)
                    .AddWithValue("@Ukupno", m_NabUkupno)
                    .AddWithValue("@Porez", _Porez)
                    .AddWithValue("@Sveukupno", _Sveukupno)
                    .AddWithValue("@ProdajaUkupno", m_Ukupno)
                    .AddWithValue("@Odgoda", _Odgoda)
                    If _Komentar.Length = 0 Then
                        .AddWithValue("@Komentar", DBNull.Value)
                    Else
                        .AddWithValue("@Komentar", _Komentar)
                    End If
                    .AddWithValue("@Ovisni", _Ovisni)
                    ' With no current operator, -1 is saved as IDOperater.
                    If bTrenutniOperater Is Nothing Then
                        .AddWithValue("@IDOperater", -1)
                    Else
                        .AddWithValue("@IDOperater", bTrenutniOperater.IDOperater)
                    End If


                End With

                ' UTekucojSeriji becomes 1 after a successful insert, or the affected row count
                ' after an update. Any value other than 1 ends in the exception at the bottom of
                ' this block.
                If Uredi = 0 Then

                    PostojiID = MyCommand.ExecuteScalar
                    If IsNothing(PostojiID) = False AndAlso PostojiID.Equals(DBNull.Value) = False Then
                        _IDDostavniceDobavljaca = CInt(PostojiID)
                        UTekucojSeriji = 1
                    Else
                        Dim m As New Exception("Unos normativa u dostavnicu nije uspio !!!")
                        Throw m
                    End If
                Else
                    UTekucojSeriji = MyCommand.ExecuteNonQuery
                End If


                If UTekucojSeriji = 1 Then

                    ' Edit path: the old lines' quantities are taken out of stock before those
                    ' lines are deleted, so the addition after the loop counts only the current
                    ' lines. Example: an article had 5 on the old note and has 7 now; stock goes
                    ' −5 and then +7, a net +2.
                    If Uredi = 1 Then
                        MyCommand.CommandText = "SELECT IDUFaktura FROM DostavniceDobavljaca WHERE ID = " & _IDDostavniceDobavljaca.ToString
                        PostojiID = MyCommand.ExecuteScalar
                        ' Reversal runs when IDUFaktura is absent, null (empty text) or zero and
                        ' above; only a negative stored value skips it.
                        If IsNothing(PostojiID) OrElse PostojiID.ToString.Length = 0 OrElse CInt(PostojiID) > -1 Then
                            MyCommand.CommandText = "SELECT IDArtikal FROM DostavniceDobavljacaArtikli WHERE IDDostavnica = @IDFakture"
                            With MyCommand.Parameters
                                .Clear()
                                .AddWithValue("@IDFakture", _IDDostavniceDobavljaca)
                            End With
                            ' The old article IDs go into indexiArtikli first, so the caller also
                            ' learns about articles removed from the note.
                            Dim myReaderA As SQLiteDataReader = MyCommand.ExecuteReader

                            While myReaderA.Read
                                Array.Resize(indexiArtikli, brojacIndexa + 1)
                                indexiArtikli.SetValue(CInt(myReaderA(0)), brojacIndexa)
                                brojacIndexa += 1
                            End While
                            myReaderA.Close()
                            myReaderA = Nothing

                            If Not indexiArtikli Is Nothing AndAlso indexiArtikli.Length > 0 Then
                                ' For each article on the old lines, the sum of its quantities is
                                ' subtracted once. An article listed on two lines with 2 and 3 is
                                ' reduced by 5.
                                MyCommand.CommandText = "UPDATE Artikli
                                                        SET Kolicina = Kolicina - (
                                                            SELECT SUM(Kolicina)
                                                            FROM DostavniceDobavljacaArtikli
                                                            WHERE IDDostavnica = @IDFakture
                                                                AND IDArtikal = Artikli.ID
                                                            GROUP BY IDArtikal
                                                        ), UpdatedAt = DATETIME()
                                                        WHERE ID IN (SELECT IDArtikal
                                                            FROM DostavniceDobavljacaArtikli
                                                            WHERE IDDostavnica = @IDFakture
                                                            GROUP BY IDArtikal)"
                                MyCommand.ExecuteNonQuery()
                            End If
                        End If


                        ' All old lines are deleted and every current row is inserted again below,
                        ' so line IDs change on each save.
                        MyCommand.CommandText = "DELETE FROM DostavniceDobavljacaArtikli WHERE IDDostavnica = " & _IDDostavniceDobavljaca.ToString
                        MyCommand.ExecuteNonQuery()
                    ElseIf m_IDNarudzbenice > -1 Then
                        MyCommand.CommandText = "UPDATE Narudzbenica SET IDDostavnicaDobavljaca = " & _IDDostavniceDobavljaca & " WHERE ID =" & m_IDNarudzbenice
                        MyCommand.ExecuteNonQuery()
                    End If

                    ' Lines are saved in rbr order, and the rbr stored is the 0-based position i,
                    ' not the row's own rbr.
                    Dim StavkeArra As DataRow() = m_TablaArtikli.Select(String.Empty, "rbr")
                    Dim sljezeciIndex As Integer
                    For i = 0 To (StavkeArra.Length) - 1
                        PRRow = StavkeArra(i)

                        ' Missing values are filled before binding: no article becomes -1,
                        ' quantity becomes 1, nabCijena and Kupovna fall back to UkupnoNabava,
                        ' discounts become 0 and the warehouse becomes the base warehouse. These
                        ' defaults are written into the in-memory rows.
                        If PRRow.Item("ID_Artikla").Equals(DBNull.Value) Then
                            sljezeciIndex = -1
                            PRRow.Item("ID_Artikla") = -1
                        Else
                            sljezeciIndex = CInt(PRRow.Item("ID_Artikla"))
                        End If

                        If PRRow.Item("nabCijena").Equals(DBNull.Value) Then
                            PRRow.Item("nabCijena") = PRRow.Item("UkupnoNabava")
                        End If

                        If PRRow.Item("Kolicina").Equals(DBNull.Value) Then
                            PRRow.Item("Kolicina") = 1
                        End If
                        If PRRow.Item("Kupovna").Equals(DBNull.Value) Then
                            PRRow.Item("Kupovna") = PRRow.Item("UkupnoNabava")
                        End If
                        If PRRow.Item("Rabat").Equals(DBNull.Value) Then
                            PRRow.Item("Rabat") = 0
                        End If

                        If PRRow.Item("RabatPosto").Equals(DBNull.Value) Then
                            PRRow.Item("RabatPosto") = 0
                        End If


                        If PRRow.Item("IDSkladiste").Equals(DBNull.Value) Then
                            PRRow.Item("IDSkladiste") = kGlavna.DajIDOsnovnoSkladiste
                        End If

                        ' Parameters are rebuilt for each row, and @ID is always the first one
                        ' added, at index 0. The new-article branch relies on that position.
                        With MyCommand.Parameters
                            .Clear()
                            .AddWithValue("@ID", PRRow.Item("ID_Artikla"))
                            .AddWithValue("@Sifra", PRRow.Item("Sifra").ToString.Trim)
                            .AddWithValue("@Naziv", PRRow.Item("Naziv"))
                            .AddWithValue("@Dodatno", PRRow.Item("Dodatno"))
                            .AddWithValue("@Mjera", PRRow.Item("Mjera"))
                            .AddWithValue("@Grupa", PRRow.Item("Grupa"))
                            .AddWithValue("@Porez", PRRow.Item("TBP")) 'tbp je PorezID u bazi
                            .AddWithValue("@NabCijena", PRRow.Item("nabCijena"))
                            .AddWithValue("@Kolicina", PRRow.Item("Kolicina"))
                            .AddWithValue("@Cijena", PRRow.Item("Cijena"))
                            .AddWithValue("@Kupovna", PRRow.Item("Kupovna"))
                            .AddWithValue("@Rabat", PRRow.Item("Rabat"))
                            .AddWithValue("@RabatPosto", PRRow.Item("RabatPosto"))
                            .AddWithValue("@Ovisni", PRRow.Item("Ovisni"))
                            .AddWithValue("@MaloprodajnaCijena", PRRow.Item("MaloprodajnaCijena"))
                            .AddWithValue("@Datum", m_Datum)
                            .AddWithValue("@IDSkladiste", PRRow.Item("IDSkladiste"))


                        End With

                        'dodavanje novog artikla
                        If PRRow("Sifra").ToString.Trim.Length > 0 AndAlso PRRow("Naziv").ToString.Trim.Length > 0 AndAlso PRRow("TBP").Equals(DBNull.Value) = False And PRRow("Cijena").Equals(DBNull.Value) = False Then
                            ' Reached only when the line has code, name, tax and sale price;
                            ' otherwise the Else below aborts the whole save. A missing retail
                            ' price copies the sale price.
                            If PRRow("MaloprodajnaCijena").Equals(DBNull.Value) Then
                                If PRRow("Cijena").ToString.Length > 0 Then
                                    PRRow("MaloprodajnaCijena") = PRRow("Cijena")
                                End If
                            End If
                            PostojiID = Nothing

                            ' Only rows linked to an article look it up, by ID or by code. A row
                            ' at -1 always creates a new article.
                            If sljezeciIndex > -1 Then
                                MyCommand.CommandText = "SELECT ID FROM  Artikli WHERE ID  = @ID OR upper(Sifra) = upper(@Sifra) LIMIT 1"
                                PostojiID = MyCommand.ExecuteScalar()
                            End If

                            'Troba provjeriti jeli postoji jer user moze maknuti vezu ako promijene sifru
                            If IsNothing(PostojiID) = False AndAlso PostojiID.ToString.Length > 0 Then
                                ' An existing article gets the line's catalog fields and the
                                ' note's partner as supplier. Its stock is not changed here; the
                                ' addition after the loop does that.
                                MyCommand.CommandText = "UPDATE Artikli SET Sifra = @Sifra, Naziv = @Naziv, Dodatno = @Dodatno, Mjera = @Mjera, Grupa = @Grupa, tbp = @Porez, NabCijena = @NabCijena, Cijena = @Cijena, IDSkladiste = @IDSkladiste, MaloprodajnaCijena = @MaloprodajnaCijena, IDDobavljac=" & m_PartnerID.ToString & " WHERE ID = @ID"
                                MyCommand.ExecuteNonQuery()
                            Else
                                ' A new article starts with stock 0 and stores the line's quantity
                                ' and purchase price as its opening values. The stock addition
                                ' after the loop then adds this line's quantity to it.
                                MyCommand.CommandText = "INSERT INTO Artikli (Sifra, Naziv, Dodatno, Mjera, Grupa, tbp, NabCijena, Kolicina, Cijena, IDSkladiste, Aktivan, PocetnoStanje, PocetnaNabavna, MaloprodajnaCijena, IDDobavljac, UpdatedAt ) VALUES (@Sifra, @Naziv, @Dodatno, @Mjera, @Grupa, @Porez, @NabCijena, 0, @Cijena, @IDSkladiste, 1, @Kolicina, @NabCijena, @MaloprodajnaCijena," & m_PartnerID.ToString & ", DATETIME());SELECT last_insert_rowid()"
                                PostojiID = MyCommand.ExecuteScalar()

                                If IsNothing(PostojiID) = False AndAlso PostojiID.Equals(DBNull.Value) = False Then
                                    sljezeciIndex = CInt(PostojiID)
                                    ' Index 0 is @ID, so the line insert below refers to the
                                    ' article just created.
                                    MyCommand.Parameters.Item(0).Value = sljezeciIndex
                                    'provjeriti druge artikle koji su upitnik u fakturi a imaju ovu sifru i upisati im ID artikla
                                    Dim redoviIsteSifre As DataRow() = m_TablaArtikli.Select("rbr <> " & PRRow.Item("rbr").ToString & " AND ISNULL(ID_Artikla,-1) = -1 AND Sifra = '" & PRRow("Sifra").ToString.Replace("'", "''") & "'")

                                    If redoviIsteSifre.Length > 0 Then
                                        Dim j As Integer
                                        For j = 0 To (redoviIsteSifre.Length) - 1
                                            redoviIsteSifre(j).Item("ID_Artikla") = sljezeciIndex
                                        Next
                                    End If
                                End If
                            End If

                            Array.Resize(indexiArtikli, brojacIndexa + 1)
                            indexiArtikli.SetValue(sljezeciIndex, brojacIndexa)
                            brojacIndexa += 1
                        Else
                            Dim m As New Exception("Morate odabrati poreznu stopu i unijeti prodajnu cijenu artikla !!!")
                            Throw m
                        End If

                        ' These parameters are added after the article step because only the line
                        ' insert uses them; they are cleared along with the rest at the start of
                        ' the next row.
                        With MyCommand.Parameters
                            .AddWithValue("@TBPNabava", PRRow.Item("TBPNabava"))
                            .AddWithValue("@PorezNabava", PRRow.Item("PorezNabava"))
                            .AddWithValue("@PorezStopaNabava", PRRow.Item("PorezStopaNabava"))
                            .AddWithValue("@DodatniTekst", PRRow.Item("Dodatno"))
                            .AddWithValue("@Skonto", PRRow.Item("Skonto"))
                            .AddWithValue("@SkontoPosto", PRRow.Item("SkontoPosto"))
                        End With


                        ' The note ID and the position i are written into the SQL text; all other
                        ' values are bound as parameters.
                        MyCommand.CommandText = "INSERT INTO DostavniceDobavljacaArtikli (IDDostavnica, IDArtikal, Sifra, Naziv, Mjera, Grupa, tbp, NabCijena, Kolicina, ProdCijena, rbr, Kupovna, Rabat, RabatPosto,TBPNabava, PorezNabava, PorezStopaNabava, Ovisni, IDSkladiste, DodatniTekst, Skonto, SkontoPosto, MaloprodajnaCijena) VALUES (" & _IDDostavniceDobavljaca.ToString & ", @ID, @Sifra, @Naziv, @Mjera, @Grupa, @Porez, @NabCijena, @Kolicina, @Cijena, " & i.ToString & ", @Kupovna, @Rabat, @RabatPosto, @TBPNabava, @PorezNabava, @PorezStopaNabava, @Ovisni, @IDSkladiste, @DodatniTekst, @Skonto, @SkontoPosto, @MaloprodajnaCijena)"
                        MyCommand.ExecuteNonQuery()

                    Next

                    ' Adds each article's summed quantity from the lines just saved to its stock;
                    ' for an edit this pairs with the earlier reversal.
                    If Not indexiArtikli Is Nothing AndAlso indexiArtikli.Length > 0 Then
                        MyCommand.CommandText = "UPDATE Artikli
                                                        SET Kolicina = Kolicina + (
                                                            SELECT SUM(Kolicina)
                                                            FROM DostavniceDobavljacaArtikli
                                                            WHERE IDDostavnica = @IDFakture
                                                                AND IDArtikal = Artikli.ID
                                                            GROUP BY IDArtikal
                                                        ), UpdatedAt = DATETIME()
                                                        WHERE ID IN (SELECT IDArtikal
                                                            FROM DostavniceDobavljacaArtikli
                                                            WHERE IDDostavnica = @IDFakture
                                                            GROUP BY IDArtikal)"
                        With MyCommand.Parameters
                            .Clear()
                            .AddWithValue("@IDFakture", _IDDostavniceDobavljaca)
                        End With
                        MyCommand.ExecuteNonQuery()
                    End If

                    ' Edit path for attachments. With an empty list, every stored attachment of
                    ' the note is deleted. Otherwise stored ones whose IDs are missing from the
                    ' list are deleted. Example: remaining IDs 3 and 7 give ID NOT IN (3,7).
                    If Uredi = 1 Then


                        If _TablicaDatoteke.Rows.Count = 0 Then
                            MyCommand.CommandText = "DELETE FROM DostavnicaDobavljacaPrivitci WHERE IDDostavnica = " & _IDDostavniceDobavljaca.ToString
                            MyCommand.ExecuteNonQuery()
                        Else
                            oznaceniRedci = _TablicaDatoteke.Select("ID IS NOT NULL")
                            If oznaceniRedci.Length = 0 Then
                                MyCommand.CommandText = "DELETE FROM DostavnicaDobavljacaPrivitci WHERE IDDostavnica = " & _IDDostavniceDobavljaca.ToString
                                MyCommand.ExecuteNonQuery()
                            Else
                                Dim VecSnimljeni As String = "("
                                For i = 0 To oznaceniRedci.Length - 1
                                    If vecDodan Then
                                        VecSnimljeni &= "," & oznaceniRedci(i).Item("ID").ToString
                                    Else
                                        VecSnimljeni &= oznaceniRedci(i).Item("ID").ToString
                                        vecDodan = True
                                    End If
                                Next

                                VecSnimljeni &= ")"
                                MyCommand.CommandText = "DELETE FROM DostavnicaDobavljacaPrivitci WHERE IDDostavnica = " & _IDDostavniceDobavljaca.ToString & " AND ID NOT IN " & VecSnimljeni
                                MyCommand.ExecuteNonQuery()
                            End If
                        End If


                    End If
                    ' Rows with a null ID are new files: each one is read from its path, Base64
                    ' encoded and inserted with its name.
                    oznaceniRedci = _TablicaDatoteke.Select("ID IS NULL")
                    If oznaceniRedci.Length > 0 Then
                        With MyCommand.Parameters
                            .Clear()
                            .AddWithValue("@IDFaktura", _IDDostavniceDobavljaca)
                            .Add("@FileName", DbType.String)
                            .Add("@File", DbType.String)
                        End With

                        MyCommand.CommandText = "INSERT INTO DostavnicaDobavljacaPrivitci(IDDostavnica,[FileName], [File]) VALUES (@IDFaktura, @FileName, @File)"

                        Dim intiii As Integer
                        For intiii = 0 To oznaceniRedci.Length - 1

                            ' A file that no longer exists is skipped, and a read or insert error
                            ' is passed on, so the save rolls back.
                            If File.Exists(oznaceniRedci(intiii).Item("FilePath").ToString) Then

                                Dim strfile As String = String.Empty
                                Dim str As FileStream = Nothing

                                Try
                                    str = New FileStream(oznaceniRedci(intiii).Item("FilePath").ToString, FileMode.Open, FileAccess.Read)
                                    Dim stream(CInt(str.Length) - 1) As Byte
                                    Dim Ukupno As Long = str.Read(stream, 0, CInt(str.Length))
                                    str.Close()
                                    strfile = Convert.ToBase64String(stream, 0, stream.Length)
                                    With MyCommand.Parameters
                                        .Item("@FileName").Value = oznaceniRedci(intiii).Item("FileName").ToString
                                        .Item("@File").Value = strfile
                                    End With


                                    MyCommand.ExecuteNonQuery()
                                Catch exFile As Exception
                                    Throw
                                Finally
                                    If str IsNot Nothing Then str.Close()
                                End Try

                            End If
                        Next

                    End If

                    transakcija.Commit()
                    validdgdf = True
                Else
                    Dim mGr As New Exception("Unos nije uspio !!!")
                    Throw mGr
                End If

            Catch ex As Exception
                ' Rollback undoes the database writes, but in-memory changes made during the
                ' attempt, such as filled defaults and linked article IDs, stay in the rows.
                If transakcija Is Nothing = False Then
                    transakcija.Rollback()
                End If
                bLogger.Error("NovaDostavnicaDobavljaca-SpremiFakturu", ex)
                OpisGreske = ex.Message
                validdgdf = False
            Finally
                VezaLokalna.Close()
                transakcija = Nothing
            End Try
        End Using

        ' The error message box is shown only after the connection is closed, and only when the
        ' save failed.
        If Not validdgdf Then
            MsgBox("Opis greške :" & ControlChars.NewLine & OpisGreske, MsgBoxStyle.Critical, "Spremanje povratnice - Greška")
        End If

        Return validdgdf
    End Function

    Public ReadOnly Property IDNarudzbenice As Integer
        Get
            Return m_IDNarudzbenice
        End Get

    End Property

    ''' <summary>
    ''' Fills the item table from a purchase order's lines for a new note and remembers the order,
    ''' so the first save links it. A line with IDArtikal -1 is free text and gets tax -1, sale
    ''' price 0 and the base warehouse. Other lines take sale and retail price, unit, group, tax and
    ''' warehouse from kGlavna.TablaArtikli, and get the free-text defaults if the article is not
    ''' found there. Rows are appended and numbered from 1.
    ''' </summary>
    Public Function UcitajNarudzbenicu(ByVal ID_Fakture As Integer) As Integer

        Uredi = 0
        Using VezaLokalna As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                mjenjam = True
                VezaLokalna.Open()

                Dim MyCommand As New SQLiteCommand("SELECT  Datum  FROM Narudzbenica WHERE ID = " & ID_Fakture.ToString, VezaLokalna)
                Dim myvariable As String
                Dim dtNarudzbe As Date = CDate(MyCommand.ExecuteScalar)
                Dim daliSadjelamKune As Boolean
                ' Prices are converted when the order's year is before the cutoff in this
                ' expression, the note's year is after it, and kGlavna.UcitajEuroIzKune is set.
                ' The query then divides NabCijena by the fixed factor and rounds it to two
                ' decimals.
                daliSadjelamKune = (dtNarudzbe.Year < 2023 And m_Datum.Year > 2022 And kGlavna.UcitajEuroIzKune)
                myvariable = "SELECT IDArtikal, Sifra, Naziv, Kolicina, NabCijena, DodatniTekst FROM NarudzbenicaArtikli WHERE IDNarudzbenica = @ID ORDER by rbr"

                If daliSadjelamKune Then
                    myvariable = "SELECT IDArtikal, Sifra, Naziv, Kolicina, round((NabCijena/7.5345),2) AS NabCijena, DodatniTekst FROM NarudzbenicaArtikli WHERE IDNarudzbenica = @ID ORDER by rbr"

                End If
                MyCommand.CommandText = myvariable

                With MyCommand.Parameters
                    .AddWithValue("@ID", ID_Fakture)
                End With


                ' CloseConnection closes the connection when the reader is closed; the Using block
                ' and Finally also close it.
                Dim myReader As SQLiteDataReader = MyCommand.ExecuteReader(CommandBehavior.CloseConnection)
                Dim NovaStavka As DataRow
                Dim rbr As Integer = 1
                With myReader
                    While .Read
                        NovaStavka = m_TablaArtikli.NewRow

                        If CInt(.Item(0)) = -1 Then
                            NovaStavka.Item("ID_Artikla") = -1
                            NovaStavka.Item("Sifra") = .Item("Sifra")
                            NovaStavka.Item("Naziv") = .Item("Naziv")
                            NovaStavka.Item("Dodatno") = .Item("DodatniTekst")
                            NovaStavka.Item("Kolicina") = .Item("Kolicina")
                            If .IsDBNull(4) = False Then
                                NovaStavka.Item("Kupovna") = .Item("NabCijena")
                                NovaStavka.Item("RabatPosto") = 0
                                NovaStavka.Item("Rabat") = 0
                                NovaStavka.Item("nabCijena") = .Item("NabCijena")
                                ' Iznos is purchase price times quantity. Example: 3 at 2.50 gives
                                ' 7.50. Without a purchase price, Iznos and nabCijena are 0.
                                NovaStavka.Item("Iznos") = CDec(NovaStavka.Item("nabCijena")) * CDec(NovaStavka.Item("Kolicina"))
                            Else
                                NovaStavka.Item("nabCijena") = 0
                                NovaStavka.Item("Iznos") = 0
                            End If

                            NovaStavka.Item("SkontoPosto") = 0
                            NovaStavka.Item("Skonto") = 0

                            ' No purchase tax is loaded from an order, so UkupnoNabava and
                            ' KupovnaUkupno both equal Iznos.
                            NovaStavka.Item("UkupnoNabava") = NovaStavka.Item("Iznos")
                            NovaStavka.Item("KupovnaUkupno") = NovaStavka.Item("Iznos")
                            NovaStavka.Item("RabatUkupno") = 0
                            NovaStavka.Item("Cijena") = 0
                            NovaStavka.Item("TBP") = -1
                            NovaStavka.Item("Ukupno") = 0
                            NovaStavka.Item("IDSkladiste") = kGlavna.DajIDOsnovnoSkladiste
                        Else
                            NovaStavka.Item("ID_Artikla") = .Item("IDArtikal")
                            NovaStavka.Item("Sifra") = .Item("Sifra")
                            NovaStavka.Item("Naziv") = .Item("Naziv")
                            NovaStavka.Item("Kolicina") = .Item("Kolicina")
                            NovaStavka.Item("Dodatno") = .Item("DodatniTekst")

                            If .IsDBNull(4) = False Then
                                NovaStavka.Item("Kupovna") = .Item("NabCijena")
                                NovaStavka.Item("RabatPosto") = 0
                                NovaStavka.Item("Rabat") = 0
                                NovaStavka.Item("SkontoPosto") = 0
                                NovaStavka.Item("Skonto") = 0
                                NovaStavka.Item("nabCijena") = .Item("NabCijena")
                                NovaStavka.Item("Iznos") = CDec(NovaStavka.Item("nabCijena")) * CDec(NovaStavka.Item("Kolicina"))

                                NovaStavka.Item("UkupnoNabava") = NovaStavka.Item("Iznos")
                                NovaStavka.Item("IznosSkonto") = NovaStavka.Item("Iznos")
                            Else


                                NovaStavka.Item("RabatPosto") = 0
                                NovaStavka.Item("Rabat") = 0
                                NovaStavka.Item("SkontoPosto") = 0
                                NovaStavka.Item("Skonto") = 0

                                NovaStavka.Item("nabCijena") = 0
                                NovaStavka.Item("Iznos") = 0
                                NovaStavka.Item("UkupnoNabava") = 0
                                NovaStavka.Item("IznosSkonto") = 0
                            End If

                            NovaStavka.Item("KupovnaUkupno") = NovaStavka.Item("Iznos")
                            NovaStavka.Item("RabatUkupno") = 0

                            ' Catalog data is found by article ID in the in-memory catalog, and
                            ' exactly one match is required.
                            Dim Redovi As DataRow() = kGlavna.TablaArtikli.Select("ID = " & NovaStavka.Item("ID_Artikla").ToString)

                            If Redovi.Length = 1 Then
                                NovaStavka.Item("Cijena") = Redovi(0).Item("Cijena")
                                NovaStavka.Item("MaloprodajnaCijena") = Redovi(0).Item("MaloprodajnaCijena")
                                NovaStavka.Item("Mjera") = Redovi(0).Item("IDMjera")
                                NovaStavka.Item("Grupa") = Redovi(0).Item("IDGrupa")
                                NovaStavka.Item("TBP") = Redovi(0).Item("IDPorez")
                                NovaStavka.Item("Ukupno") = CDec(NovaStavka.Item("Cijena")) * CDec(NovaStavka.Item("Kolicina"))
                                NovaStavka.Item("IDSkladiste") = Redovi(0)("IDSkladiste")
                            Else
                                NovaStavka.Item("Cijena") = 0
                                NovaStavka.Item("TBP") = -1
                                NovaStavka.Item("Ukupno") = 0
                                NovaStavka.Item("IDSkladiste") = kGlavna.DajIDOsnovnoSkladiste
                            End If
                        End If
                        NovaStavka.Item("rbr") = rbr
                        rbr += 1
                        m_TablaArtikli.Rows.Add(NovaStavka)
                    End While

                End With
                myReader.Close()
                myReader = Nothing
                ' Set only after all lines are loaded; an exception earlier leaves the order
                ' unlinked.
                m_IDNarudzbenice = ID_Fakture

            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                mjenjam = False
                ' Totals are recomputed once after the bulk load. The handler does not read its
                ' arguments, so a Nothing row is accepted.
                m_TablaArtikli_RowChanged(Nothing, New System.Data.DataRowChangeEventArgs(Nothing, DataRowAction.Add))
            End Try
        End Using

    End Function


    ''' <summary>
    ''' Copies another note's partner, delay, comment, supplier number and lines into this new note;
    ''' its number and date stay the ones the constructor chose. The header read decides conversion:
    ''' when the source note predates the cutoff year, this note's m_Datum is after it and
    ''' kGlavna.UcitajEuroIzKune is set, the money columns are divided by the fixed factor and
    ''' rounded in SQL. Per-row sums are derived as in UcitajFakturu.
    ''' </summary>
    Public Function UcitajFakturuLIKE(ByVal ID_Fakture As Integer) As Integer

        Uredi = 0
        Using VezaLokalna As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                mjenjam = True
                VezaLokalna.Open()
                Dim daliSadjelamKune As Boolean
                Dim myvariable As String = String.Empty
                Dim MyCommand As New SQLiteCommand("SELECT Partner, Odgoda, Komentar, DobavljacBroj, Datum FROM DostavniceDobavljaca WHERE ID = @ID", VezaLokalna)
                MyCommand.Parameters.AddWithValue("@ID", ID_Fakture)

                Dim myReader As SQLiteDataReader = MyCommand.ExecuteReader(CommandBehavior.SingleRow)

                Dim dtFaktue As Date
                ' If the source note does not exist, the header fields keep their values and the
                ' line query returns no rows.
                If myReader.Read Then
                    With myReader
                        m_PartnerID = .GetInt32(0)
                        If .IsDBNull(1) = False Then
                            _Odgoda = CInt(.Item(1))
                        Else
                            _Odgoda = 0
                        End If

                        If .IsDBNull(2) = False Then
                            _Komentar = .GetString(2)
                        End If
                        If .IsDBNull(3) = False Then
                            m_BrojDobavljaca = .Item(3).ToString
                        End If
                        dtFaktue = CDate(.Item("Datum"))
                        ' Uses m_Datum, which the copy constructor sets to the current time before
                        ' calling this method.
                        daliSadjelamKune = (dtFaktue.Year < 2023 And m_Datum.Year > 2022 And kGlavna.UcitajEuroIzKune)


                    End With
                End If
                myReader.Close()

                ' The column order matches the first 30 columns of m_TablaArtikli. A line without
                ' a warehouse takes the article's own, and Dodatno1 to Dodatno8 come from the side
                ' table and are null when it has no matching row.
                myvariable = "SELECT IDArtikal, DostavniceDobavljacaArtikli.Sifra, DostavniceDobavljacaArtikli.Naziv, DostavniceDobavljacaArtikli.Kolicina, Kupovna, RabatPosto, Rabat, ProdCijena, rbr, DostavniceDobavljacaArtikli.NabCijena, DostavniceDobavljacaArtikli.Mjera, DostavniceDobavljacaArtikli.Grupa, DostavniceDobavljacaArtikli.tbp, TBPNabava, PorezNabava, PorezStopaNabava, DodatniTekst, Ovisni, CASE WHEN DostavniceDobavljacaArtikli.IDSkladiste IS NULL THEN Artikli.IDSkladiste ELSE DostavniceDobavljacaArtikli.IDSkladiste END, SkontoPosto, Skonto, DostavniceDobavljacaArtikli.MaloprodajnaCijena, Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Dodatno7, Dodatno8 FROM DostavniceDobavljacaArtikli LEFT OUTER JOIN Artikli ON IDArtikal = Artikli.ID LEFT OUTER JOIN DostavniceDobavljacaArtikliDodatno ON DostavniceDobavljacaArtikli.ID = DostavniceDobavljacaArtikliDodatno.ID WHERE IDDostavnica = @ID ORDER BY rbr"
                If daliSadjelamKune Then
                    myvariable = "SELECT IDArtikal, DostavniceDobavljacaArtikli.Sifra, DostavniceDobavljacaArtikli.Naziv, DostavniceDobavljacaArtikli.Kolicina, round((Kupovna/7.5345),2), RabatPosto, round((Rabat/7.5345),2), round((ProdCijena/7.5345),2), rbr, round((DostavniceDobavljacaArtikli.NabCijena/7.5345),2), DostavniceDobavljacaArtikli.Mjera, DostavniceDobavljacaArtikli.Grupa, DostavniceDobavljacaArtikli.tbp, TBPNabava, round((PorezNabava/7.5345),2), PorezStopaNabava, DodatniTekst, round((Ovisni/7.5345),2), CASE WHEN DostavniceDobavljacaArtikli.IDSkladiste IS NULL THEN Artikli.IDSkladiste ELSE DostavniceDobavljacaArtikli.IDSkladiste END, SkontoPosto, round((Skonto/7.5345),2), round((DostavniceDobavljacaArtikli.MaloprodajnaCijena/7.5345),2), Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Dodatno7, Dodatno8 FROM DostavniceDobavljacaArtikli LEFT OUTER JOIN Artikli ON IDArtikal = Artikli.ID LEFT OUTER JOIN DostavniceDobavljacaArtikliDodatno ON DostavniceDobavljacaArtikli.ID = DostavniceDobavljacaArtikliDodatno.ID WHERE IDDostavnica = @ID ORDER BY rbr"
                End If
                MyCommand.CommandText = myvariable
                myReader = MyCommand.ExecuteReader(CommandBehavior.CloseConnection)
                Dim i As Integer
                Dim rbr As Integer = 1
                Dim NovaStavka As DataRow = Nothing
                With myReader
                    While .Read


                        NovaStavka = m_TablaArtikli.NewRow
                        ' Copies by position, so the SELECT list and the table schema must stay
                        ' aligned.
                        For i = 0 To .FieldCount - 1
                            NovaStavka.Item(i) = .Item(i)
                        Next

                        ' Each derived value has its own Try: a null input makes CDec throw, and
                        ' the catch either leaves the column null or sets it to 0. Example:
                        ' Kupovna 10, quantity 3 and Rabat 1 give KupovnaUkupno 30, RabatUkupno 3
                        ' and IznosSkonto 27.
                        Try
                            NovaStavka.Item("KupovnaUkupno") = Math.Round(CDec(NovaStavka.Item("Kupovna")) * CDec(NovaStavka.Item("kolicina")), 2)
                        Catch ex As Exception
                        End Try
                        Try
                            NovaStavka.Item("Iznos") = Math.Round(CDec(NovaStavka.Item("nabCijena")) * CDec(NovaStavka.Item("kolicina")), 2)
                        Catch ex As Exception
                            NovaStavka.Item("Iznos") = 0
                        End Try

                        ' A null purchase tax becomes 0 so that UkupnoNabava = Iznos + PorezNabava
                        ' can be computed. Example: Iznos 7.50 and tax 1.88 give 9.38.
                        If NovaStavka.Item("PorezNabava").Equals(DBNull.Value) Then
                            NovaStavka.Item("PorezNabava") = 0
                        End If
                        Try
                            NovaStavka.Item("UkupnoNabava") = Math.Round(CDec(NovaStavka.Item("Iznos")) + CDec(NovaStavka.Item("PorezNabava")), 2)
                        Catch ex As Exception
                        End Try

                        Try
                            NovaStavka.Item("Ukupno") = Math.Round(CDec(NovaStavka.Item("Cijena")) * CDec(NovaStavka.Item("kolicina")), 2)
                        Catch ex As Exception
                            NovaStavka.Item("Ukupno") = 0
                        End Try

                        Try
                            NovaStavka.Item("RabatUkupno") = Math.Round(CDec(NovaStavka.Item("Rabat")) * CDec(NovaStavka.Item("kolicina")), 2)
                        Catch ex As Exception
                            NovaStavka.Item("RabatUkupno") = 0
                        End Try

                        Try
                            NovaStavka.Item("IznosSkonto") = Math.Round(CDec(NovaStavka.Item("KupovnaUkupno")) - CDec(NovaStavka.Item("RabatUkupno")), 2)
                        Catch ex As Exception
                            NovaStavka.Item("IznosSkonto") = 0
                        End Try

                        ' Renumbers from 1 in saved order, replacing the stored rbr.
                        NovaStavka.Item("rbr") = rbr
                        rbr += 1
                        m_TablaArtikli.Rows.Add(NovaStavka)

                    End While
                End With
                myReader.Close()
                myReader = Nothing

            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                mjenjam = False
                m_TablaArtikli_RowChanged(Nothing, New System.Data.DataRowChangeEventArgs(Nothing, DataRowAction.Add))
            End Try
        End Using

    End Function
    ''' <summary>
    ''' Loads a stored note for editing. It sets Uredi = 1 and the note ID, and reads the header
    ''' into backing fields, so the Datum setter does not renumber and no change events fire. Lines
    ''' are copied by position with the same derived sums as the copy loader, then attachment IDs
    ''' and names are loaded. No conversion is applied; values appear as stored.
    ''' </summary>
    Public Function UcitajFakturu(ByVal ID_Fakture As Integer) As Integer

        Uredi = 1
        _IDDostavniceDobavljaca = ID_Fakture
        Using VezaLokalna As New SQLiteConnection(bOpcijeLokalno.ConnectionString)

            Try

                mjenjam = True
                VezaLokalna.Open()
                Dim MyCommand As New SQLiteCommand("SELECT Datum, Broj, Partner, DobavljacBroj, Odgoda, Komentar FROM DostavniceDobavljaca WHERE ID = @ID", VezaLokalna)
                MyCommand.Parameters.AddWithValue("@ID", _IDDostavniceDobavljaca)


                Dim myReader As SQLiteDataReader = MyCommand.ExecuteReader(CommandBehavior.SingleRow)
                Dim NovaStavka As DataRow = Nothing
                Dim rbr As Integer = 1

                ' Without a header row the fields keep their defaults, and the line and attachment
                ' queries return nothing.
                If myReader.Read Then
                    With myReader
                        m_Datum = .GetDateTime(0)
                        m_Broj = .GetInt32(1)
                        m_PartnerID = .GetInt32(2)
                        If .IsDBNull(3) = False Then
                            m_BrojDobavljaca = .Item(3).ToString
                        Else
                            ' A null supplier number becomes Nothing here, while the copy loader
                            ' leaves the field as it was.
                            m_BrojDobavljaca = Nothing
                        End If

                        If .IsDBNull(4) = False Then
                            _Odgoda = CInt(.Item(4))
                        Else
                            _Odgoda = 0
                        End If

                        If .IsDBNull(5) = False Then
                            _Komentar = .GetString(5)
                        End If
                    End With
                End If

                myReader.Close()

                MyCommand.CommandText = "SELECT IDArtikal, DostavniceDobavljacaArtikli.Sifra, DostavniceDobavljacaArtikli.Naziv, DostavniceDobavljacaArtikli.Kolicina, Kupovna, RabatPosto, Rabat, ProdCijena, rbr, DostavniceDobavljacaArtikli.NabCijena, DostavniceDobavljacaArtikli.Mjera, DostavniceDobavljacaArtikli.Grupa, DostavniceDobavljacaArtikli.tbp, TBPNabava, PorezNabava, PorezStopaNabava, DodatniTekst, Ovisni, CASE WHEN DostavniceDobavljacaArtikli.IDSkladiste IS NULL THEN Artikli.IDSkladiste ELSE DostavniceDobavljacaArtikli.IDSkladiste END, SkontoPosto, Skonto, DostavniceDobavljacaArtikli.MaloprodajnaCijena, Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Dodatno7, Dodatno8 FROM DostavniceDobavljacaArtikli LEFT OUTER JOIN Artikli ON IDArtikal = Artikli.ID LEFT OUTER JOIN DostavniceDobavljacaArtikliDodatno ON DostavniceDobavljacaArtikli.ID = DostavniceDobavljacaArtikliDodatno.ID WHERE IDDostavnica = @ID ORDER BY rbr"
                ' This reader is opened without CloseConnection because the attachment query still
                ' needs the connection.
                myReader = MyCommand.ExecuteReader()
                Dim i As Integer
                With myReader
                    While .Read
                        NovaStavka = m_TablaArtikli.NewRow
                        For i = 0 To .FieldCount - 1
                            NovaStavka.Item(i) = .Item(i)
                        Next

                        Try
                            NovaStavka.Item("KupovnaUkupno") = Math.Round(CDec(NovaStavka.Item("Kupovna")) * CDec(NovaStavka.Item("kolicina")), 2)
                        Catch ex As Exception
                        End Try
                        Try
                            NovaStavka.Item("Iznos") = Math.Round(CDec(NovaStavka.Item("nabCijena")) * CDec(NovaStavka.Item("kolicina")), 2)
                        Catch ex As Exception
                            NovaStavka.Item("Iznos") = 0
                        End Try

                        If NovaStavka.Item("PorezNabava").Equals(DBNull.Value) Then
                            NovaStavka.Item("PorezNabava") = 0
                        End If
                        Try
                            NovaStavka.Item("UkupnoNabava") = Math.Round(CDec(NovaStavka.Item("Iznos")) + CDec(NovaStavka.Item("PorezNabava")), 2)
                        Catch ex As Exception
                        End Try

                        Try
                            NovaStavka.Item("Ukupno") = Math.Round(CDec(NovaStavka.Item("Cijena")) * CDec(NovaStavka.Item("kolicina")), 2)
                        Catch ex As Exception
                            NovaStavka.Item("Ukupno") = 0
                        End Try

                        Try
                            NovaStavka.Item("RabatUkupno") = Math.Round(CDec(NovaStavka.Item("Rabat")) * CDec(NovaStavka.Item("kolicina")), 2)
                        Catch ex As Exception
                            NovaStavka.Item("RabatUkupno") = 0
                        End Try

                        Try
                            NovaStavka.Item("IznosSkonto") = Math.Round(CDec(NovaStavka.Item("KupovnaUkupno")) - CDec(NovaStavka.Item("RabatUkupno")), 2)
                        Catch ex As Exception
                            NovaStavka.Item("IznosSkonto") = 0
                        End Try

                        NovaStavka.Item("rbr") = rbr
                        rbr += 1
                        m_TablaArtikli.Rows.Add(NovaStavka)
                    End While
                End With

                myReader.Close()
                myReader = Nothing

                ' Only ID and FileName are loaded. FilePath stays null, which marks these rows as
                ' already stored when SpremiFakturu runs.
                MyCommand.CommandText = "SELECT ID, [FileName] FROM DostavnicaDobavljacaPrivitci WHERE IDDostavnica = " & _IDDostavniceDobavljaca.ToString
                myReader = MyCommand.ExecuteReader(CommandBehavior.CloseConnection)
                With myReader
                    While .Read()
                        NovaStavka = _TablicaDatoteke.NewRow
                        NovaStavka.Item(0) = .Item(0)
                        NovaStavka.Item(1) = .Item(1)


                        _TablicaDatoteke.Rows.Add(NovaStavka)
                    End While
                End With

                myReader.Close()
                myReader = Nothing


            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                mjenjam = False
                m_TablaArtikli_RowChanged(Nothing, New System.Data.DataRowChangeEventArgs(Nothing, DataRowAction.Add))
            End Try
        End Using

    End Function


    ''' <summary>
    ''' Recomputes the header totals from all rows: Ukupno from Ukupno, NabUkupno from Iznos, Porez
    ''' from PorezNabava, the purchase and discount sums, then Sveukupno and Ovisni. Compute over an
    ''' empty table, or over a column that is all null, returns DBNull, which CDec rejects, so each
    ''' catch falls back to zero.
    ''' </summary>
    Private Sub m_TablaArtikli_RowChanged(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)
        If mjenjam = True Then Exit Sub
        Try
            Ukupno = CDec(m_TablaArtikli.Compute("SUM(Ukupno)", "Ukupno IS NOT NULL"))
        Catch ex As Exception
            Ukupno = Decimal.Zero
        End Try
        Try
            NabUkupno = CDec(m_TablaArtikli.Compute("SUM(Iznos)", "Iznos IS NOT NULL"))
        Catch ex As Exception
            NabUkupno = Decimal.Zero
        End Try
        Try
            Porez = CDec(m_TablaArtikli.Compute("SUM(PorezNabava)", "PorezNabava IS NOT NULL"))
        Catch ex As Exception
            Porez = Decimal.Zero
        End Try
        Try
            _Kupovna = CDec(m_TablaArtikli.Compute("SUM(KupovnaUkupno)", "KupovnaUkupno IS NOT NULL"))
        Catch ex As Exception
            _Kupovna = 0
        End Try
        Try
            _Rabat = CDec(m_TablaArtikli.Compute("SUM(RabatUkupno)", "RabatUkupno IS NOT NULL"))
        Catch ex As Exception
            _Rabat = 0
        End Try
        Try
            ' Must come after Porez and NabUkupno, because the setter ignores 0 and stores their
            ' sum.
            Sveukupno = 0
        Catch ex As Exception
        End Try
        Try
            ' In manual Ovisni mode, a sum that differs from the current total is redistributed
            ' equally by PostelajOvisne, replacing the per-row values.
            Ovisni = CDec(m_TablaArtikli.Compute("SUM(Ovisni)", "Ovisni IS NOT NULL"))
        Catch ex As Exception
            Ovisni = Decimal.Zero
        End Try


        ' The last row's unit and group become column defaults, so the next row added starts with
        ' them.
        Try
            If m_TablaArtikli.Rows.Count > 0 Then
                With m_TablaArtikli.Rows(m_TablaArtikli.Rows.Count - 1)
                    If .Item("Mjera").Equals(DBNull.Value) = False Then
                        m_TablaArtikli.Columns("Mjera").DefaultValue = .Item("Mjera")
                    End If
                    If .Item("Grupa").Equals(DBNull.Value) = False Then
                        m_TablaArtikli.Columns("Grupa").DefaultValue = .Item("Grupa")
                    End If
                End With
            End If
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' The number-plus-year key this note reserved in the shared list. It stays Nothing for an
    ''' edited note, which reserves none.
    ''' </summary>
    Public Property MojID As String
        Get
            Return _MojID
        End Get
        Set(value As String)
            _MojID = value
        End Set
    End Property
    Private _MojID As String
    ''' <summary>
    ''' Edit constructor: builds the tables, loads the note, then takes the loaded date as the
    ''' baseline so the Datum setter reacts only to later changes.
    ''' </summary>
    Public Sub New(ByVal ID As Integer)
        Inicijaliziraj()
        UcitajFakturu(ID)
        _StariDatum = m_Datum
        _StariPartner = m_PartnerID
        _StariIznos = m_NabUkupno
    End Sub
    ''' <summary>
    ''' Copy constructor. The date is set to now and numbered before loading, because
    ''' UcitajFakturuLIKE compares the source date with m_Datum to decide on conversion.
    ''' </summary>
    Public Sub New(ByVal ID As Integer, ByVal kao As Boolean)
        m_Datum = Now
        _StariDatum = m_Datum
        NoviBroj()

        Inicijaliziraj()
        UcitajFakturuLIKE(ID)
        _StariPartner = m_PartnerID
        _StariIznos = m_NabUkupno

        ' Reserves a key that no other open note holds: while the number-plus-year key is taken,
        ' the number steps up, also skipping numbers BrojPostoji finds stored. Example: 42 taken
        ' in the list and 43 stored gives 44.
        _MojID = m_Broj.ToString & m_Datum.Year.ToString
        While kGlavna.IntegeriDostavniceDobavljaca.Contains(_MojID)
            Broj = Broj + 1
            While BrojPostoji()
                Broj = Broj + 1
            End While
            _MojID = m_Broj.ToString & m_Datum.Year.ToString
        End While
        kGlavna.IntegeriDostavniceDobavljaca.Add(_MojID)
        Uredi = 0
    End Sub
    ''' <summary>
    ''' New empty note: numbered from the database, then a key reserved the same way as in the copy
    ''' constructor, and then the empty tables built.
    ''' </summary>
    Public Sub New()
        m_Datum = Now
        _StariDatum = m_Datum
        NoviBroj()

        _MojID = m_Broj.ToString & m_Datum.Year.ToString
        While kGlavna.IntegeriDostavniceDobavljaca.Contains(_MojID)
            Broj = Broj + 1
            While BrojPostoji()
                Broj = Broj + 1
            End While
            _MojID = m_Broj.ToString & m_Datum.Year.ToString
        End While
        kGlavna.IntegeriDostavniceDobavljaca.Add(_MojID)

        Inicijaliziraj()
    End Sub

    ''' <summary>
    ''' Set after the first Dispose so that the table is disposed and the key released only once.
    ''' </summary>
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)

        ' Disposes the item table and removes the reserved key from the shared list, so another
        ' new note can take that number.
        If Not Me.disposedValue Then
            m_TablaArtikli.Dispose()
            If kGlavna.IntegeriDostavniceDobavljaca.Contains(_MojID) Then kGlavna.IntegeriDostavniceDobavljaca.Remove(_MojID)
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' Raises PropertyChanged synchronously; only the setters that call it notify listeners.
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
