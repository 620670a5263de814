' Holds the data behind a service work-order entry screen, either a new order opened from a
' service intake (ServisPrimke) or an existing order loaded for editing, and writes it back to the
' local SQLite database. The two constructors pick the mode: the first fills customer, contact and
' article data from the intake and asks the database for the next number of the year, and the
' second loads the header, articles and consumption lines of the stored order. Bound controls
' follow changes through PropertyChanged. The article and consumption DataTables are built once in
' InicijalizirajTablice and edited in place. SpremiNalog writes everything in one transaction, and
' provjeriBroj can be called before it to check that the number is still free within the order's
' year.
Imports System.ComponentModel
Imports System.Windows.Forms
Public Class UnosServisRadniNalog
    Implements INotifyPropertyChanged, IDisposable

    ''' <summary>
    ''' Stays -1 until the caller assigns an operator. It is written as-is into IDOperater on save.
    ''' </summary>
    Private _IDOperater As Integer = -1
    ''' <summary>
    ''' Ako je broj veci od 0 onda je uredjivanje naloga
    ''' </summary>
    Private _IDNalog As Integer = -1
    ''' <summary>
    ''' Sequence number within the calendar year of Datum, not globally unique; provjeriBroj checks
    ''' it against other orders of the same year.
    ''' </summary>
    Private _Broj As Integer
    ''' <summary>
    ''' Date last seen by the Datum setter. The setter compares calendar days against it to decide
    ''' whether a new order needs a fresh number.
    ''' </summary>
    Private _StariDatum As Date
    Private _Datum As Date
    Private _Komentar As String
    ''' <summary>
    ''' Naziv,OpisKvara, (6 slobodnih polja dodatno), kolicina, IDGrupa
    ''' </summary>
    Private _TablicaArtikli As DataTable

    ''' <summary>
    ''' ID roba ID usluga
    ''' Sifra
    ''' Naziv
    ''' Kolicina
    ''' Cijena
    ''' NabCijena
    ''' Artikal 0 -usluga 1 roba
    ''' </summary>
    Private _TablicaUtrosak As DataTable

    Private _PrimkaString As String
    ''' <summary>
    ''' Multi-line customer text: name, address, place, phones and e-mail, with the SQL placeholder
    ''' already replaced by vbNewLine.
    ''' </summary>
    Private _KupacString As String
    Private _KontatString As String
    ''' <summary>
    ''' Only the new-entry constructor sets this. The INSERT uses it, and the UPDATE in SpremiNalog
    ''' does not write it.
    ''' </summary>
    Private _IDPrimka As Integer
    ''' <summary>
    ''' Konstrukotor za novi unos
    ''' </summary>
    ''' <param name="m_id_primka">Treba proslijediti ID primke</param>
    Sub New(ByVal m_id_primka As Integer)
        ' The ID must be set before PopuniPrimku, because its queries filter on @IDPrimka.
        _IDPrimka = m_id_primka
        ' The tables must exist before PopuniPrimku adds rows to _TablicaArtikli.
        InicijalizirajTablice()
        ' _Datum must be set before NoviBroj, which takes the year for MAX(Broj) from it.
        _Datum = Now
        ' Aligning the old date with the current one means the first Datum assignment renumbers
        ' only if it lands on a different day.
        _StariDatum = _Datum
        NoviBroj()
        ' Fields are assigned directly here and raise no PropertyChanged, which is harmless since
        ' nothing can be bound yet during construction.
        PopuniPrimku()
    End Sub
    ''' <summary>
    ''' Konstruktor za uredjivanje
    ''' </summary>
    ''' <param name="M_UREDI_ID">ID naloga</param>
    ''' <param name="m_uredjujem">Bitno samo da bi se razlikovao konstruktor ovo nema nikakvu vrijednost</param>
    Sub New(ByVal M_UREDI_ID As Integer, ByVal m_uredjujem As Boolean)
        ' _IDNalog must be set first: PopuniUredi filters on it, and from then on the Datum setter
        ' never renumbers because _IDNalog is no longer -1.
        _IDNalog = M_UREDI_ID
        InicijalizirajTablice()
        PopuniUredi()
    End Sub
    ''' <summary>
    ''' ID Korisnika/zaposlenika
    ''' </summary>
    Public Property IDOperater As Integer
        Get
            Return _IDOperater
        End Get
        Set(value As Integer)
            _IDOperater = value
            NotifyPropertyChanged("IDOperater")
        End Set
    End Property
    ''' <summary>
    ''' Ako je -1 onda se radi o novom unosu
    ''' Ako je veći od 0 onda se radi o uređivanju nalog 
    ''' </summary>
    Public Property IDNalog As Integer
        Get
            Return _IDNalog
        End Get
        Set(value As Integer)
            _IDNalog = value
            NotifyPropertyChanged("IDNalog")
        End Set
    End Property
    Public Property Broj As Integer
        Get
            Return _Broj
        End Get
        Set(value As Integer)
            _Broj = value
            NotifyPropertyChanged("Broj")
        End Set
    End Property
    Public Property Datum As Date
        Get
            Return _Datum
        End Get
        Set(value As Date)
            _Datum = value
            ' A new number is fetched only for a new order whose calendar day changed. Moving the
            ' date within the same day keeps Broj, while moving it to another year restarts at
            ' MAX(Broj)+1 for that year, or 1 if the year has no orders. An edited order keeps its
            ' number whatever the date.
            If _StariDatum.Date <> _Datum.Date And _IDNalog = -1 Then
                NoviBroj()
                NotifyPropertyChanged("Datum")
            End If
            ' The date is remembered even when no renumbering happened, so the next change is
            ' compared against the latest value.
            _StariDatum = _Datum
            NotifyPropertyChanged("Datum")
        End Set
    End Property
    Public Property Komentar As String
        Get
            Return _Komentar
        End Get
        Set(value As String)
            _Komentar = value
            NotifyPropertyChanged("Komentar")
        End Set
    End Property
    ''' <summary>
    ''' TablicaArtikli Naziv,OpisKvara, (6 slobodnih polja dodatno), kolicina, IDGrupa
    ''' </summary>
    Public Property TablicaArtikli As DataTable
        Get
            Return _TablicaArtikli
        End Get
        Set(value As DataTable)
            _TablicaArtikli = value
            NotifyPropertyChanged("TablicaArtikli")
        End Set
    End Property
    Public Property TablicaUtrosak As DataTable
        Get
            Return _TablicaUtrosak
        End Get
        Set(value As DataTable)
            _TablicaUtrosak = value
            NotifyPropertyChanged("TablicaUtrosak")
        End Set
    End Property
    ''' <summary>
    ''' Broj primke + godina
    ''' </summary>
    Public Property PrimkaString As String
        Get
            Return _PrimkaString
        End Get
        Set(value As String)
            _PrimkaString = value
            NotifyPropertyChanged("PrimkaString")
        End Set
    End Property
    Public Property KupacString As String
        Get
            Return _KupacString
        End Get
        Set(value As String)
            _KupacString = value
            NotifyPropertyChanged("KupacString")
        End Set
    End Property
    Public Property KontatString As String
        Get
            Return _KontatString
        End Get
        Set(value As String)
            _KontatString = value
            NotifyPropertyChanged("KontatString")
        End Set
    End Property
    Public Property IDPrimka As Integer
        Get
            Return _IDPrimka
        End Get
        Set(value As Integer)
            _IDPrimka = value
            NotifyPropertyChanged("IDPrimka")
        End Set
    End Property
    ''' <summary>
    ''' Iznos utroska na nalogu
    ''' </summary>
    Private _IznosUtrosak As Decimal = 0
    ''' <summary>
    ''' Iznos utroska na nalogu
    ''' </summary>
    ''' <value>Ili roba ili usluge prema _IznosUtrosak</value>
    Public Property IznosUtrosak As Decimal
        Get
            Return _IznosUtrosak
        End Get
        Set(value As Decimal)
            _IznosUtrosak = value
            NotifyPropertyChanged("IznosUtrosak")
        End Set
    End Property

    ''' <summary>
    ''' Handler for both RowChanged and RowDeleted of _TablicaUtrosak. It recomputes the total of
    ''' all lines instead of adjusting it incrementally, so adding, editing or deleting a row always
    ''' leaves IznosUtrosak consistent with the table.
    ''' </summary>
    Private Sub TablicaUtrosak_RowChanged(sender As Object, e As DataRowChangeEventArgs)
        Try
            IznosUtrosak = CType(_TablicaUtrosak.Compute("SUM(Ukupno)", "Ukupno IS NOT NULL"), Decimal)
        Catch ex As Exception
            ' When no row qualifies, Compute returns DBNull, which CType cannot turn into Decimal.
            ' The resulting exception lands here and makes the total 0.
            IznosUtrosak = 0
        End Try
    End Sub
    Private _Status As Integer
    ''' <summary>
    ''' 0 - Na čekanju
    ''' 1 - Ukaranju
    ''' 2 - Gotov
    ''' </summary>
    Public Property Status As Integer
        Get
            Return _Status
        End Get
        Set(value As Integer)
            _Status = value
            ' The value passed is ignored. The assignment only makes StatusString raise its own
            ' change notification so bound controls re-read the text for the new status.
            StatusString = String.Empty
            NotifyPropertyChanged("Status")
        End Set
    End Property
    Public Property StatusString As String
        Get
            ' The text is always derived from _Status and never stored, so it cannot drift from
            ' the number.
            Return DajStatusString()
        End Get
        Set(value As String)
            ' The setter only notifies. Writing any value just refreshes bindings.
            NotifyPropertyChanged("StatusString")
        End Set
    End Property
    Private _Prioritet As Integer
    ''' <summary>
    ''' 0 - Normalan
    ''' 1 - Visoki
    ''' 2 - Hitno
    ''' </summary>
    Public Property Prioritet As Integer
        Get
            Return _Prioritet
        End Get
        Set(value As Integer)
            _Prioritet = value
            ' Same trick as in Status: this triggers the PrioritetString notification so the
            ' displayed text follows the number.
            PrioritetString = String.Empty
            NotifyPropertyChanged("Prioritet")
        End Set
    End Property
    Public Property PrioritetString As String
        Get
            Return DajPrioritetString()
        End Get
        Set(value As String)
            NotifyPropertyChanged("PrioritetString")
        End Set
    End Property
    Private Function DajStatusString() As String
        Dim ret As String = String.Empty
        ' Only 0, 1 and 2 have text. Any other status yields an empty string.
        Select Case _Status
            Case 0
                ret = "Na čekanju"
            Case 1
                ret = "U radu"
            Case 2
                ret = "Gotov"
        End Select
        Return ret
    End Function
    Private Function DajPrioritetString() As String
        Dim ret As String = String.Empty
        ' Values outside 0–2 give an empty string, the same as in DajStatusString.
        Select Case _Prioritet
            Case 0
                ret = "Normalan"
            Case 1
                ret = "Visok"
            Case 2
                ret = "Hitno"
        End Select
        Return ret
    End Function


    Private Function InicijalizirajTablice() As Byte
        ' The column order matters: PopuniPrimku and PopuniUredi copy reader fields into rows by
        ' position. The first twelve columns (IDArtikalPrimka through IDGrupa) must match the
        ' twelve selected fields one for one.
        _TablicaArtikli = New DataTable("Artikli")
        With _TablicaArtikli
            With .Columns
                .Add("IDArtikalPrimka", GetType(Integer))
                .Add("Naziv", GetType(String))
                .Add("OpisKvara", GetType(String))
                .Add("Komentar", GetType(String))
                ' Creates Dodatno1 to Dodatno6, the names SpremiNalog builds again with the same
                ' 1-to-6 loop.
                For i As Integer = 1 To 6
                    .Add("Dodatno" & i.ToString, GetType(String))
                Next
                .Add("Kolicina", GetType(Decimal))
                .Add("IDGrupa", GetType(Integer))
                .Add("GrupaString", GetType(String))
                'Za sortiranje
                .Add("Rbr", GetType(Integer))
                ' Rows added without an explicit Rbr get 1, 2, 3 and so on. Rows copied from the
                ' database carry their own value, which overrides the counter.
                .Item("Rbr").AutoIncrement = True
                .Item("Rbr").AutoIncrementSeed = 1
            End With
        End With
        ' Here too the column order is tied to the third query in PopuniUredi: ID, Sifra, Naziv,
        ' Kolicina, Cijena, NabCijena, Artikal, Brisi and Rbr are filled by position. Ukupno stays
        ' last because it is computed and never written.
        _TablicaUtrosak = New DataTable("Roba")
        With _TablicaUtrosak
            With .Columns
                'Zajednicka sifra usluga ili artikl, iz koje je jasno o cemu se radi
                .Add("ID", GetType(Integer))
                .Add("Sifra", GetType(String))
                .Add("Naziv", GetType(String))
                .Add("Kolicina", GetType(Decimal))
                .Add("Cijena", GetType(Decimal))
                .Add("NabCijena", GetType(Decimal))
                .Add("Artikal", GetType(Integer))
                .Add("Brisi", GetType(String))
                ' Because nulls are not allowed, every new row gets the fixed text "Briši"
                ' automatically, and PopuniUredi supplies the same literal in its query.
                .Item("Brisi").AllowDBNull = False
                .Item("Brisi").DefaultValue = "Briši"
                .Add("Rbr", GetType(Integer))
                ' Rbr carries the line order: SpremiNalog saves it for services and goods, and
                ' PopuniUredi sorts the combined list by it.
                .Item("Rbr").AutoIncrement = True
                .Item("Rbr").AutoIncrementSeed = 1
                'cijena * kolicina
                .Add("Ukupno", GetType(Decimal), "Cijena * Kolicina")
            End With
            'Ako se arikl obrise ozuuriraj iznos
            AddHandler _TablicaUtrosak.RowChanged, AddressOf TablicaUtrosak_RowChanged
            ' Deletions go to the same handler, so removing a line also lowers IznosUtrosak.
            AddHandler _TablicaUtrosak.RowDeleted, AddressOf TablicaUtrosak_RowChanged
        End With
    End Function

    Private Function NoviBroj() As Byte
        ' Each database method opens its own short-lived connection from
        ' bOpcijeLokalno.ConnectionString, and Using closes it even when an error is shown.
        Using veza As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                veza.Open()
                ' The numbering is per year: if the year of @Datum already has numbers up to 7,
                ' the result is 8, and an empty year gives ifnull(NULL,0)+1 = 1.
                Dim Naredba As New SQLite.SQLiteCommand("Select ifnull(MAX(Broj),0)+1 FROM ServisRadniNalog WHERE strftime('%Y',Datum) = strftime('%Y',@Datum)", veza)
                Naredba.Parameters.AddWithValue("@Datum", _Datum)
                Dim o As Object = Naredba.ExecuteScalar
                ' Goes through the property, so bound controls see the new number.
                Broj = CType(o, Integer)

            Catch ex As Exception
                ' On error the user sees a message and Broj keeps its previous value.
                MsgBox(ex.Message, MsgBoxStyle.Critical, "Greška - novi broj naloga")
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Provjerava da li je trenutni broj zauzet ili ne
    ''' </summary>
    ''' <returns>True - broj nije zauzet</returns>
    Public Function provjeriBroj() As Boolean
        Using veza As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                veza.Open()
                ' The count covers orders of the same year with the same number, so the same Broj
                ' in different years is allowed.
                Dim Komanda As String = "Select count(*) FROM ServisRadniNalog WHERE strftime('%Y',Datum) = strftime('%Y',@Datum) AND Broj = @Broj"
                ' When editing, the order's own row is excluded; otherwise it would always count
                ' itself and the number would look taken.
                If _IDNalog > -1 Then
                    'Ovo je u slucaju uredivanja
                    Komanda &= " AND ID <> @IDNalog"
                End If
                Dim Naredba As New SQLite.SQLiteCommand(Komanda, veza)
                Naredba.Parameters.AddWithValue("@Datum", _Datum)
                Naredba.Parameters.AddWithValue("@Broj", _Broj)
                If _IDNalog > -1 Then
                    Naredba.Parameters.AddWithValue("@IDNalog", _IDNalog)
                End If
                ' True only when no other order matches. If an exception occurs, the message is
                ' shown and the function ends without Return, so VB gives the default False.
                Return CType(Naredba.ExecuteScalar, Integer) = 0
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical, "Greška - novi broj primke")
            End Try
        End Using
    End Function
    Private Function PopuniPrimku() As Byte
        Using veza As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                veza.Open()
                ' Two statements in one command: the first returns one header row of intake
                ' number/year plus formatted customer and contact text, and the second returns the
                ' intake's articles ordered by Rbr. The literal VBNEWLINE in the SQL acts as a
                ' line-break marker that is replaced in code. The LEFT joins keep the row when the
                ' partner or contact is missing, but concatenating a NULL name makes the whole
                ' text empty.
                Dim Naredba As New SQLite.SQLiteCommand("SELECT T2.Broj ||'/' || strftime('%Y',T2.Datum) AS PrimkaString, " &
                                        "T3.Naziv || 'VBNEWLINE' || IFNULL(T3.Adresa || '  ' ,'') || IFNULL(T3.Mjesto || '  ' ,'')  || 'VBNEWLINETel : ' || IFNULL(T3.Tel ,'') || IFNULL('   ' || T3.Tel1 ,'') || 'VBNEWLINEE-mail : ' || IFNULL('   ' || T3.mail ,'') AS PartnerString, " &
                                        "IDOperater, " &
                                        "T4.Ime || 'VBNEWLINETel : ' ||  IFNULL(T4.Telefoni ,'') || 'VBNEWLINEE-mail : ' || IFNULL(T4.Email ,'') AS KontaktString, T2.IDPartner, T2.IDKontakt, T2.Komentar " &
                                        "FROM ServisPrimke T2 " &
                                        "LEFT OUTER JOIN Partneri T3 ON T2.IDPartner = T3.ID " &
                                        "LEFT OUTER JOIN PartneriKontakti T4 ON T2.IDKontakt = T4.ID " &
                                        "WHERE T2.ID = @IDPrimka;" & vbNewLine &
                                        "SELECT ID, Naziv, OpisKvara, Komentar, Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Kolicina, IDGrupa " &
                                        "FROM ServisPrimkeArtikli WHERE IDPrimka =@IDPrimka ORDER BY Rbr", veza)
                Naredba.Parameters.AddWithValue("@IDPrimka", _IDPrimka)
                ' CloseConnection makes closing the reader also close the connection, in addition
                ' to the Using block.
                Dim citac As SQLite.SQLiteDataReader = Naredba.ExecuteReader(CommandBehavior.CloseConnection)
                ' If the intake does not exist, the text fields stay Nothing and the loop below
                ' finds no articles.
                If citac.Read Then
                    _PrimkaString = citac.Item("PrimkaString").ToString
                    ' Turns the marker into real line breaks for display in multi-line controls.
                    _KupacString = citac.Item("PartnerString").ToString.Replace("VBNEWLINE", vbNewLine)
                    _KontatString = citac.Item("KontaktString").ToString.Replace("VBNEWLINE", vbNewLine)
                    _Komentar = citac.Item("Komentar").ToString
                End If
                ' Moves to the second result set, the article list.
                citac.NextResult()
                Dim red As DataRow
                Do While citac.Read
                    red = _TablicaArtikli.NewRow
                    ' Positional copy: field i goes to table column i, which relies on the column
                    ' order set in InicijalizirajTablice. Rbr and GrupaString are not part of this
                    ' copy.
                    For i As Integer = 0 To citac.FieldCount - 1
                        red(i) = citac(i)
                    Next
                    ' GrupaString is not in the query. It is filled from bServis.DajGrupaString
                    ' using the just-copied IDGrupa.
                    red("GrupaString") = bServis.DajGrupaString(CType(red("IDGrupa"), Integer))
                    _TablicaArtikli.Rows.Add(red)
                Loop
                citac.Close()
                citac = Nothing
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical, "Greška - popunjavanje primke")
            End Try
        End Using
    End Function
    Private Function PopuniUredi() As Byte
        Using veza As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                veza.Open()
                ' Three statements: the order header with intake, customer and contact text; the
                ' order's articles joined to the intake articles; and the consumption lines, where
                ' services (Artikal 0, no purchase price) and goods (Artikal 1) are merged with
                ' UNION and sorted by Rbr. The stored line price wins over the catalogue price
                ' through ifnull.
                Dim komanda As String = "SELECT T1.Broj,
                   T1.Datum,
                   T1.Prioritet,
                   T1.Status,
                   T2.Broj || '/' || strftime('%Y', T2.Datum) AS PrimkaString,
                   T3.Naziv || 'VBNEWLINE' || IFNULL(T3.Adresa || '  ', '') || IFNULL(T3.Mjesto || '  ', '') || 'VBNEWLINETel : ' || IFNULL(T3.Tel, '') || IFNULL('   ' || T3.Tel1, '') || 'VBNEWLINEE-mail : ' || IFNULL('   ' || T3.mail, '') AS PartnerString,
                   T1.IDOperater,
                   T4.Ime || 'VBNEWLINETel : ' || IFNULL(T4.Telefoni, '') || 'VBNEWLINEE-mail : ' || IFNULL(T4.Email, '') AS KontaktString,
                   T1.Komentar
                FROM ServisRadniNalog T1
                   INNER JOIN
                   ServisPrimke T2 ON T1.IDPrimka = T2.ID
                   LEFT OUTER JOIN
                   Partneri T3 ON T2.IDPartner = T3.ID
                   LEFT OUTER JOIN
                   PartneriKontakti T4 ON T2.IDKontakt = T4.ID 
                WHERE T1.ID=@IDNalog;
                SELECT ID,
                   Naziv,
                   OpisKvara,
                   T1.Komentar,
                   T1.Dodatno1,
                   T1.Dodatno2,
                   T1.Dodatno3,
                   T1.Dodatno4,
                   T1.Dodatno5,
                   T1.Dodatno6,
                   Kolicina,
                   IDGrupa
                FROM ServisRadniNalogArtikli T1
                   INNER JOIN
                   ServisPrimkeArtikli T2 ON T1.IDArtikal = T2.ID 
                WHERE T1.IDRadniNalog =@IDNalog
                ORDER BY Rbr;
                SELECT T1.IDUsluga,
                   Sifra,
                   Naziv,
                   T1.Kolicina,
                   ifnull(T1.Cijena,T2.Cijena) AS Cijena,
                   NULL AS NabCijena,
                   0,
                   'Briši',
                   Rbr
                FROM ServisRadniNalogUsluge T1
                   INNER JOIN
                   Usluge T2 ON T1.IDUsluga = T2.ID
                WHERE IDNalog=@IDNalog
                UNION 
                SELECT T1.IDArtikal,
                   Sifra,
                   Naziv,
                   T1.Kolicina,
                   ifnull(T1.Cijena,T2.Cijena) AS Cijena,
                   ifnull(T1.NabCijena,T2.NabCijena) AS NabCijena,
                   1,
                   'Briši',
                   Rbr
                FROM ServisRadniNalogRoba T1
                   INNER JOIN
                   Artikli T2 ON T1.IDArtikal = T2.ID 
                WHERE IDNalog=@IDNalog
                ORDER BY Rbr"
                Dim Naredba As New SQLite.SQLiteCommand(komanda, veza)
                Naredba.Parameters.AddWithValue("@IDNalog", _IDNalog)
                ' The reader also closes the connection when it is closed.
                Dim citac As SQLite.SQLiteDataReader = Naredba.ExecuteReader(CommandBehavior.CloseConnection)
                ' Fields are set directly, without notifications. If the order is not found, they
                ' keep their defaults.
                If citac.Read Then
                    _Broj = CType(citac.Item("Broj"), Integer)
                    _Datum = CType(citac.Item("Datum"), Date)
                    _Prioritet = CType(citac.Item("Prioritet"), Integer)
                    _Status = CType(citac.Item("Status"), Integer)
                    _IDOperater = CType(citac.Item("IDOperater"), Integer)
                    _PrimkaString = citac.Item("PrimkaString").ToString
                    _KupacString = citac.Item("PartnerString").ToString.Replace("VBNEWLINE", vbNewLine)
                    _KontatString = citac.Item("KontaktString").ToString.Replace("VBNEWLINE", vbNewLine)
                    _Komentar = citac.Item("Komentar").ToString
                End If
                ' The second result set holds the articles, copied exactly as in PopuniPrimku.
                citac.NextResult()
                Dim red As DataRow
                Do While citac.Read
                    red = _TablicaArtikli.NewRow
                    For i As Integer = 0 To citac.FieldCount - 1
                        red(i) = citac(i)
                    Next
                    red("GrupaString") = bServis.DajGrupaString(CType(red("IDGrupa"), Integer))
                    _TablicaArtikli.Rows.Add(red)
                Loop
                ' The third result set holds the consumption lines. Each added row fires
                ' RowChanged, so IznosUtrosak ends up as the total of the loaded lines.
                citac.NextResult()
                Do While citac.Read
                    red = _TablicaUtrosak.NewRow
                    ' The nine selected fields fill columns 0 to 8. The literal 'Briši' satisfies
                    ' the non-null Brisi column, and the stored Rbr replaces the auto-increment
                    ' value.
                    For i As Integer = 0 To citac.FieldCount - 1
                        red(i) = citac(i)
                    Next
                    _TablicaUtrosak.Rows.Add(red)
                Loop

                citac.Close()
                citac = Nothing
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical, "Greška - popunjavanje naloga")
            End Try
        End Using
    End Function

    ''' <summary>
    ''' All writes run in one transaction: header, articles, then services and goods. True means it
    ''' committed. Any exception, or a step that reports no success, rolls everything back, shows a
    ''' message and returns False.
    ''' </summary>
    Public Function SpremiNalog() As Boolean
        Using veza As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Dim transakcija As SQLite.SQLiteTransaction = Nothing
            ' Saved so that a failed first save can undo the new ID assigned after the INSERT and
            ' leave the object in new-entry mode.
            Dim IDPrijeSpremanja As Integer = _IDNalog
            Try
                veza.Open()
                ' Every command below must be attached to this transaction, or it would run
                ' outside the rollback.
                transakcija = veza.BeginTransaction
                ' The mode is taken once at the start, so setting _IDNalog after the INSERT does
                ' not switch the later steps into edit mode.
                Dim Uredjujem As Boolean = _IDNalog > -1
                Dim Error_String As String = " - unos naloga"
                Dim Komanda As String = String.Empty
                If Not Uredjujem Then
                    ' RADNI NALOG
                    Komanda = "INSERT INTO ServisRadniNalog(IDPrimka, Broj, Datum, IDOperater, Status, Prioritet, ZadnjaIzmjena, Komentar) " &
                            "VALUES (@IDPrimka, @Broj, @Datum, @IDOperater, @Status,@Prioritet, @ZadnjaIzmjena, @Komentar);SELECT last_insert_rowid()"
                Else 'Uredjuje
                    Komanda = "UPDATE ServisRadniNalog " &
                            "SET Broj=@Broj, Datum=@Datum, IDOperater=@IDOperater, ZadnjaIzmjena=@ZadnjaIzmjena, Status=@Status, Prioritet = @Prioritet, Komentar=@Komentar " &
                            "WHERE ID = @IDNalog"

                End If
                Dim Naredba As New SQLite.SQLiteCommand(Komanda, veza)
                Naredba.Transaction = transakcija
                ' One parameter set serves both statements: @IDPrimka is used only by the INSERT,
                ' and @IDNalog only by the UPDATE. ZadnjaIzmjena is always the current time.
                With Naredba.Parameters
                    .AddWithValue("@Broj", _Broj)
                    .AddWithValue("@Datum", _Datum)
                    .AddWithValue("@IDOperater", _IDOperater)
                    .AddWithValue("@Status", _Status)
                    .AddWithValue("@Prioritet", _Prioritet)
                    .AddWithValue("@ZadnjaIzmjena", Now)
                    .AddWithValue("@Komentar", _Komentar)
                    .AddWithValue("@IDPrimka", _IDPrimka)
                    .AddWithValue("@IDNalog", _IDNalog)
                End With
                Dim uspjeh As Boolean = False
                If Not Uredjujem Then
                    'Zapamti ID zaglavlja
                    Dim o As Object = Naredba.ExecuteScalar
                    '02.07.2020 dodano Provjera
                    If o Is Nothing OrElse o.Equals(DBNull.Value) Then
                        uspjeh = False
                    Else
                        ' From here on, the new order's ID is used as the foreign key for its
                        ' articles and lines.
                        _IDNalog = CType(o, Integer)
                        uspjeh = True
                    End If

                Else
                    ' An UPDATE that changes no rows, for example when the order was deleted
                    ' meanwhile, counts as a failure and leads to rollback.
                    uspjeh = Naredba.ExecuteNonQuery > 0
                End If

                If uspjeh And Uredjujem Then
                    'Brise staru roba i usluge
                    Error_String = " - uređivanje postojećih podataka"
                    ' Goods and services are not matched row by row. When editing, all old lines
                    ' are deleted and the current table contents are inserted again, so lines
                    ' removed in the table disappear from the database.
                    Komanda = "DELETE FROM ServisRadniNalogRoba WHERE IDNalog =@IDNalog"
                    Naredba.CommandText = Komanda
                    Naredba.ExecuteNonQuery()

                    Komanda = "DELETE FROM ServisRadniNalogUsluge WHERE IDNalog =@IDNalog"
                    Naredba.CommandText = Komanda
                    Naredba.ExecuteNonQuery()
                    uspjeh = True
                End If

                If uspjeh Then
                    ' A new order inserts one row per intake article with Status 0. When editing,
                    ' article rows are only updated, never added or deleted, so the set of
                    ' articles is fixed at creation.
                    If Not Uredjujem Then
                        'ServisRadniNalogArtikli
                        Komanda = "INSERT INTO ServisRadniNalogArtikli(IDRadniNalog, IDArtikal , Komentar,Status, Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6) " &
                                "VALUES (@IDNalog,@IDArtikal,@Komentar, 0, @Dodatno1, @Dodatno2, @Dodatno3, @Dodatno4, @Dodatno5, @Dodatno6)"
                    Else
                        Komanda = "UPDATE ServisRadniNalogArtikli SET Komentar=@Komentar,Dodatno1=@Dodatno1, Dodatno2=@Dodatno2, Dodatno3=@Dodatno3, Dodatno4=@Dodatno4, " &
                                "Dodatno5=@Dodatno5, Dodatno6=@Dodatno6 where IDRadniNalog = @IDNalog AND IDArtikal=@IDArtikal"
                    End If
                    Naredba.CommandText = Komanda
                    With Naredba.Parameters
                        .Clear()
                        .Add("@IDArtikal", DbType.Int32)
                        .Add("@Komentar", DbType.String)
                        .Add("@Dodatno1", DbType.String)
                        .Add("@Dodatno2", DbType.String)
                        .Add("@Dodatno3", DbType.String)
                        .Add("@Dodatno4", DbType.String)
                        .Add("@Dodatno5", DbType.String)
                        .Add("@Dodatno6", DbType.String)
                        ' Uses the property, which after an INSERT already returns the new ID.
                        .AddWithValue("@IDNalog", IDNalog)
                    End With
                    ' One execution per article, reusing the same prepared parameters with new
                    ' values.
                    For i As Integer = 0 To _TablicaArtikli.Rows.Count - 1
                        Naredba.Parameters("@IDArtikal").Value = _TablicaArtikli.Rows(i).Item("IDArtikalPrimka")
                        Naredba.Parameters("@Komentar").Value = _TablicaArtikli.Rows(i).Item("Komentar")
                        For j As Integer = 1 To 6
                            Naredba.Parameters("@Dodatno" & j.ToString).Value = _TablicaArtikli.Rows(i).Item("Dodatno" & j.ToString)
                        Next
                        Naredba.ExecuteNonQuery()
                    Next
                    'ServisRadniNalog Roba i usluge
                    If _TablicaUtrosak.Rows.Count > 0 Then
                        ' The parameters are recreated for the line inserts. @NabCijena exists for
                        ' both passes, but only the goods INSERT uses it.
                        With Naredba.Parameters
                            .Clear()
                            .Add("@IDRedak", DbType.Int32)
                            .Add("@Kolicina", DbType.Decimal)
                            .Add("@Cijena", DbType.Decimal)
                            .Add("@NabCijena", DbType.Decimal)
                            .Add("@Rbr", DbType.Int32)
                            .AddWithValue("@IDNalog", _IDNalog)
                        End With
                        'Prvo usluge
                        Dim RedoviRoba() As DataRow = _TablicaUtrosak.Select("Artikal = 0")
                        ' Rows with Artikal = 0 are services; the variable name is reused for both
                        ' passes. DataTable.Select returns only current rows, so lines deleted in
                        ' the table are not saved.
                        If RedoviRoba.Length > 0 Then
                            ' Services store no purchase price. When reloading, PopuniUredi
                            ' selects NULL for it.
                            Komanda = "INSERT INTO ServisRadniNalogUsluge(IDNalog, IDUsluga, Kolicina, Rbr, Cijena) " &
                                      "VALUES (@IDNalog, @IDRedak, @Kolicina, @Rbr, @Cijena) "
                            Naredba.CommandText = Komanda
                            For i As Integer = 0 To RedoviRoba.Length - 1
                                ' Prilagodba kod spremanja usluga prilikom uređivanja usluge potrebno je spremati i ID
                                With Naredba.Parameters
                                    .Item("@IDRedak").Value = RedoviRoba(i).Item("ID")
                                    .Item("@Kolicina").Value = RedoviRoba(i).Item("Kolicina")
                                    .Item("@Cijena").Value = RedoviRoba(i).Item("Cijena")
                                    .Item("@Rbr").Value = RedoviRoba(i).Item("Rbr")
                                End With
                                Naredba.ExecuteNonQuery()
                            Next
                        End If
                        'Drugo roba
                        RedoviRoba = _TablicaUtrosak.Select("Artikal = 1")
                        If RedoviRoba.Length > 0 Then
                            ' Rows with Artikal = 1 are goods, saved together with their purchase
                            ' price. Rbr is saved so that the combined list reloads in the same
                            ' order.
                            Komanda = "INSERT INTO ServisRadniNalogRoba(IDNalog, IDArtikal, Kolicina, Rbr, Cijena, NabCijena) " &
                                       "VALUES (@IDNalog, @IDRedak, @Kolicina, @Rbr, @Cijena, @NabCijena) "
                            Naredba.CommandText = Komanda
                            For i As Integer = 0 To RedoviRoba.Length - 1
                                With Naredba.Parameters
                                    .Item("@IDRedak").Value = RedoviRoba(i).Item("ID")
                                    .Item("@Kolicina").Value = RedoviRoba(i).Item("Kolicina")
                                    .Item("@Cijena").Value = RedoviRoba(i).Item("Cijena")
                                    .Item("@NabCijena").Value = RedoviRoba(i).Item("NabCijena")
                                    .Item("@Rbr").Value = RedoviRoba(i).Item("Rbr")
                                End With
                                Naredba.ExecuteNonQuery()
                            Next
                        End If

                    End If
                    uspjeh = True
                End If
                ' The function name holds the return value. If uspjeh is False without an
                ' exception, the throw below turns it into the catch path with Error_String as the
                ' message.
                SpremiNalog = uspjeh
                If SpremiNalog Then
                    transakcija.Commit()
                Else
                    Throw New Exception(Error_String)
                End If
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical, "Greška - unos naloga")
                ' The rollback discards the header, the articles and the lines together.
                ' Transakcija is Nothing only if the failure happened before BeginTransaction.
                If transakcija IsNot Nothing Then transakcija.Rollback()
                ' Restoring the ID means a failed first save stays a new entry, instead of
                ' pointing at a rolled-back row.
                _IDNalog = IDPrijeSpremanja
                SpremiNalog = False
            Finally
                transakcija = Nothing
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Fills two autocomplete lists used for entry, codes and names, from active articles and from
    ''' all services. UNION removes duplicates within each list. Items are added to whatever the
    ''' collections already contain, so repeated calls add the values again.
    ''' </summary>
    Public Function PopuniAutoString(ByVal auto_sifra As AutoCompleteStringCollection,
                                  auto_naziv As AutoCompleteStringCollection) As Byte
        Using veza As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                veza.Open()
                ' Two result sets in one command: codes first, then names. The reading order below
                ' must follow this.
                Dim naredba As New SQLite.SQLiteCommand("SELECT Sifra FROM Artikli WHERE aktivan = 1 UNION SELECT Sifra FROM Usluge;" &
                                                       "SELECT Naziv FROM Artikli WHERE aktivan = 1 UNION SELECT Naziv FROM Usluge ", veza)
                Dim citac As SQLite.SQLiteDataReader = naredba.ExecuteReader(CommandBehavior.CloseConnection)
                'Šifra
                Do While citac.Read
                    auto_sifra.Add(citac.Item(0).ToString())
                Loop
                'Naziv
                citac.NextResult()
                Do While citac.Read
                    auto_naziv.Add(citac.Item(0).ToString())
                Loop
                citac.Close()
                citac = Nothing
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical, "Greška - popunjavanje autostring")
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Public so that other code can also raise a change for a given property name.
    ''' </summary>
    Public Sub NotifyPropertyChanged(info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#Region "IDisposable Support"
    Private disposedValue As Boolean

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Only drops the references to the two tables. Later calls find disposedValue set and do
        ' nothing.
        If Not Me.disposedValue Then
            _TablicaArtikli = Nothing
            _TablicaUtrosak = Nothing
        End If
        Me.disposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub

#End Region

End Class
