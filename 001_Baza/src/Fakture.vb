Option Compare Text

Imports System.ComponentModel
Imports System.Data.SQLite

Partial Public Class Fakture
    Implements IDisposable
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Invoice header table built by InicijalizirajTablice and exposed through Tablica;
    ''' DajStornoRacunString and PopuniArtikle look rows up in it by ID, so an invoice must already
    ''' be loaded here before either method can work on it.
    ''' </summary>
    Private m_Tablica As DataTable
    ''' <summary>
    ''' Line-item table for the invoice in _SelektiraniID; PopuniArtikle clears and refills it and
    ''' copies query fields into it by position, so its column order has to match the SELECT lists
    ''' used there.
    ''' </summary>
    Private m_TablicaArtikli As DataTable
    ''' <summary>
    ''' Each SUM/MAX/MIN/AVG field backs a property of the same name, and each setter except
    ''' RazlikaSUM's stores the value and raises PropertyChanged so bound controls refresh.
    ''' </summary>
    Private m_IznosSUM As Decimal
    Private m_IznosMAX As Decimal
    Private m_IznosMIN As Decimal
    Private m_IznosAVG As Decimal
    Private m_RabatSUM As Decimal
    Private m_RabatMAX As Decimal
    Private m_RabatMIN As Decimal
    Private m_RabatAVG As Decimal
    Private m_PopustSUM As Decimal
    Private m_PopustMAX As Decimal
    Private m_PopustMIN As Decimal
    Private m_PopustAVG As Decimal
    Private m_UkupnoSUM As Decimal
    Private m_UkupnoMAX As Decimal
    Private m_UkupnoMIN As Decimal
    Private m_UkupnoAVG As Decimal
    Private m_PorezSUM As Decimal
    Private m_PorezMAX As Decimal
    Private m_PorezMIN As Decimal
    Private m_PorezAVG As Decimal
    Private m_SveUkupnoSUM As Decimal
    Private m_SveUkupnoMAX As Decimal
    Private m_SveUkupnoMIN As Decimal
    Private m_SveUkupnoAVG As Decimal
    Private m_PlacenoSUM As Decimal
    Private m_PlacenoMAX As Decimal
    Private m_PlacenoMIN As Decimal
    Private m_PlacenoAVG As Decimal
    Private m_RazlikaSUM As Decimal
    Private m_RazlikaMAX As Decimal
    Private m_RazlikaMIN As Decimal
    Private m_RazlikaAVG As Decimal

    ''' <summary>
    ''' Current date window; PopuniFilterProlazni turns these two values into the Datum bounds of
    ''' the filter string.
    ''' </summary>
    Private m_DatumOd As Date
    Private m_DatumDo As Date
    ''' <summary>
    ''' Partner restriction for the filter; PopuniFilterProlazni adds a Partner condition only when
    ''' this is greater than -1, so -1 means every partner.
    ''' </summary>
    Private m_Partner As Integer

    ''' <summary>
    ''' Widest date range requested so far; the DatumOd and DatumDo setters compare against these to
    ''' decide whether a new date needs a reload or only a refilter.
    ''' </summary>
    Private _StariDatumOd As Date
    Private _StariDatumDo As Date

    Private staroNumeriranje As Byte


    ''' <summary>
    ''' Defines the columns of both in-memory tables and must run before anything reads Tablica or
    ''' TablicaArtikli; the Byte result is never assigned, so the function returns 0.
    ''' </summary>
    Private Function InicijalizirajTablice() As Byte

        'DEFINIRANJE TABLICE************************************************************************************
        m_Tablica = New DataTable
        With m_Tablica.Columns
            .Add("ID", GetType(Integer))
            .Add("Broj", GetType(String))
            .Add("Datum", GetType(Date))
            .Add("Partner", GetType(Integer))
            .Add("Iznos", GetType(Decimal))
            .Add("Rabat", GetType(Decimal))
            .Add("Popust", GetType(Decimal))
            .Add("Ukupno", GetType(Decimal))
            .Add("Porez", GetType(Decimal))
            .Add("Sveukupno", GetType(Decimal))
            .Add("storno", GetType(Integer))
            .Add("BrojInt", GetType(Integer))
            .Add("Placeno", GetType(Integer))
            .Add("PlacenoDatum", GetType(Date))
            .Add("Odgoda", GetType(Integer))
            .Add("BrojDodatno", GetType(String))
            .Add("Dostavnice", GetType(Integer))
            .Add("Komentar", GetType(String))
            .Add("IDRate", GetType(Integer))
            .Add("IDValute", GetType(Integer))
            .Add("IDFiskal", GetType(Integer))
            .Add("JIR", GetType(String))
            .Add("PlacenoIznos", GetType(Decimal))
            .Add("IDOperater", GetType(Integer))
            .Add("Izradio", GetType(String))
            .Add("Model", GetType(String))
            .Add("PozivBroj", GetType(String))
            .Add("Prolazna", GetType(Integer))
            ' Rows added without an explicit Prolazna get 0, which PopuniArtikle reads as the
            ' regular, non-Prolazni item tables.
            .Item("Prolazna").DefaultValue = 0
            .Add("IDNacinPlacanja", GetType(Integer))
            .Add("StornoREF", GetType(Integer))
            .Add("DatumOtpreme", GetType(Date))
            .Add("ImaPrivitke", GetType(Integer))
            .Add("MailCheck", GetType(Date))
            .Add("Jedinica", GetType(Decimal))
            .Add("Tecaj", GetType(Decimal))
            .Add("OznakaValuta", GetType(String))
            .Add("ElectronicID", GetType(String))
            .Add("ERacunStatus", GetType(String))
            ' Expression column computed by the DataTable from Model and PozivBroj; it is
            ' read-only and recalculates whenever either source value changes.
            .Add("PozivNaBroj", GetType(String), "Model + '-' + PozivBroj")
            ' Outstanding amount with an unpaid invoice counted as zero paid: Sveukupno 1250 with
            ' PlacenoIznos null gives 1250, and with PlacenoIznos 400 it gives 850.
            .Add("RazlikaIznos", GetType(Decimal), "Sveukupno - ISNULL(PlacenoIznos,0)")
            .Add("RUC", GetType(Decimal))
            .Add("IspisJezik", GetType(Integer))
            .Add("Ino", GetType(Integer))
            .Add("MailCheckBOOL", GetType(Integer))
            .Add("DatumValute", GetType(Date))
            .Item("MailCheckBOOL").DefaultValue = 0
            .Add("IznosValuta", GetType(Decimal))
            .Add("RabatValuta", GetType(Decimal))
            .Add("PopustValuta", GetType(Decimal))
            .Add("UkupnoValuta", GetType(Decimal))
            .Add("PorezValuta", GetType(Decimal))
            .Add("SveukupnoValuta", GetType(Decimal))
            .Add("PlacenoIznosValuta", GetType(Decimal))
            .Add("RUCValuta", GetType(Decimal))
            ' Same outstanding calculation as RazlikaIznos, but on the currency-valued columns,
            ' with null PlacenoIznosValuta counted as 0.
            .Add("RazlikaIznosValuta", GetType(Decimal), "SveukupnoValuta - ISNULL(PlacenoIznosValuta,0)")

            ' Unit and rate default to 1 so a new row's currency values start out equal to the
            ' base values instead of being scaled by an empty value.
            .Item("Jedinica").DefaultValue = 1
            .Item("Tecaj").DefaultValue = 1

        End With
        ' The 12 fixed columns plus Dodatno1 to Dodatno10 give exactly 22 columns, matching the 22
        ' fields of either SELECT in PopuniArtikle; rbr sits at position 22 and is filled
        ' separately, so adding a column before it shifts every copied value.
        m_TablicaArtikli = New DataTable("Artikli")
        With m_TablicaArtikli.Columns
            .Clear()
            .Add("Sifra", GetType(String))
            .Add("Naziv", GetType(String))
            .Add("Kolicina", GetType(Decimal))
            .Add("NabCijena", GetType(Decimal))
            .Add("Rabat", GetType(Decimal))
            .Add("Cijena", GetType(Decimal))
            .Add("Iznos", GetType(Decimal))
            .Add("Popust", GetType(Decimal))
            .Add("Porez", GetType(Decimal))
            .Add("Ukupno", GetType(Decimal))
            .Add("artikal", GetType(Integer))
            .Add("RUC", GetType(Decimal))
            ' Dodatno1 to Dodatno8 are text, which must match the text columns read at the same
            ' ordinals in PopuniArtikle.
            For i As Integer = 1 To 8
                .Add("Dodatno" & i.ToString, GetType(String))
            Next
            ' Dodatno9 and Dodatno10 are decimals; a non-numeric value read into them would fail
            ' when the row value is assigned.
            For i As Integer = 9 To 10
                .Add("Dodatno" & i.ToString, GetType(Decimal))
            Next
            .Add("rbr", GetType(Integer))

        End With

    End Function
    ''' <summary>
    ''' Returns True when at least one invoice has its StornoREF pointing at the given ID. It uses a
    ''' parameterised COUNT on the retail or wholesale table chosen by _Sustav, and passes any
    ''' database exception on to the caller.
    ''' </summary>
    Public Function provjeriStornoRefRacun(IDOriginalFaktura As String) As Boolean
        provjeriStornoRefRacun = False
        Using n As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                n.Open()

                Dim strSQL As String = "SELECT COUNT(*) FROM Fakture WHERE StornoREF = @IDOriginalFaktura"
                ' The leading space in " Fakture" limits the replacement to the table name after
                ' FROM, giving FaktureMalo when _Sustav is 1.
                If _Sustav = 1 Then
                    strSQL = strSQL.Replace(" Fakture", " FaktureMalo")
                End If
                Dim cmd As New SQLiteCommand(strSQL, n)
                cmd.Parameters.AddWithValue("@IDOriginalFaktura", IDOriginalFaktura)
                Dim ret = cmd.ExecuteScalar()
                ' COUNT(*) always yields one value; the Nothing and DBNull checks only guard the
                ' conversion, and any count above zero gives True, while zero leaves the initial
                ' False.
                If ret IsNot Nothing AndAlso Not ret.Equals(DBNull.Value) AndAlso CInt(ret) > 0 Then
                    Return True
                End If
            Catch ex As Exception
                Throw
            Finally
                n.Close()
                n.Dispose()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Builds the printable reference to the invoice that the given invoice cancels. It finds the
    ''' row in Tablica, reads its StornoREF and loads that referenced invoice from the database. The
    ''' result is empty when the ID is not in Tablica, StornoREF is DBNull (its ToString is empty),
    ''' or no number can be built.
    ''' </summary>
    Public Function DajStornoRacunString(IDOriginalFaktura As String) As String
        DajStornoRacunString = String.Empty
        ' The ID text goes straight into a DataTable filter expression, so it must be a plain
        ' number such as "42", giving "ID = 42".
        Dim RowsDajSR() As DataRow = Tablica.Select("ID = " & IDOriginalFaktura)
        If RowsDajSR.Length > 0 Then
            If RowsDajSR(0)("StornoREF").ToString.Length > 0 Then
                Using n As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
                    Try
                        n.Open()
                        ' The correlated subquery joins the fiscal record's BrojRacun,
                        ' PoslovnaJedinica and NaplatniUredjaj with slashes, matched on VrstaRacun
                        ' = _Sustav; without a fiscal row it is NULL, which ToString turns into an
                        ' empty string and sends the code to the fallbacks below.
                        Dim strSQL As String = "SELECT Broj, BrojDodatno, Datum, (SELECT BrojRacun || '/' || PoslovnaJedinica || '/' || NaplatniUredjaj FROM FiskalizacijaRacuni WHERE IDRacun = Fakture.ID AND VrstaRacun = " & _Sustav.ToString & ") AS FiskalniBroj FROM Fakture WHERE ID = " & RowsDajSR(0)("StornoREF").ToString
                        If _Sustav = 1 Then
                            ' Every Fakture occurrence here is preceded by a space ("FROM
                            ' Fakture", "= Fakture.ID", " Fakture WHERE"), so all three become
                            ' FaktureMalo, while FiskalizacijaRacuni is untouched.
                            strSQL = strSQL.Replace(" Fakture", " FaktureMalo")
                        End If
                        ' CloseConnection closes the connection when the reader is closed, and
                        ' SingleRow fits the lookup by one ID.
                        Dim nReader As SQLiteDataReader = New SQLiteCommand(strSQL, n).ExecuteReader(CommandBehavior.CloseConnection Or CommandBehavior.SingleRow)
                        If nReader.Read Then
                            ' A stored fiscal number takes priority over every locally formatted
                            ' number.
                            If nReader("FiskalniBroj").ToString.Length > 0 Then
                                DajStornoRacunString = nReader("FiskalniBroj").ToString
                            Else
                                ' When fiscal-style printing is on but no fiscal record exists,
                                ' the number is assembled from Broj and the company settings: one
                                ' pair of settings for _Sustav 0 and the other pair for any other
                                ' value.
                                If bOpcijeTvrtka.FakturaIspisFiskal Then
                                    If _Sustav = 0 Then
                                        DajStornoRacunString = nReader("Broj").ToString & "/" & bOpcijeTvrtka.FakturaNazivPoslovneVeleprodaja & "/" & bOpcijeTvrtka.FakturaBrojUredjajaVeleprodaja
                                    Else
                                        DajStornoRacunString = nReader("Broj").ToString & "/" & bOpcijeTvrtka.FakturaNazivPoslovneMaloprodaja & "/" & bOpcijeTvrtka.FakturaBrojUredjajaMaloprodaja
                                    End If
                                Else
                                    ' NumeriranjeRacuna selects the layout; a value other than 0,
                                    ' 1 or 2 matches no case, leaves the result empty, and the
                                    ' method then returns an empty string.
                                    Select Case bOpcijeTvrtka.NumeriranjeRacuna
                                        Case 0 'redni broj/godina
                                            ' "00#" pads Broj to at least three digits: Broj 7
                                            ' gives "007" followed by "/" and the four-digit year,
                                            ' while Broj 1234 stays "1234".
                                            DajStornoRacunString = Format(nReader("Broj"), "00#") & "/" & Format(nReader("Datum"), "yyyy")
                                        Case 1 'godina/MM/redni broj
                                            ' The year, a dash and the two-digit month come first,
                                            ' and the padded number follows with no separator, so
                                            ' month 03 and Broj 7 give the year followed by
                                            ' "-03007".
                                            DajStornoRacunString = Format(nReader("Datum"), "yyyy") & "-" & Format(nReader("Datum"), "MM") & Format(nReader("Broj"), "00#")
                                        Case 2 'custom
                                            If bOpcijeTvrtka.NumeriranjeCustomString.Length > 0 Then
                                                Dim strC As String = bOpcijeTvrtka.NumeriranjeCustomString
                                                ' Each token includes its closing ">", so "<G>"
                                                ' cannot match inside "<GG>" and the replacement
                                                ' order does not matter; the "%" prefix makes the
                                                ' single letter a custom format, giving a year
                                                ' without a leading zero.
                                                strC = strC.Replace("<G>", Format(nReader("Datum"), "%y"))
                                                strC = strC.Replace("<GG>", Format(nReader("Datum"), "yy"))
                                                strC = strC.Replace("<GGG>", Format(nReader("Datum"), "yyy"))
                                                strC = strC.Replace("<GGGG>", Format(nReader("Datum"), "yyyy"))
                                                strC = strC.Replace("<M>", Format(nReader("Datum"), "%M"))
                                                strC = strC.Replace("<MM>", Format(nReader("Datum"), "MM"))
                                                strC = strC.Replace("<MMM>", Format(nReader("Datum"), "MMM"))
                                                strC = strC.Replace("<MMMM>", Format(nReader("Datum"), "MMMM"))
                                                strC = strC.Replace("<D>", Format(nReader("Datum"), "%d"))
                                                strC = strC.Replace("<DD>", Format(nReader("Datum"), "dd"))
                                                strC = strC.Replace("<DDD>", Format(nReader("Datum"), "ddd"))
                                                strC = strC.Replace("<DDDD>", Format(nReader("Datum"), "dddd"))
                                                ' "<B>" inserts Broj unpadded; the padded variants
                                                ' with more B's are handled by the loop below.
                                                strC = strC.Replace("<B>", nReader("Broj").ToString)
                                                ' Pass i replaces the token made of "<", i + 1 B's
                                                ' and ">" with Broj padded to i + 1 digits. For
                                                ' example, i = 2 builds "<BBB>" with format "00#",
                                                ' so Broj 7 becomes "007". VB evaluates the upper
                                                ' bound once, and since any token is longer than its
                                                ' B count, the loop covers every token that fits in
                                                ' the template.
                                                For i As Integer = 1 To strC.Length - 1
                                                    Dim brojke As String = "<"
                                                    For ii As Integer = 0 To i
                                                        brojke = brojke & "B"
                                                    Next
                                                    brojke = brojke & ">"
                                                    Dim formatak As String = String.Empty
                                                    For ii As Integer = 0 To i - 1
                                                        formatak = formatak & "0"
                                                    Next
                                                    formatak = formatak & "#"
                                                    strC = strC.Replace(brojke, Format(nReader("Broj"), formatak))
                                                Next

                                                ' "<DODATNO>" takes BrojDodatno, or disappears when
                                                ' that column is DBNull.
                                                If Not nReader("BrojDodatno").Equals(DBNull.Value) Then
                                                    strC = strC.Replace("<DODATNO>", nReader("BrojDodatno").ToString)
                                                Else
                                                    strC = strC.Replace("<DODATNO>", String.Empty)
                                                End If
                                                DajStornoRacunString = strC
                                            Else
                                                ' An empty custom template falls back to the same
                                                ' number/year layout as case 0.
                                                DajStornoRacunString = Format(nReader("Broj"), "00#") & "/" & Format(nReader("Datum"), "yyyy")
                                            End If
                                    End Select
                                End If
                            End If
                        End If
                        ' The label and the referenced invoice's date (dd.MM.yyyy) are added only
                        ' when a number was built; when Read returns False the result stays empty,
                        ' so the reader is never read past its end here.
                        If DajStornoRacunString.Length > 0 Then
                            DajStornoRacunString = "Storno računa br. " & DajStornoRacunString & "  od  " & Format(nReader("Datum"), "dd.MM.yyyy")
                        End If

                        nReader.Close()
                    Catch ex As Exception

                    Finally
                        n.Close()
                        n.Dispose()
                    End Try
                End Using
            End If
        End If

    End Function


    ''' <summary>
    ''' Setting the ID reloads TablicaArtikli immediately unless Popunjavam is True, which lets bulk
    ''' population set it without running one item query per change.
    ''' </summary>
    Public Property SelektiraniID As Integer
        Get
            Return _SelektiraniID
        End Get
        Set(value As Integer)
            _SelektiraniID = value
            If _Popunjavam = False Then
                PopuniArtikle()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Flag that suppresses the automatic reloads in the SelektiraniID, Sustav, DatumOd and DatumDo
    ''' setters while it is True.
    ''' </summary>
    Public Property Popunjavam As Boolean
        Get
            Return _Popunjavam
        End Get
        Set(value As Boolean)
            _Popunjavam = value
        End Set
    End Property

    ''' <summary>
    ''' A value of 1 switches every query in this class to the Malo tables; the setter reloads all
    ''' invoices through Popuni(-1, "") unless Popunjavam is set.
    ''' </summary>
    Public Property Sustav As Integer
        Get
            Return _Sustav
        End Get
        Set(value As Integer)
            _Sustav = value
            If Popunjavam = False Then
                Popuni(-1, "")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the last filter string stored in m_StringFilter, such as the one built by
    ''' PopuniFilterProlazni.
    ''' </summary>
    Public Property BindFilter() As String

        Get
            Return m_StringFilter
        End Get
        Set(ByVal Value As String)
        End Set
    End Property


    ''' <summary>
    ''' Data already loaded covers any later start date, so the setter reloads only when the new
    ''' start is earlier than the widest one so far. With data loaded from day 10, setting day 5
    ''' reloads, while setting day 15 only refilters. FilterString runs in both cases.
    ''' </summary>
    Public Property DatumOd() As Date
        Get
            Return m_DatumOd
        End Get
        Set(ByVal Value As Date)
            m_DatumOd = Value
            If _StariDatumOd > m_DatumOd Then
                _StariDatumOd = m_DatumOd
                If Not Popunjavam Then
                    Popuni(-1, "")
                End If

            End If
            FilterString()
        End Set
    End Property

    ''' <summary>
    ''' Mirror of DatumOd: the setter reloads only when the new end date is later than any requested
    ''' before, and otherwise just reapplies the filter.
    ''' </summary>
    Public Property DatumDo() As Date
        Get
            Return m_DatumDo
        End Get
        Set(ByVal Value As Date)
            m_DatumDo = Value
            If _StariDatumDo < m_DatumDo Then
                _StariDatumDo = m_DatumDo
                If Not Popunjavam Then
                    Popuni(-1, "")
                End If
            End If
            FilterString()
        End Set
    End Property

    ''' <summary>
    ''' Changing the partner never reloads from the database; it only recomputes the filter over the
    ''' rows already in Tablica.
    ''' </summary>
    Public Property Partner() As Integer
        Get
            Return m_Partner
        End Get
        Set(ByVal Value As Integer)
            m_Partner = Value
            FilterString()
        End Set

    End Property

    ''' <summary>
    ''' Like Partner, the operator only narrows the already-loaded rows through FilterString.
    ''' </summary>
    Public Property IDOperater() As Integer
        Get
            Return _IDOperater
        End Get
        Set(ByVal Value As Integer)
            _IDOperater = Value
            FilterString()
        End Set

    End Property

    ''' <summary>
    ''' Returns the live header table itself, so changes made by callers appear directly in the data
    ''' this class filters and searches.
    ''' </summary>
    Public Property Tablica() As DataTable
        Get
            Return m_Tablica
        End Get
        Set(ByVal Value As DataTable)
        End Set
    End Property

    Public Property TablicaArtikli() As DataTable
        Get
            Return m_TablicaArtikli
        End Get
        Set(ByVal Value As DataTable)
        End Set
    End Property

    ''' <summary>
    ''' The aggregate properties from here on are plain stored values, each raising PropertyChanged
    ''' with its own name on assignment.
    ''' </summary>
    Public Property IznosSUM() As Decimal
        Get
            Return m_IznosSUM
        End Get
        Set(ByVal Value As Decimal)
            m_IznosSUM = Value
            NotifyPropertyChanged("IznosSUM")
        End Set
    End Property

    Public Property IznosMAX() As Decimal
        Get
            Return m_IznosMAX
        End Get
        Set(ByVal Value As Decimal)
            m_IznosMAX = Value
            NotifyPropertyChanged("IznosMAX")
        End Set
    End Property

    Public Property IznosMIN() As Decimal
        Get
            Return m_IznosMIN
        End Get
        Set(ByVal Value As Decimal)
            m_IznosMIN = Value
            NotifyPropertyChanged("IznosMIN")
        End Set
    End Property

    Public Property IznosAVG() As Decimal
        Get
            Return m_IznosAVG
        End Get
        Set(ByVal Value As Decimal)
            m_IznosAVG = Value
            NotifyPropertyChanged("IznosAVG")
        End Set
    End Property

    Public Property RabatSUM() As Decimal
        Get
            Return m_RabatSUM
        End Get
        Set(ByVal Value As Decimal)
            m_RabatSUM = Value
            NotifyPropertyChanged("RabatSUM")
        End Set
    End Property

    Public Property RabatMAX() As Decimal
        Get
            Return m_RabatMAX
        End Get
        Set(ByVal Value As Decimal)
            m_RabatMAX = Value
            NotifyPropertyChanged("RabatMAX")
        End Set
    End Property

    Public Property RabatMIN() As Decimal
        Get
            Return m_RabatMIN
        End Get
        Set(ByVal Value As Decimal)
            m_RabatMIN = Value
            NotifyPropertyChanged("RabatMIN")
        End Set
    End Property

    Public Property RabatAVG() As Decimal
        Get
            Return m_RabatAVG
        End Get
        Set(ByVal Value As Decimal)
            m_RabatAVG = Value
            NotifyPropertyChanged("RabatAVG")
        End Set
    End Property

    Public Property PopustSUM() As Decimal
        Get
            Return m_PopustSUM
        End Get
        Set(ByVal Value As Decimal)
            m_PopustSUM = Value
            NotifyPropertyChanged("PopustSUM")
        End Set
    End Property

    Public Property PopustMAX() As Decimal
        Get
            Return m_PopustMAX
        End Get
        Set(ByVal Value As Decimal)
            m_PopustMAX = Value
            NotifyPropertyChanged("PopustMAX")
        End Set
    End Property

    Public Property PopustMIN() As Decimal
        Get
            Return m_PopustMIN
        End Get
        Set(ByVal Value As Decimal)
            m_PopustMIN = Value
            NotifyPropertyChanged("PopustMIN")
        End Set
    End Property

    Public Property PopustAVG() As Decimal
        Get
            Return m_PopustAVG
        End Get
        Set(ByVal Value As Decimal)
            m_PopustAVG = Value
            NotifyPropertyChanged("PopustAVG")
        End Set
    End Property

    Public Property UkupnoSUM() As Decimal
        Get
            Return m_UkupnoSUM
        End Get
        Set(ByVal Value As Decimal)
            m_UkupnoSUM = Value
            NotifyPropertyChanged("UkupnoSUM")
        End Set
    End Property

    Public Property UkupnoMAX() As Decimal
        Get
            Return m_UkupnoMAX
        End Get
        Set(ByVal Value As Decimal)
            m_UkupnoMAX = Value
            NotifyPropertyChanged("UkupnoMAX")
        End Set
    End Property

    Public Property UkupnoMIN() As Decimal
        Get
            Return m_UkupnoMIN
        End Get
        Set(ByVal Value As Decimal)
            m_UkupnoMIN = Value
            NotifyPropertyChanged("UkupnoMIN")
        End Set
    End Property

    Public Property UkupnoAVG() As Decimal
        Get
            Return m_UkupnoAVG
        End Get
        Set(ByVal Value As Decimal)
            m_UkupnoAVG = Value
            NotifyPropertyChanged("UkupnoAVG")
        End Set
    End Property

    Public Property PorezSUM() As Decimal
        Get
            Return m_PorezSUM
        End Get
        Set(ByVal Value As Decimal)
            m_PorezSUM = Value
            NotifyPropertyChanged("PorezSUM")
        End Set
    End Property

    Public Property PorezMAX() As Decimal
        Get
            Return m_PorezMAX
        End Get
        Set(ByVal Value As Decimal)
            m_PorezMAX = Value
            NotifyPropertyChanged("PorezMAX")
        End Set
    End Property

    Public Property PorezMIN() As Decimal
        Get
            Return m_PorezMIN
        End Get
        Set(ByVal Value As Decimal)
            m_PorezMIN = Value
            NotifyPropertyChanged("PorezMIN")
        End Set
    End Property

    Public Property PorezAVG() As Decimal
        Get
            Return m_PorezAVG
        End Get
        Set(ByVal Value As Decimal)
            m_PorezAVG = Value
            NotifyPropertyChanged("PorezAVG")
        End Set
    End Property

    Public Property SveUkupnoSUM() As Decimal
        Get
            Return m_SveUkupnoSUM
        End Get
        Set(ByVal Value As Decimal)
            m_SveUkupnoSUM = Value
            NotifyPropertyChanged("SveUkupnoSUM")
        End Set
    End Property

    Public Property SveUkupnoMAX() As Decimal
        Get
            Return m_SveUkupnoMAX
        End Get
        Set(ByVal Value As Decimal)
            m_SveUkupnoMAX = Value
            NotifyPropertyChanged("SveUkupnoMAX")
        End Set
    End Property

    Public Property SveUkupnoMIN() As Decimal
        Get
            Return m_SveUkupnoMIN
        End Get
        Set(ByVal Value As Decimal)
            m_SveUkupnoMIN = Value
            NotifyPropertyChanged("SveUkupnoMIN")
        End Set
    End Property

    Public Property SveUkupnoAVG() As Decimal
        Get
            Return m_SveUkupnoAVG
        End Get
        Set(ByVal Value As Decimal)
            m_SveUkupnoAVG = Value
            NotifyPropertyChanged("SveUkupnoAVG")
        End Set
    End Property

    Public Property PlacenoSUM() As Decimal
        Get
            Return m_PlacenoSUM
        End Get
        Set(ByVal Value As Decimal)
            m_PlacenoSUM = Value
            NotifyPropertyChanged("PlacenoSUM")
        End Set
    End Property

    Public Property PlacenoMAX() As Decimal
        Get
            Return m_PlacenoMAX
        End Get
        Set(ByVal Value As Decimal)
            m_PlacenoMAX = Value
            NotifyPropertyChanged("PlacenoMAX")
        End Set
    End Property

    Public Property PlacenoMIN() As Decimal
        Get
            Return m_PlacenoMIN
        End Get
        Set(ByVal Value As Decimal)
            m_PlacenoMIN = Value
            NotifyPropertyChanged("PlacenoMIN")
        End Set
    End Property

    Public Property PlacenoAVG() As Decimal
        Get
            Return m_PlacenoAVG
        End Get
        Set(ByVal Value As Decimal)
            m_PlacenoAVG = Value
            NotifyPropertyChanged("PlacenoAVG")
        End Set
    End Property

    ''' <summary>
    ''' The value is computed each time it is read rather than stored: SveUkupnoSUM 10000 and
    ''' PlacenoSUM 7500 give 2500. Assigning any value only raises the notification.
    ''' </summary>
    Public Property RazlikaSUM() As Decimal
        Get
            Return m_SveUkupnoSUM - m_PlacenoSUM
        End Get
        Set(ByVal Value As Decimal)
            NotifyPropertyChanged("RazlikaSUM")
        End Set
    End Property

    ''' <summary>
    ''' Unlike RazlikaSUM, the MAX, MIN and AVG differences are stored values set from outside.
    ''' </summary>
    Public Property RazlikaMAX() As Decimal
        Get
            Return m_RazlikaMAX
        End Get
        Set(ByVal Value As Decimal)
            m_RazlikaMAX = Value
            NotifyPropertyChanged("RazlikaMAX")
        End Set
    End Property

    Public Property RazlikaMIN() As Decimal
        Get
            Return m_RazlikaMIN
        End Get
        Set(ByVal Value As Decimal)
            m_RazlikaMIN = Value
            NotifyPropertyChanged("RazlikaMIN")
        End Set
    End Property

    Public Property RazlikaAVG() As Decimal
        Get
            Return m_RazlikaAVG
        End Get
        Set(ByVal Value As Decimal)
            m_RazlikaAVG = Value
            NotifyPropertyChanged("RazlikaAVG")
        End Set
    End Property

#Region "filter prolazni"
    ''' <summary>
    ''' Turns an SQL condition over the Prolazni item rows into a DataTable filter for Tablica. It
    ''' queries the matching invoice IDs, combines them with the date window and partner, stores the
    ''' result in m_StringFilter and calls Tabla_RowChanged. An empty condition returns an empty
    ''' string and leaves the current filter as it was.
    ''' </summary>
    Public Function PopuniFilterProlazni(ByVal strArtikli As String) As String
        PopuniFilterProlazni = String.Empty

        If strArtikli.Length > 0 Then
            If strArtikli Is Nothing = True Then
                strArtikli = String.Empty
            End If
            Dim idfaktura As String = String.Empty
            Using n As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
                Try

                    n.Open()

                    Dim strSQL As String = String.Empty
                    Dim Prvi As Boolean
                    If strArtikli.Length > 0 Then
                        ' strArtikli is inserted verbatim as the WHERE clause, so the caller must
                        ' pass valid SQL that refers to the FakturaArtikliProlazni or Fakture
                        ' columns.
                        strSQL = strSQL & "SELECT Fakture.ID FROM FakturaArtikliProlazni LEFT JOIN Fakture ON FakturaArtikliProlazni.IDFaktura = Fakture.ID WHERE " & strArtikli
                    End If
                    ' "FakturaArtikliProlazni" does not contain "Fakture", so the first
                    ' replacement renames only the invoice table and the second renames the item
                    ' table.
                    If _Sustav = 1 Then
                        strSQL = strSQL.Replace("Fakture", "FaktureMalo")
                        strSQL = strSQL.Replace("FakturaArtikliProlazni", "FakturaArtikliMaloProlazni")
                    End If
                    Dim nReader As SQLiteDataReader = New SQLiteCommand(strSQL, n).ExecuteReader(CommandBehavior.CloseConnection)

                    ' Joins the IDs into an OR chain, for example "ID = 3 OR ID = 8". An invoice
                    ' with several matching lines appears more than once, which does not change
                    ' which rows the filter selects.
                    Do While nReader.Read
                        If Prvi = False Then
                            idfaktura = "ID = " & nReader(0).ToString
                            Prvi = True
                        Else
                            idfaktura = idfaktura & " OR ID = " & nReader(0).ToString
                        End If
                    Loop
                    nReader.Close()
                    nReader = Nothing

                Catch myerror As System.Exception

                    ' After a database error is shown, the method still builds the filter from
                    ' whatever IDs were read before the failure.
                    MsgBox(myerror.Message)

                Finally
                    n.Close()
                End Try
            End Using
            ' The bounds come from Vratidatum applied to the current window, with different flag
            ' values for the start and the end.
            PopuniFilterProlazni = "Datum >= " & Vratidatum(m_DatumOd, False, True) & " AND Datum <= " & Vratidatum(m_DatumDo, True, True)
            If m_Partner > -1 Then
                PopuniFilterProlazni = PopuniFilterProlazni & " AND Partner = " & m_Partner.ToString
            End If
            If idfaktura.Length > 0 Then
                PopuniFilterProlazni = PopuniFilterProlazni & " AND (" & idfaktura & ")"
            Else
                ' With no matching invoices, the filter adds "ID = -1" instead of dropping the
                ' item condition, which would otherwise show every invoice in the date range.
                PopuniFilterProlazni = PopuniFilterProlazni & " AND ID = -1"
            End If

            m_StringFilter = PopuniFilterProlazni
            ' The filter is saved before Tabla_RowChanged is called, so that call sees the new
            ' m_StringFilter.
            Tabla_RowChanged()
        End If

    End Function
    ''' <summary>
    ''' Reloads TablicaArtikli for _SelektiraniID, reading either the Prolazni item tables or the
    ''' regular ones depending on the header's Prolazna value. The selected ID must exist in
    ''' m_Tablica, or indexing the empty Select result throws and the error goes to a message box.
    ''' The Byte result is never assigned.
    ''' </summary>
    Public Function PopuniArtikle() As Byte

        If _SelektiraniID > -1 Then
            Using n As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
                Try

                    ' Clearing before opening the connection means a failed query leaves an empty
                    ' item table rather than the previous invoice's lines.
                    m_TablicaArtikli.Rows.Clear()
                    n.Open()
                    Dim y As Integer = 1
                    Dim prolazna As Boolean
                    ' Only the text "0" counts as a regular invoice; any other value, including
                    ' DBNull, whose ToString is empty, takes the Prolazni path.
                    If m_Tablica.Select("ID = " & _SelektiraniID.ToString)(0)("Prolazna").ToString = "0" Then
                        prolazna = False
                    Else
                        prolazna = True
                    End If
                    Dim strSQL As String
                    If prolazna Then
                        ' Prolazni lines have no article link, so the query returns the literal
                        ' '---' for Sifra, -1 for artikal and null for RUC, keeping the 22 columns
                        ' aligned with TablicaArtikli.
                        strSQL = "SELECT '---', Naziv, Kolicina, NabCijena, Rabat, Cijena, (Cijena * Kolicina), Skonto, PorezIznos, Ukupno, -1,null, Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Dodatno7, Dodatno8, Dodatno9, Dodatno10 FROM FakturaArtikliProlazni LEFT OUTER JOIN FakturaArtikliProlazniDodatno ON FakturaArtikliProlazni.ID = FakturaArtikliProlazniDodatno.ID WHERE IDFaktura = " & _SelektiraniID.ToString & " ORDER BY rbr"
                    Else
                        ' RUC is the net line value minus the purchase cost, with a missing
                        ' CijenaNabava taken as 0. For example, Cijena 10, Kolicina 3, Skonto 2
                        ' and CijenaNabava 6 give 30 - 2 - 18 = 10.
                        strSQL = "SELECT Sifra, Naziv, Kolicina, NabCijena, Rabat, Cijena, (Cijena * Kolicina), Skonto, PorezIznos, Ukupno, artikal,((Cijena * Kolicina) - Skonto )- (ifnull(CijenaNabava,0) * Kolicina) AS RUC, Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Dodatno7, Dodatno8, Dodatno9, Dodatno10 FROM FakturaArtikli LEFT OUTER JOIN FakturaArtikliDodatno ON FakturaArtikli.ID = FakturaArtikliDodatno.ID  WHERE IDFaktura = " & _SelektiraniID.ToString & " ORDER BY rbr"
                    End If
                    If _Sustav = 1 Then
                        ' Because every item table name starts with FakturaArtikli, this one
                        ' replacement already renames all of them; for example,
                        ' FakturaArtikliProlazniDodatno becomes FakturaArtikliMaloProlazniDodatno.
                        strSQL = strSQL.Replace("FakturaArtikli", "FakturaArtikliMalo")
                        strSQL = strSQL.Replace("FakturaArtikliProlazni", "FakturaArtikliMaloProlazni")
                        strSQL = strSQL.Replace("FakturaArtikliDodatno", "FakturaArtikliMaloDodatno")
                    End If
                    Dim tmpReader As SQLiteDataReader = New SQLiteCommand(strSQL, n).ExecuteReader(CommandBehavior.CloseConnection)
                    Dim red As DataRow = Nothing
                    ' Data is accessible through the DataReader object here.
                    Do While tmpReader.Read
                        red = m_TablicaArtikli.NewRow

                        ' Fields are copied by ordinal, so Cijena * Kolicina lands in Iznos,
                        ' Skonto in Popust and PorezIznos in Porez.
                        For i As Integer = 0 To tmpReader.FieldCount - 1
                            red(i) = tmpReader.Item(i)
                        Next
                        ' rbr is renumbered 1, 2, 3 and so on in the query's ORDER BY rbr order,
                        ' so gaps in the stored numbers do not show in the grid.
                        red("rbr") = y
                        m_TablicaArtikli.Rows.Add(red)

                        y = y + 1

                    Loop
                    tmpReader.Close()
                    tmpReader = Nothing

                Catch myerror As System.Exception

                    MsgBox(myerror.Message)

                Finally
                    n.Close()
                End Try
            End Using
        Else
            ' A negative selection, such as -1, just empties the item table without touching the
            ' database.
            m_TablicaArtikli.Rows.Clear()
        End If

    End Function
#End Region
End Class
