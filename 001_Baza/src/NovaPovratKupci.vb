' Keeps one customer return document in memory, loads it from a SQLite database and saves it back,
' and works out an optional credit amount from the source document's total. A return is built from
' a partner and a source document of one of four kinds chosen by Temelj. Setting Partner and
' Temelj fills TablicaFakture with that partner's documents, and setting FakturaTemelj copies the
' chosen document's lines into Tablica. Row events on Tablica keep the purchase and sale totals
' current, while the credit properties recompute one another behind a shared _racunam guard.
' SpremiPovrat writes the header, lines, component rows, stock changes and attachments in one
' transaction, and passes the touched article IDs and supplier partners back to the caller.
Imports System.ComponentModel
Imports System.IO
Imports System.Xml.Serialization
Imports Baza.GlavniIzbornik
Imports System.Data.SQLite

''' <summary>
''' Raises PropertyChanged so bound views follow the credit and visibility properties. The three
''' constructors pick the mode through Uredi: a new empty return, editing a stored one, or a new
''' return built from a given source document.
''' </summary>
Public Class NovaPovratKupci
    Implements IDisposable, INotifyPropertyChanged
    ''' <summary>
    ''' m_Tablica holds the return lines that are edited and saved. mTablicaFakture lists the
    ''' selected partner's source documents and is also used to look up the source date when saving.
    ''' </summary>
    Private m_Tablica As DataTable, mTablicaFakture As DataTable
    ''' <summary>
    ''' -1 in m_Partner means no partner yet. The Partner and Temelj setters only load documents
    ''' once both values are above -1.
    ''' </summary>
    Private m_Partner As Integer = -1, m_Broj As Integer, m_IDPovratnice As Integer
    ''' <summary>
    ''' Set only by m_TablaArtikli_RowChanged from lines with c &gt; 0. They are written to the
    ''' header as NabavaUkupno and ProdajaUkupno.
    ''' </summary>
    Private m_IznosNabava As Decimal, m_IznosProdaja As Decimal
    Private m_Datum As Date
    ''' <summary>
    ''' While True, the row-change handler skips the totals and the FakturaTemelj setter does not
    ''' load source lines.
    ''' </summary>
    Private mjenjam As Boolean  'sprječava unos u tablicu dok se puni na uređivanju
    ''' <summary>
    ''' 0 and 2 make SpremiPovrat insert a new header. 1 is set by UcitajPonudu and makes it update
    ''' the header and first undo the stock of the old lines. 2 is set by the constructor that takes
    ''' a source document.
    ''' </summary>
    Private Uredi As Integer    'ako je 1 onda uređivanje

    ''' <summary>
    ''' Chooses the source table family used in every query: 0 Fakture, 1 FaktureMalo, 2 Dostavnice,
    ''' 3 DostavniceMalo. -1 means none chosen.
    ''' </summary>
    Private _Temelj As Integer = -1
    ''' <summary>
    ''' ID of the chosen source document within the Temelj family. -1 means none.
    ''' </summary>
    Private mFakturaTemelj As Integer = -1

#Region "Property za Ponuda"

    ''' <summary>
    ''' Guard shared by the credit setters. The setter that runs first sets it, so the setters it
    ''' calls in turn only store and notify instead of recalculating back. Without it,
    ''' OdobrenjePosto and OdobrenjeUkupno would keep calling each other.
    ''' </summary>
    Private _racunam As Boolean

    ''' <summary>
    ''' Set True by the loaders when Tablica has at least one line, so a view can show the return
    ''' section.
    ''' </summary>
    Public Property PovratVidljiv As Boolean
        Get
            Return _PovratVidljiv
        End Get
        Set(value As Boolean)
            _PovratVidljiv = value
            NotifyPropertyChanged("PovratVidljiv")
        End Set
    End Property
    Private _PovratVidljiv As Boolean

    ''' <summary>
    ''' Set by PopuniPartnerFakture: True for Temelj 0 and 1, False for the delivery kinds 2 and 3.
    ''' </summary>
    Public Property OdobrenjeVidljivo As Boolean
        Get
            Return _OdobrenjeVidljivo
        End Get
        Set(value As Boolean)
            _OdobrenjeVidljivo = value
            NotifyPropertyChanged("OdobrenjeVidljivo")
        End Set
    End Property
    Private _OdobrenjeVidljivo As Boolean
    ''' <summary>
    ''' Percentage of IznosRacun that is credited. Setting it from outside derives the base amount,
    ''' the tax and the gross total from it.
    ''' </summary>
    Public Property OdobrenjePosto As Decimal
        Get
            Return _OdobrenjePosto
        End Get
        Set(value As Decimal)
            _OdobrenjePosto = value
            If _racunam = False Then
                _racunam = True
                If OdobrenjePosto > 0 Then
                    ' Example: IznosRacun 200 and 10 percent give 200 / 100 * 10 = 20.00 as
                    ' OdobrenjeUkupno.
                    OdobrenjeUkupno = Math.Round(_IznosRacun / 100 * OdobrenjePosto, 2)
                Else
                    OdobrenjeUkupno = 0
                End If
                ' With PorezPosto 25 and a base of 20, the tax is 20 / 100 * 25 = 5.00 and the
                ' gross total below is 25.00.
                If _PorezPosto > 0 Then
                    OdobrenjePorez = Math.Round((_OdobrenjeUkupno / 100) * _PorezPosto, 2)
                Else
                    OdobrenjePorez = 0
                End If
                OdobrenjeSveukupno = Math.Round(_OdobrenjeUkupno + OdobrenjePorez, 2)
                _racunam = False
            End If
            NotifyPropertyChanged("OdobrenjePosto")
        End Set
    End Property
    Private _OdobrenjePosto As Decimal
    ''' <summary>
    ''' Changing the rate keeps the base amount and the percentage and only recomputes the tax and
    ''' the gross total.
    ''' </summary>
    Public Property PorezPosto As Decimal
        Get
            Return _PorezPosto
        End Get
        Set(value As Decimal)
            _PorezPosto = value
            If _racunam = False Then
                _racunam = True
                'porez
                If _PorezPosto > 0 Then
                    OdobrenjePorez = Math.Round((_OdobrenjeUkupno / 100) * _PorezPosto, 2)
                Else
                    OdobrenjePorez = 0
                End If
                OdobrenjeSveukupno = Math.Round(OdobrenjeUkupno + OdobrenjePorez, 2)
                _racunam = False
            End If
            NotifyPropertyChanged("PorezPosto")
        End Set
    End Property
    Private _PorezPosto As Decimal
    Public Property OdobrenjeIDPorez As Integer
        Get
            Return _OdobrenjeIDPorez
        End Get
        Set(value As Integer)
            _OdobrenjeIDPorez = value
            ' Goes through the PorezPosto setter, so outside a guarded calculation the tax and the
            ' gross total follow the new rate at once. DajPorezStopa turns the tax ID into the
            ' rate used as a percentage.
            PorezPosto = kGlavna.DajPorezStopa(_OdobrenjeIDPorez)
            NotifyPropertyChanged("OdobrenjeIDPorez")
        End Set
    End Property
    ''' <summary>
    ''' -1 means no tax ID yet. PopuniFakturaArtikli resets it to -1 so that the first source line
    ''' with a TBP value sets it.
    ''' </summary>
    Private _OdobrenjeIDPorez As Integer = -1
    ''' <summary>
    ''' Setting the base amount works the percentage back out of IznosRacun and then recomputes the
    ''' tax and the gross total.
    ''' </summary>
    Public Property OdobrenjeUkupno As Decimal
        Get
            Return _OdobrenjeUkupno
        End Get
        Set(value As Decimal)
            _OdobrenjeUkupno = value
            If _racunam = False Then
                _racunam = True
                If _OdobrenjeUkupno > 0 Then
                    ' Example: IznosRacun 200 and a base of 30 give 30 / (200 / 100) = 15.00
                    ' percent. A positive base with IznosRacun at zero divides a Decimal by zero,
                    ' which throws DivideByZeroException.
                    OdobrenjePosto = Math.Round((OdobrenjeUkupno / (_IznosRacun / 100)), 2)
                Else
                    OdobrenjePosto = 0
                End If
                If _PorezPosto > 0 Then
                    OdobrenjePorez = Math.Round((_OdobrenjeUkupno / 100) * _PorezPosto, 2)
                Else
                    OdobrenjePorez = 0
                End If
                OdobrenjeSveukupno = Math.Round(_OdobrenjeUkupno + OdobrenjePorez, 2)
                _racunam = False
            End If
            NotifyPropertyChanged("OdobrenjeUkupno")
        End Set
    End Property
    Private _OdobrenjeUkupno As Decimal
    ''' <summary>
    ''' Only stores and notifies. The other credit values are not changed from here.
    ''' </summary>
    Public Property OdobrenjePorez As Decimal
        Get
            Return _OdobrenjePorez
        End Get
        Set(value As Decimal)
            _OdobrenjePorez = value
            NotifyPropertyChanged("OdobrenjePorez")
        End Set
    End Property
    Private _OdobrenjePorez As Decimal
    ''' <summary>
    ''' Setting the gross total splits it back into tax and base amount, then derives the percentage
    ''' from the base.
    ''' </summary>
    Public Property OdobrenjeSveukupno As Decimal
        Get
            Return _OdobrenjeSveukupno
        End Get
        Set(value As Decimal)
            _OdobrenjeSveukupno = value
            If _racunam = False Then
                _racunam = True
                If _OdobrenjeSveukupno > 0 Then
                    If _PorezPosto > 0 Then
                        ' razlomak is the tax share of a gross amount. At 25 percent it is (2500 /
                        ' 125) / 100 = 0.2, so a gross total of 125 gives tax 25.00, base 100.00
                        ' and, with IznosRacun 1000, 10.00 percent.
                        Dim razlomak As Decimal = (((_PorezPosto * 100) / (_PorezPosto + 100)) / 100)
                        OdobrenjePorez = Math.Round(_OdobrenjeSveukupno * razlomak, 2)
                    Else
                        OdobrenjePorez = 0
                    End If
                    ' Both operands are already rounded to two decimals, so the difference needs
                    ' no further rounding.
                    OdobrenjeUkupno = _OdobrenjeSveukupno - OdobrenjePorez
                    If OdobrenjeUkupno > 0 Then
                        OdobrenjePosto = Math.Round(OdobrenjeUkupno / (_IznosRacun / 100), 2)
                    Else
                        OdobrenjePosto = 0
                    End If
                Else
                    ' A zero or negative gross total clears all three dependent values.
                    OdobrenjePorez = 0
                    OdobrenjeUkupno = 0
                    OdobrenjePosto = 0
                End If
                _racunam = False
            End If
            NotifyPropertyChanged("Ukupno")
        End Set
    End Property
    Private _OdobrenjeSveukupno As Decimal

    ''' <summary>
    ''' Only stores the value. The credit values are not recomputed until one of them is set again.
    ''' </summary>
    Public Property IznosRacun As Decimal
        Get
            Return _IznosRacun
        End Get
        Set(value As Decimal)
            _IznosRacun = value
            NotifyPropertyChanged("IznosRacun")
        End Set
    End Property
    Private _IznosRacun As Decimal
    ''' <summary>
    ''' Attachment rows. A row with a null ID is a new file that SpremiPovrat reads from FilePath. A
    ''' row with an ID is already stored.
    ''' </summary>
    Public Property TablicaDatoteke As DataTable

    Public Property Temelj As Integer
        Get
            Return _Temelj
        End Get
        Set(value As Integer)
            _Temelj = value
            ' Reloads the partner's document list for the new kind once a partner is set.
            If m_Partner > -1 And _Temelj > -1 Then
                PopuniPartnerFakture()
            End If
        End Set
    End Property
    Public Property FakturaTemelj As Integer
        Get
            Return mFakturaTemelj
        End Get
        Set(value As Integer)
            ' Reassigning the same ID does nothing, so the lines are not reloaded and user edits
            ' are kept.
            If value <> mFakturaTemelj Then
                mFakturaTemelj = value

                ' While mjenjam is set, only the ID is stored and no lines are loaded.
                If mFakturaTemelj > -1 And mjenjam = False Then
                    PopuniFakturaArtikli()
                End If
            End If
        End Set
    End Property
#End Region
    ''' <summary>
    ''' Replaces Tablica with the lines of the chosen source document and resets the credit. For the
    ''' two invoice kinds it also reads the document total into IznosRacun and takes the tax ID from
    ''' the lines.
    ''' </summary>
    Private Function PopuniFakturaArtikli() As Byte

        Using PokusajKonekcija As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                ' The guard stays set for the whole load, so the assignments below only store and
                ' notify. The percentage is not reset and is kept.
                _racunam = True
                _OdobrenjeIDPorez = -1
                OdobrenjePorez = 0
                OdobrenjeUkupno = 0
                OdobrenjePorez = 0
                OdobrenjeSveukupno = 0
                ' Every earlier line is dropped, including any the user added.
                m_Tablica.Rows.Clear()

                PokusajKonekcija.Open()

                Dim Sql As String = String.Empty
                Dim PokusajCommand As New SQLiteCommand(Sql, PokusajKonekcija)
                Dim PokusajReader As SQLiteDataReader

                ' Only the two invoice kinds have a Ukupno total. For delivery notes IznosRacun
                ' keeps its previous value.
                If _Temelj < 2 Then
                    Select Case _Temelj
                        Case 0
                            Sql = "SELECT Ukupno FROM Fakture WHERE ID = " & mFakturaTemelj.ToString
                        Case 1
                            Sql = "SELECT Ukupno FROM FaktureMalo WHERE ID = " & mFakturaTemelj.ToString
                    End Select
                    PokusajCommand.CommandText = Sql
                    Dim IznosRacun = PokusajCommand.ExecuteScalar
                    ' If no row is found, or the value cannot be converted, _IznosRacun keeps its
                    ' old value or becomes 0.
                    If IznosRacun IsNot Nothing Then
                        If IznosRacun.ToString.Length > 0 Then
                            Try
                                _IznosRacun = CDec(IznosRacun)
                            Catch ex As Exception
                                _IznosRacun = 0
                            End Try

                        End If
                    End If
                End If


                ' The price includes each unit's share of the line tax. Example: Cijena 10,
                ' poreziznos 5 and kolicina 2 give round(10 + round(2.5, 2), 2) = 12.5. The * 1.0
                ' makes SQLite divide as real numbers rather than integers.
                Sql = "SELECT IDArtikal, Sifra, Naziv, Mjera, Kolicina, CijenaNabava, round(Cijena + round(poreziznos * 1.0 / kolicina,2),2) AS Cijena, rbr, TBP, artikal, ID FROM "
                Select Case _Temelj
                    Case 0
                        Sql &= " FakturaArtikli WHERE IDFaktura = " & mFakturaTemelj.ToString
                    Case 1
                        Sql &= " FakturaArtikliMalo WHERE IDFaktura = " & mFakturaTemelj.ToString
                    Case 2
                        Sql &= " DostavnicaArtikli WHERE IDDostavnica = " & mFakturaTemelj.ToString
                    Case 3
                        Sql &= " DostavnicaMaloArtikli WHERE IDDostavnica = " & mFakturaTemelj.ToString
                End Select
                'nisu potrebni Normativi vec kolicina artikal IN (1,2) umjesto ArtikalVrsta = 1
                Sql &= " And artikal In (1, 2) ORDER BY rbr"
                PokusajCommand.CommandText = Sql
                ' CloseConnection closes the connection together with the reader. The Finally
                ' block closes it again for the error path.
                PokusajReader = PokusajCommand.ExecuteReader(CommandBehavior.CloseConnection)
                Dim Row As DataRow = Nothing
                With PokusajReader
                    While .Read
                        ' New rows get c = 0 from the column default, so they are left out of the
                        ' totals and of the save until c is set above zero.
                        Row = m_Tablica.NewRow
                        Row("IDArtikal") = PokusajReader("IDArtikal")
                        Row("Sifra") = PokusajReader("Sifra")
                        Row("Naziv") = PokusajReader("Naziv")
                        Row("Mjera") = PokusajReader("Mjera")
                        Row("Kolicina") = PokusajReader("Kolicina")
                        Row("NabCijena") = PokusajReader("CijenaNabava")
                        Row("Cijena") = PokusajReader("Cijena")
                        Row("rbr") = PokusajReader("rbr")
                        Row("ArtikalVrsta") = PokusajReader("artikal")
                        ' Keeps the source line's own ID. SpremiPovrat joins on it to copy that
                        ' line's component rows.
                        Row("IDArtikalTemelj") = PokusajReader("ID")

                        m_Tablica.Rows.Add(Row)
                        ' The credit's tax ID, and through it its rate, is taken from the first invoice
                        ' line that has one. Delivery-note lines never set it.
                        If _Temelj < 2 And _OdobrenjeIDPorez = -1 Then
                            If PokusajReader("TBP").ToString.Length > 0 Then
                                OdobrenjeIDPorez = CInt(PokusajReader("TBP"))
                            End If
                        End If
                    End While
                    .Close()
                End With
            Catch ex As Exception
            Finally
                ' Any exception above is caught and not reported. Tablica then holds the rows read
                ' up to that point.
                PokusajKonekcija.Close()
            End Try

            ' _racunam is still True here, so this assignment only stores the same value and
            ' raises PropertyChanged. No recalculation runs.
            If _OdobrenjePosto > 0 Then
                OdobrenjePosto = _OdobrenjePosto
            End If
            _racunam = False

            ' The visibility follows whether any source lines were found.
            If m_Tablica.Rows.Count > 0 Then
                PovratVidljiv = True
            Else
                PovratVidljiv = False
            End If

        End Using
    End Function
    ''' <summary>
    ''' The setter ignores its value, so the table instance created in InicijalizirajTablice is
    ''' always the one returned.
    ''' </summary>
    Public Property TablicaFakture As DataTable
        Get
            Return mTablicaFakture
        End Get
        Set(value As DataTable)

        End Set
    End Property
    Public Property Tablica As DataTable
        Get
            Return m_Tablica
        End Get
        Set(value As DataTable)

        End Set
    End Property
    Public Property Partner As Integer
        Get
            Return m_Partner
        End Get
        Set(value As Integer)
            ' Loads the document list as soon as a partner is set and a kind has already been
            ' chosen.
            m_Partner = value
            If m_Partner > -1 AndAlso _Temelj > -1 Then
                PopuniPartnerFakture()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Fills mTablicaFakture with the partner's documents of the current Temelj kind, ordered by
    ''' date. It builds a display number for each one according to the company numbering setting.
    ''' </summary>
    Private Function PopuniPartnerFakture() As Byte

        Using PokusajKonekcija As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                Dim Sql As String = String.Empty
                Dim PokusajCommand As SQLiteCommand
                Dim PokusajReader As SQLiteDataReader
                PokusajKonekcija.Open()
                ' Cleared before the query, so a failed query leaves the list empty.
                mTablicaFakture.Rows.Clear()
                ' The base query names Fakture. The Replace calls below depend on the spaces
                ' around " Fakture " to swap in the table for the other kinds.
                Sql = "Select ID, Broj, Datum, BrojDodatno FROM Fakture WHERE Partner = " & m_Partner.ToString & " ORDER BY Datum"
                Dim VidljivOdobrenje As Boolean = True

                Select Case _Temelj
                    Case 1
                        Sql = Sql.Replace(" Fakture ", " FaktureMalo ")
                    Case 2
                        VidljivOdobrenje = False
                        Sql = Sql.Replace(" Fakture ", " Dostavnice ")
                    Case 3
                        VidljivOdobrenje = False
                        Sql = Sql.Replace(" Fakture ", " DostavniceMalo ")
                End Select

                ' Only invoices offer a credit. Kinds 2 and 3 hide it.
                OdobrenjeVidljivo = VidljivOdobrenje
                PokusajCommand = New SQLiteCommand(Sql, PokusajKonekcija)
                PokusajReader = PokusajCommand.ExecuteReader(CommandBehavior.CloseConnection)
                Dim Row As DataRow = Nothing
                With PokusajReader
                    While .Read
                        Row = mTablicaFakture.NewRow
                        ' ID, Broj and Datum are copied by position. Column 3 gets the built
                        ' number, not BrojDodatno.
                        Row.Item(0) = .Item(0)
                        Row.Item(1) = .Item(1)
                        Row.Item(2) = .Item(2)
                        ' If the setting matches none of the three cases, column 3 stays null for
                        ' that row.
                        Select Case bOpcijeTvrtka.NumeriranjeRacuna
                            Case NumColNum.Broj_Godina
                                ' "00#" pads to at least three digits: Broj 7 gives "007/"
                                ' followed by the four-digit year, while Broj 1234 stays "1234/"
                                ' and the year.
                                Row.Item(3) = Format(.Item("Broj"), "00#") & "/" & Format(.Item("Datum"), "yyyy")
                            Case NumColNum.Godina_Mjesec_Broj
                                ' Year, a dash, the two-digit month and then the padded number,
                                ' with no separator before the number.
                                Row.Item(3) = Format(.Item("Datum"), "yyyy") & "-" & Format(.Item("Datum"), "MM") & Format(.Item("Broj"), "00#")
                            Case NumColNum.CustomString
                                ' An empty template falls back to the number/year form below.
                                If bOpcijeTvrtka.NumeriranjeCustomString.Length > 0 Then
                                    Dim t As String = bOpcijeTvrtka.NumeriranjeCustomString
                                    ' Longer tokens of one letter, such as <GG>, are not matched
                                    ' by the shorter replacement, because the closing bracket has
                                    ' to follow directly.
                                    t = t.Replace("<G>", Format(.Item("Datum"), "%y"))
                                    t = t.Replace("<GG>", Format(.Item("Datum"), "yy"))
                                    t = t.Replace("<GGG>", Format(.Item("Datum"), "yyy"))
                                    t = t.Replace("<GGGG>", Format(.Item("Datum"), "yyyy"))
                                    t = t.Replace("<M>", Format(.Item("Datum"), "%M"))
                                    t = t.Replace("<MM>", Format(.Item("Datum"), "MM"))
                                    t = t.Replace("<MMM>", Format(.Item("Datum"), "MMM"))
                                    t = t.Replace("<MMMM>", Format(.Item("Datum"), "MMMM"))
                                    'Dan
                                    t = t.Replace("<D>", Format(.Item("Datum"), "%d"))
                                    t = t.Replace("<DD>", Format(.Item("Datum"), "dd"))
                                    t = t.Replace("<DDD>", Format(.Item("Datum"), "ddd"))
                                    t = t.Replace("<DDDD>", Format(.Item("Datum"), "dddd"))
                                    'Broj
                                    t = t.Replace("<B>", .Item("Broj").ToString)
                                    ' A token made of n B letters, with n of at least two, pads
                                    ' the number to n digits. Example: for 7, <BBB> gives 007 and
                                    ' <BBBB> gives 0007. Token length is limited by the template
                                    ' length.
                                    For i As Integer = 1 To t.Length - 1
                                        Dim IM As String = "<"
                                        For ib As Integer = 0 To i
                                            IM &= "B"
                                        Next
                                        IM &= ">"
                                        Dim Formatiraj As String = String.Empty
                                        For ib As Integer = 0 To i - 1
                                            Formatiraj &= "0"
                                        Next
                                        Formatiraj &= "#"
                                        t = t.Replace(IM, Format(.Item("Broj"), Formatiraj))
                                    Next
                                    'Dodatno
                                    If Not IsDBNull(.Item("BrojDodatno")) Then
                                        t = t.Replace("<DODATNO>", .Item("BrojDodatno").ToString)
                                    End If
                                    Row.Item(3) = t
                                Else
                                    Row.Item(3) = Format(.Item("Broj"), "00#") & "/" & Format(.Item("Datum"), "yyyy")
                                End If
                        End Select
                        mTablicaFakture.Rows.Add(Row)
                    End While
                    .Close()
                End With
            Catch ex As Exception
            Finally
                PokusajKonekcija.Close()
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Changing the date after construction does not recompute Broj. NoviBroj is only called from
    ''' the constructors.
    ''' </summary>
    Public Property Datum As DateTime
        Get
            Return m_Datum
        End Get
        Set(value As DateTime)
            m_Datum = value
        End Set
    End Property
    Public Property Broj As Integer
        Get
            Return m_Broj
        End Get
        Set(value As Integer)
            m_Broj = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the sale total of the counted lines. The setter ignores its value.
    ''' </summary>
    Public Property Iznos As Decimal
        Get
            Return m_IznosProdaja
        End Get
        Set(value As Decimal)

        End Set
    End Property
    ''' <summary>
    ''' Builds the empty shapes of the three tables and attaches the total handler to the line
    ''' table. It must run before any loading, because every loader writes into these tables.
    ''' </summary>
    Private Function InicijalizirajTablice() As Byte

#Region "Tablica Artikli"
        m_Tablica = New DataTable
        With m_Tablica.Columns
            .Clear()
            .Add("IDArtikal", GetType(Integer))
            .Add("Sifra", GetType(String))
            .Add("Naziv", GetType(String))
            .Add("Mjera", GetType(Integer))
            .Add("Kolicina", GetType(Decimal))
            .Add("NabCijena", GetType(Decimal))
            .Add("Cijena", GetType(Decimal))
            ' Computed columns. For example, NabCijena 2.5 and Kolicina 4 give NabavaIznos 10. The
            ' totals handler sums these.
            .Add("NabavaIznos", GetType(Decimal), "NabCijena * Kolicina")
            .Add("ProdajaIznos", GetType(Decimal), "Cijena * Kolicina")
            .Add("rbr", GetType(Integer))
            ' Numbers new lines automatically. Loaded lines overwrite it with the stored rbr.
            .Item("rbr").AutoIncrement = True
            .Item("rbr").AutoIncrementStep = 1
            ' Lines with c above zero are the ones counted in the totals and saved by
            ' SpremiPovrat. Loaded lines get c = 1.
            .Add("c", GetType(Integer))
            .Add("ArtikalVrsta", GetType(Integer))
            .Add("IDArtikalTemelj", GetType(Integer))
            .Item("c").DefaultValue = 0
            .Item("IDArtikal").AllowDBNull = False
            .Item("Sifra").AllowDBNull = False
            .Item("Naziv").AllowDBNull = False
            .Item("Mjera").AllowDBNull = False
            .Item("Kolicina").AllowDBNull = False
            ' A line added without a quantity counts as one unit.
            .Item("Kolicina").DefaultValue = 1
            .Item("NabCijena").AllowDBNull = False
        End With
        'dodajem i sve one zbroje
        AddHandler m_Tablica.RowChanged, AddressOf m_TablaArtikli_RowChanged
        AddHandler m_Tablica.RowDeleted, AddressOf m_TablaArtikli_RowChanged

        mTablicaFakture = New DataTable
        With mTablicaFakture.Columns
            .Clear()
            .Add("ID", GetType(Integer))
            .Add("Broj", GetType(Integer))
            .Add("Datum", GetType(Date))
            ' Naziv holds the display number built in PopuniPartnerFakture.
            .Add("Naziv", GetType(String))
        End With

        _TablicaDatoteke = New DataTable("Datoteke")
        With _TablicaDatoteke.Columns
            .Add("ID", GetType(Integer))
            .Add("FileName", GetType(String))
            .Add("FilePath", GetType(String))
            ' If FilePath is null the whole bracketed part is null and ISNULL gives '', so a
            ' stored file shows only its name. A new file shows "name  (path)".
            .Add("DisplayName", GetType(String), "FileName + ISNULL('  (' + FilePath +')', '')")
        End With


#End Region
    End Function
    ''' <summary>
    ''' Sets m_Broj to one more than the highest return number in the calendar year of m_Datum, or
    ''' to 1 if that year has none. Errors are shown in a message box.
    ''' </summary>
    Private Function NoviBroj() As Byte

        Using PokusajKonekcija As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                PokusajKonekcija.Open()
                'Uzmi zadnju fakturu ove godine
                Dim NovaPovratnica As New SQLiteCommand("SELECT MAX(Broj) FROM PovratKupcima WHERE Datum >= " & Vratidatum(New Date(m_Datum.Year, 1, 1, 0, 0, 0), True, False) & " AND datum < " & Vratidatum(New Date(m_Datum.Year, 12, 31, 23, 59, 59), True, False), PokusajKonekcija)
                Dim jel = NovaPovratnica.ExecuteScalar
                ' MAX over no rows returns a single NULL, which arrives as DBNull, so numbering
                ' starts again at 1.
                If jel IsNot Nothing Then
                    If Not jel.Equals(DBNull.Value) Then
                        m_Broj = CInt(jel) + 1
                    Else
                        m_Broj = 1
                    End If
                Else
                    m_Broj = 1
                End If
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                PokusajKonekcija.Close()
            End Try
        End Using
    End Function
    ''' <summary>
    ''' True when another return in the current calendar year, taken from Now, already uses m_Broj.
    ''' On an error the message is shown and the result stays False.
    ''' </summary>
    Public Function BrojPostoji() As Boolean

        Using PokusajKonekcija As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                PokusajKonekcija.Open()
                'Uzmi zadnju fakturu ove godine
                Dim NovaPovratnica As New SQLiteCommand("SELECT COUNT(*) FROM PovratKupcima WHERE Datum >= " & Vratidatum(New Date(Now.Year, 1, 1, 0, 0, 0), True, False) & " AND datum < " & Vratidatum(New Date(Now.Year, 12, 31, 23, 59, 59), True, False) & " AND Broj = " & m_Broj.ToString, PokusajKonekcija)
                ' When editing, the record's own row is excluded, so keeping its number is not
                ' reported as a clash.
                If Uredi = 1 Then NovaPovratnica.CommandText &= " AND ID <> " & m_IDPovratnice.ToString
                Dim jel = NovaPovratnica.ExecuteScalar
                If jel IsNot Nothing Then
                    If Not jel.Equals(DBNull.Value) Then
                        If CInt(jel) > 0 Then
                            BrojPostoji = True
                        Else
                            BrojPostoji = False
                        End If
                    Else
                        BrojPostoji = False
                    End If
                Else
                    BrojPostoji = False
                End If
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                PokusajKonekcija.Close()
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Looks up an article in kGlavna.TablaArtikli by Sifra when JeSifra is 1, otherwise by Naziv.
    ''' It fills the ByRef outputs and returns the ID only when exactly one row matches. With zero
    ''' or several matches it returns 0 and leaves the outputs untouched.
    ''' </summary>
    Public Function TraziID(ByVal JeSifra As Integer, ByVal opis As String, ByRef VratiString As String, ByRef NabCijena As Decimal, ByRef MjeraID As Integer, ByRef Cijena As Decimal) As Integer
        Dim Uvjet As String
        If JeSifra = 1 Then
            ' Doubling single quotes keeps the DataTable filter valid for text such as O'Brien.
            Uvjet = "Sifra = '" & opis.Replace("'", "''") & "'"
        Else
            Uvjet = "Naziv = '" & opis.Replace("'", "''") & "'"
        End If
        ' If the company setting is on, inactive articles are also excluded.
        Dim r() = kGlavna.TablaArtikli.Select(IIf(bOpcijeTvrtka.ArtikliSamoAktivniUnos, Uvjet & " AND Aktivan = 1", Uvjet).ToString)
        If r.Length = 1 Then
            If JeSifra = 1 Then
                VratiString = r(0)("Naziv").ToString
            Else
                VratiString = r(0)("Sifra").ToString
            End If
            NabCijena = r(0)("NabCijena")
            MjeraID = r(0)("IDMjera")
            Cijena = r(0)("Cijena")
            TraziID = r(0)("ID")
        End If
    End Function
    ''' <summary>
    ''' Rebuilt on each SpremiPovrat call. It has one row per saved line together with the supplier
    ''' partner found for it.
    ''' </summary>
    Private _TablicaArtikliZaPovrat As DataTable
    Public Property TablicaArtikliZaPovrat As DataTable
        Get
            Return _TablicaArtikliZaPovrat
        End Get
        Set(value As DataTable)

        End Set
    End Property

    ''' <summary>
    ''' Distinct supplier partner IDs in the order first found. SpremiPovrat appends -1 when some
    ''' line had no supplier invoice.
    ''' </summary>
    Private _PartneriZaPovrat As Queue
    Public Property PartneriZaPovrat As Queue
        Get
            Return _PartneriZaPovrat
        End Get
        Set(value As Queue)

        End Set
    End Property

    Public ReadOnly Property IDPovratnice As Integer
        Get
            Return m_IDPovratnice
        End Get
    End Property
    ''' <summary>
    ''' Saves the return in one transaction. The steps are: header insert or update; undoing old
    ''' stock and deleting old lines when editing; inserting the counted lines and looking up their
    ''' suppliers; copying component rows; adding the stock back; and storing attachments.
    ''' indexiArtikli grows with every article ID touched, repeats included, for the caller to
    ''' recalculate.
    ''' </summary>
    Public Function SpremiPovrat(ByRef indexiArtikli() As Integer) As Boolean
        Dim VratiGresku As Integer, GreskaExec As String
        GreskaExec = String.Empty
        Dim ArtikliGreska As Boolean
        'Treba napuniti listu partnera u PartneriZaPovrat  koja se vraca u NovaPovratProdaja za prikaz ostaloga posla
        Dim transakcija As SQLite.SQLiteTransaction = Nothing
        Dim unutarnjibrojac As Integer = 0
        Dim Obrada() As DataRow = Nothing
        ' Both outputs are replaced on every call, so results of an earlier save are lost even if
        ' this one fails.
        _PartneriZaPovrat = New Queue
        _TablicaArtikliZaPovrat = New DataTable
        With _TablicaArtikliZaPovrat.Columns
            .Add("IDArtikal", GetType(Integer))
            .Add("Sifra", GetType(String))
            .Add("Naziv", GetType(String))
            .Add("Mjera", GetType(Integer))
            .Add("Kolicina", GetType(Decimal))
            .Add("NabCijena", GetType(Decimal))
            .Add("Cijena", GetType(Decimal))
            .Add("IDPartner", GetType(Integer))
            .Add("rbr", GetType(Integer))
            .Item("rbr").AutoIncrement = True
        End With

        Using PokusajKonekcija As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                'Prvo upis zaglavlja 
                'imam Uredi dim za provjeru 0-novi 1-uredi
                Obrada = m_Tablica.Select("c > 0")

                PokusajKonekcija.Open()
                ' Every command below joins this transaction, so a failure anywhere rolls back the
                ' header, lines, stock and attachments together.
                transakcija = PokusajKonekcija.BeginTransaction()




                Dim Pokusaj As New SQLiteCommand(String.Empty, PokusajKonekcija)
                If Uredi = 0 Or Uredi = 2 Then
                    Pokusaj.CommandText = "INSERT INTO PovratKupcima (Broj, Datum, Partner, ProdajaUkupno, NabavaUkupno, storno, IDFaktura, BrojFaktura, DatumFaktura, Temelj, Posto, Ukupno, Porez, Sveukupno, IDPorez, RacunUkupno, IDOperater) " &
                                "VALUES ( @Broj, @Datum, @Partner, @ProdajaUkupno, @NabavaUkupno, 0, @IDFakture, @BrojFakture, @DatumFakture, @Temelj, @Posto, @Ukupno, @Porez, @Sveukupno, @IDPorez, @RacunUkupno, @IDOperater);" &
                                    "SELECT last_insert_rowid()"
                Else
                    Pokusaj.CommandText = "UPDATE PovratKupcima SET Broj = @Broj, Datum = @Datum, Partner = @Partner, ProdajaUkupno = @ProdajaUkupno, NabavaUkupno = @NabavaUkupno, " &
                    "storno = 0, IDFaktura = @IDFakture, BrojFaktura = @BrojFakture, DatumFaktura = @DatumFakture, Temelj = @Temelj, Posto=@Posto, Ukupno=@Ukupno, Porez=@Porez, Sveukupno=@Sveukupno, " &
                    "IDPorez=@IDPorez, RacunUkupno=@RacunUkupno WHERE ID = @ID"
                End If

                Pokusaj.Transaction = transakcija
                Dim DatFaktr As Date
                ' The source date comes from mTablicaFakture. The chosen ID must be in that list,
                ' or the lookup throws and the save rolls back.
                If mFakturaTemelj > -1 Then
                    DatFaktr = CDate(mTablicaFakture.Select("ID = " & mFakturaTemelj.ToString, String.Empty)(0)("Datum"))
                Else
                    DatFaktr = Nothing
                End If

                Dim jel As Object, Citaj As SQLiteDataReader
                With Pokusaj.Parameters
                    .Clear()
                    If Uredi = 1 Then .AddWithValue("@ID", m_IDPovratnice)
                    .AddWithValue("@Broj", m_Broj)
                    .AddWithValue("@Datum", m_Datum)
                    .AddWithValue("@Partner", m_Partner)
                    .AddWithValue("@NabavaUkupno", m_IznosNabava)
                    .AddWithValue("@ProdajaUkupno", m_IznosProdaja)
                    .AddWithValue("@IDFakture", mFakturaTemelj)
                    ' The stored document number comes from DajBrojRacuna for this ID and kind.
                    .AddWithValue("@BrojFakture", kGlavna.DajBrojRacuna(mFakturaTemelj, _Temelj))
                    .AddWithValue("@DatumFakture", DatFaktr)
                    .AddWithValue("@Temelj", _Temelj)

                    .AddWithValue("@Posto", OdobrenjePosto)
                    .AddWithValue("@Ukupno", OdobrenjeUkupno)
                    .AddWithValue("@Porez", OdobrenjePorez)
                    .AddWithValue("@Sveukupno", OdobrenjeSveukupno)
                    .AddWithValue("@IDPorez", OdobrenjeIDPorez)
                    .AddWithValue("@RacunUkupno", _IznosRacun)
                    ' -1 is stored when no operator is logged in.
                    .AddWithValue("@IDOperater", If(bTrenutniOperater Is Nothing, -1, bTrenutniOperater.IDOperater))

                    If Uredi = 0 Or Uredi = 2 Then
                        ' The trailing SELECT last_insert_rowid() returns the new header's ID.
                        ' That ID becomes m_IDPovratnice and is used by every later statement.
                        jel = Pokusaj.ExecuteScalar
                        If jel IsNot Nothing AndAlso Not jel.Equals(DBNull.Value) Then
                            'daj mi Broj id-a
                            m_IDPovratnice = jel
                            VratiGresku = 1
                        Else
                            Throw New Exception("Unos povratnice nije uspio !!!")
                        End If
                    Else
                        ' The number of updated rows. The old lines are undone only if exactly one
                        ' header row was updated.
                        VratiGresku = Pokusaj.ExecuteNonQuery
                    End If

                    'Ovdje obradi artikle i id od artikla koje treba vratiti u listu za recalculate
                    '1) ako je update povratne matice onda vrati stanje koje je bio iza unešeni artikli
                    If VratiGresku = 1 And Uredi = 1 Then
                        Pokusaj.CommandText = "UPDATE Artikli SET Kolicina = Kolicina - (SELECT SUM(Kolicina) FROM PovratKupciArtikli WHERE IDPovrat = " & m_IDPovratnice.ToString & " and ArtikalVrsta = 1 AND IDArtikal = Artikli.ID) " &
                                                    "WHERE ID IN (SELECT IDArtikal FROM PovratKupciArtikli WHERE IDPovrat = " & m_IDPovratnice.ToString & " and ArtikalVrsta = 1)"
                        Pokusaj.ExecuteNonQuery()

                        'prvo maknem kolicinu od normativa
                        Pokusaj.CommandText = "UPDATE Artikli SET Kolicina = Kolicina - (SELECT SUM(pka.Kolicina * pkan.Kolicina) FROM PovratKupciArtikli pka JOIN PovratKupciArtikliNormativ pkan ON pka.ID = pkan.IDPovratArtikal WHERE IDPovrat = " & m_IDPovratnice.ToString & " and ArtikalVrsta = 2 AND pkan.IDArtikal = Artikli.ID) " &
                                                        "WHERE ID IN (SELECT pkan.IDArtikal FROM PovratKupciArtikli pka JOIN PovratKupciArtikliNormativ pkan ON pka.ID = pkan.IDPovratArtikal WHERE IDPovrat = " & m_IDPovratnice.ToString & " and ArtikalVrsta = 2)"

                        ' Components of ArtikalVrsta 2 lines lose line quantity times component
                        ' quantity. For example, 3 units with 2 of a component per unit remove 6.
                        Pokusaj.ExecuteNonQuery()

                        'dohvati listu artikala povrata te ih vrati u listu
                        Pokusaj.CommandText = "SELECT IDArtikal FROM PovratKupciArtikli WHERE IDPovrat = @ID and ArtikalVrsta = 1 
                                            union
                                            SELECT pkan.IDArtikal FROM PovratKupciArtikli pka JOIN PovratKupciArtikliNormativ pkan ON pka.ID = pkan.IDPovratArtikal WHERE IDPovrat = @ID and ArtikalVrsta = 2"
                        ' The articles of the old lines are reported too, so their stock is
                        ' recalculated even if they are not in the new lines.
                        Citaj = Pokusaj.ExecuteReader()
                        With Citaj
                            Do While .Read
                                ReDim Preserve indexiArtikli(unutarnjibrojac)
                                indexiArtikli.SetValue(CInt(.Item(0)), unutarnjibrojac)
                                unutarnjibrojac += 1
                            Loop
                            .Close()
                        End With

                        ' Component rows are deleted first, because they are found through the IDs
                        ' of the lines deleted next.
                        Pokusaj.CommandText = "DELETE FROM PovratKupciArtikliNormativ WHERE IDPovratArtikal IN ( SELECT ID FROM PovratKupciArtikli WHERE IDPovrat = " & m_IDPovratnice.ToString & ")"
                        Pokusaj.ExecuteNonQuery()
                        Pokusaj.CommandText = "DELETE FROM PovratKupciArtikli WHERE IDPovrat = " & m_IDPovratnice.ToString
                        Pokusaj.ExecuteNonQuery()
                    End If
                End With

                'direktno spremi pocetak za FakturaArtikli i FakturaNormativ za kupca s povratom

                'prvi je up za FakturaArtikli OK

                With Pokusaj.Parameters
                    .Clear()
                    ' Declared once and only given new values for each line in the loop below.
                    .Add("@IDArtikal", DbType.Int32)
                    .Add("@IDPovrat", DbType.Int32)
                    .Add("@Sifra", DbType.String)
                    .Add("@Naziv", DbType.String)
                    .Add("@Mjera", DbType.Int32)
                    .Add("@NabCijena", DbType.Decimal)
                    .Add("@ProdCijena", DbType.Decimal)
                    .Add("@Kolicina", DbType.Decimal)
                    .Add("@ArtikalVrsta", DbType.Int32)
                    .Add("@IDArtikalTemelj", DbType.Int32)
                    .Add("@rbr", DbType.Int32)
                    .AddWithValue("@Datum", m_Datum)

                End With

                Dim i As Integer
                'Obrada sadrzi samo one koji ostaju pa na temelju toga bira
                With Pokusaj
                    ' Only lines with c > 0 are handled here. Each is inserted, reported in
                    ' indexiArtikli and given a supplier partner.
                    For i = 0 To Obrada.Length - 1
                        With .Parameters
                            .Item("@IDArtikal").Value = Obrada(i).Item("IDArtikal")
                            .Item("@IDPovrat").Value = m_IDPovratnice
                            .Item("@Sifra").Value = Obrada(i).Item("Sifra")
                            .Item("@Naziv").Value = Obrada(i).Item("Naziv")
                            .Item("@Mjera").Value = Obrada(i).Item("Mjera")
                            .Item("@NabCijena").Value = Obrada(i).Item("NabCijena")
                            .Item("@ProdCijena").Value = Obrada(i).Item("Cijena")
                            .Item("@Kolicina").Value = Obrada(i).Item("Kolicina")
                            .Item("@ArtikalVrsta").Value = Obrada(i).Item("ArtikalVrsta")
                            .Item("@IDArtikalTemelj").Value = Obrada(i).Item("IDArtikalTemelj")
                            .Item("@rbr").Value = Obrada(i).Item("rbr")
                        End With

                        ReDim Preserve indexiArtikli(unutarnjibrojac)
                        indexiArtikli.SetValue(CInt(Obrada(i)!IDArtikal), unutarnjibrojac)
                        unutarnjibrojac += 1

                        .CommandText = "INSERT INTO PovratKupciArtikli (IDArtikal, IDPovrat, Sifra, Naziv, Mjera, NabCijena, ProdCijena, Kolicina, rbr, ArtikalVrsta, IDArtikalTemelj) " &
                                        "VALUES (@IDArtikal, @IDPovrat, @Sifra, @Naziv, @Mjera, @NabCijena, @ProdCijena, @Kolicina, @rbr, @ArtikalVrsta, @IDArtikalTemelj)"
                        .ExecuteNonQuery()

                        ''Nadjem prvu veću ili zadnju za dohvatiti Partnera da bi radili popis
                        .CommandText = "SELECT Partner FROM UFakture LEFT OUTER JOIN UFaktureArtikli ON UFakture.ID = IDUFaktura WHERE IDArtikal = @IDArtikal AND Datum <= @Datum ORDER BY Datum DESC"


                        Dim Partner
                        ' The latest supplier invoice on or before the return date that contains
                        ' the article. SingleRow keeps only that first row.
                        Citaj = .ExecuteReader(CommandBehavior.SingleRow)
                        If Citaj.Read Then
                            If Citaj.IsDBNull(0) Then
                                ArtikliGreska = True
                                Partner = -1
                            Else
                                Partner = Citaj.Item(0)
                                ' Each partner is queued once. Boxed integers compare by value in
                                ' Contains.
                                If Not _PartneriZaPovrat.Contains(Partner) Then _PartneriZaPovrat.Enqueue(Partner)
                            End If
                        Else
                            ArtikliGreska = True 'artikl nema podatka o ucitavanju niti jedne fakture kupca a to je veoma cudno
                            Partner = -1 ' ignorirat ga kao da nema partnera 
                        End If

                        ' The rbr column numbers these rows automatically. Partner is -1 when no
                        ' supplier invoice was found.
                        _TablicaArtikliZaPovrat.Rows.Add(Obrada(i).Item("IDArtikal"), Obrada(i).Item("Sifra"), Obrada(i).Item("Naziv"), Obrada(i).Item("Mjera"), Obrada(i).Item("Kolicina"), Obrada(i).Item("NabCijena"), Obrada(i).Item("Cijena"), Partner)

                        Citaj.Close()

                    Next

                    'E sad dio s Normativima
                End With

                With Pokusaj
                    ' Copies the components of each ArtikalVrsta 2 line from the source document's
                    ' component table, matched through IDArtikalTemelj. The placeholders are
                    ' filled for the Temelj kind below.
                    .CommandText = "INSERT INTO PovratKupciArtikliNormativ (IDPovratArtikal, IDArtikal, Kolicina)
                                            SELECT PKA.ID, FA.IDArtikal, FA.Kolicina
                                            FROM PovratKupciArtikli PKA JOIN <IME_TABLICE> FA ON PKA.IDArtikalTemelj = FA.<IME_POLJE_ARTIKAL> AND <IME_POLJE> = " & mFakturaTemelj.ToString & " AND Artikal = 1
                                            WHERE PKA.IDPovrat = " & m_IDPovratnice.ToString & " AND ArtikalVrsta = 2 "
                    'fatura artikli table settings
                    Select Case _Temelj
                        Case 0
                            .CommandText = .CommandText.Replace("<IME_TABLICE>", "FakturaNormativ").Replace("<IME_POLJE>", "IDFaktura").Replace("<IME_POLJE_ARTIKAL>", "IDFakturaArtikli")
                        Case 1
                            .CommandText = .CommandText.Replace("<IME_TABLICE>", "FakturaMaloNormativ").Replace("<IME_POLJE>", "IDFaktura").Replace("<IME_POLJE_ARTIKAL>", "IDFakturaArtikli")
                        Case 2
                            .CommandText = .CommandText.Replace("<IME_TABLICE>", "DostavnicaNormativ").Replace("<IME_POLJE>", "IDDostavnica").Replace("<IME_POLJE_ARTIKAL>", "IDDostavnicaArtikli")
                        Case 3
                            .CommandText = .CommandText.Replace("<IME_TABLICE>", "DostavnicaMaloNormativ").Replace("<IME_POLJE>", "IDDostavnica").Replace("<IME_POLJE_ARTIKAL>", "IDDostavnicaArtikli")

                    End Select

                    ' Runs only after all lines are inserted, because it reads their new IDs from
                    ' PovratKupciArtikli.
                    .ExecuteNonQuery()

                    ' Adds the returned quantities back to stock, the reverse of the undo done
                    ' earlier when editing.
                    .CommandText = "UPDATE Artikli SET Kolicina = Kolicina + (SELECT SUM(Kolicina) FROM PovratKupciArtikli WHERE IDPovrat = " & m_IDPovratnice.ToString & " and ArtikalVrsta = 1 AND IDArtikal = Artikli.ID) " &
                        "WHERE ID IN (SELECT IDArtikal FROM PovratKupciArtikli WHERE IDPovrat = " & m_IDPovratnice.ToString & " and ArtikalVrsta = 1)"
                    .ExecuteNonQuery()

                    'najprije povećam kolicinu svih uključenih normativa
                    .CommandText = "UPDATE Artikli SET Kolicina = Kolicina + (SELECT SUM(pka.Kolicina * pkan.Kolicina) FROM PovratKupciArtikli pka JOIN PovratKupciArtikliNormativ pkan ON pka.ID = pkan.IDPovratArtikal WHERE IDPovrat = " & m_IDPovratnice.ToString & " and ArtikalVrsta = 2 AND pkan.IDArtikal = Artikli.ID) " &
                        "WHERE ID IN (SELECT pkan.IDArtikal FROM PovratKupciArtikli pka JOIN PovratKupciArtikliNormativ pkan ON pka.ID = pkan.IDPovratArtikal WHERE IDPovrat = " & m_IDPovratnice.ToString & " and ArtikalVrsta = 2)"
                    ' For components the added amount is line quantity times component quantity,
                    ' for example 3 × 2 = 6.
                    .ExecuteNonQuery()

                    'dohvati listu artikala povrata te ih vrati u listu
                    .CommandText = "SELECT IDArtikal FROM PovratKupciArtikli WHERE IDPovrat = " & m_IDPovratnice.ToString & " and ArtikalVrsta = 1 
                                            union
                                            SELECT pkan.IDArtikal FROM PovratKupciArtikli pka JOIN PovratKupciArtikliNormativ pkan ON pka.ID = pkan.IDPovratArtikal WHERE IDPovrat = " & m_IDPovratnice.ToString & " and ArtikalVrsta = 2"

                    ' The articles are reported again after the components are stored, because
                    ' component articles can only be found now.
                    Dim qe As SQLiteDataReader = .ExecuteReader()

                    With qe
                        Do While .Read
                            ReDim Preserve indexiArtikli(unutarnjibrojac)
                            indexiArtikli.SetValue(CInt(.Item(0)), unutarnjibrojac)
                            unutarnjibrojac += 1
                        Loop
                        .Close()
                    End With


                    ' When editing, stored attachments that are no longer in TablicaDatoteke are
                    ' deleted. An empty table, or one without saved IDs, removes all of them.
                    If Uredi = 1 Then
                        If _TablicaDatoteke.Rows.Count = 0 Then
                            .CommandText = "DELETE FROM PovratKupcimaPrivitci WHERE IDPovrat = " & m_IDPovratnice.ToString
                            .ExecuteNonQuery()
                        Else
                            Obrada = _TablicaDatoteke.Select("ID IS NOT NULL")
                            If Obrada.Length = 0 Then
                                .CommandText = "DELETE FROM PovratKupcimaPrivitci WHERE IDPovrat = " & m_IDPovratnice.ToString
                                .ExecuteNonQuery()
                            Else
                                ' Builds a list such as (3,5) of the IDs to keep.
                                Dim sbObrada As String = "("
                                Dim vecDodan As Boolean
                                For i = 0 To Obrada.Length - 1
                                    If vecDodan Then
                                        sbObrada &= "," & Obrada(i).Item("ID").ToString
                                    Else
                                        sbObrada &= Obrada(i).Item("ID").ToString
                                        vecDodan = True
                                    End If
                                Next
                                sbObrada &= ")"
                                .CommandText = "DELETE FROM PovratKupcimaPrivitci WHERE IDPovrat = " & m_IDPovratnice.ToString & " AND ID NOT IN " & sbObrada
                                .ExecuteNonQuery()
                            End If
                        End If
                    End If

                    ' Rows with a null ID are new files. They are read from disk and stored as
                    ' Base64 text.
                    Obrada = _TablicaDatoteke.Select("ID IS NULL")
                    If Obrada.Length > 0 Then
                        .Parameters.Clear()
                        .Parameters.AddWithValue("@IDFaktura", m_IDPovratnice)
                        .Parameters.Add("@FileName", DbType.String)
                        .Parameters.Add("@File", DbType.String)
                        .CommandText = "INSERT INTO PovratKupcimaPrivitci(IDPovrat,[FileName], [File]) VALUES (@IDFaktura, @FileName, @File)"
                        Dim FileUPorukom As String
                        Dim Stream As FileStream = Nothing
                        Dim memory() As Byte
                        For unutarnjibrojac = 0 To Obrada.Length - 1
                            ' A path that no longer exists is skipped without an error.
                            If System.IO.File.Exists(Obrada(unutarnjibrojac).Item("FilePath").ToString) Then
                                FileUPorukom = String.Empty
                                Try
                                    Stream = New FileStream(Obrada(unutarnjibrojac).Item("FilePath").ToString, FileMode.Open, FileAccess.Read)
                                    ' ReDim with Length makes an array one byte longer than the
                                    ' file. Only the bytes actually read are encoded.
                                    ReDim memory(Stream.Length)
                                    Dim read As Long = Stream.Read(memory, 0, Stream.Length)
                                    Stream.Close()
                                    FileUPorukom = Convert.ToBase64String(memory, 0, CInt(read))
                                    .Parameters.Item("@FileName").Value = Obrada(unutarnjibrojac).Item("FileName").ToString
                                    .Parameters.Item("@File").Value = FileUPorukom
                                    .ExecuteNonQuery()
                                Catch ex As Exception
                                    ' A read or insert error is rethrown, so the outer Catch rolls
                                    ' back the whole save.
                                    Throw
                                Finally
                                    If Stream IsNot Nothing Then Stream.Close()
                                End Try
                            Else
                                'nista  taj nisam nasao
                            End If
                        Next
                    End If
                    ' Committed only after every step above has succeeded.
                    transakcija.Commit()
                End With
                ' -1 is queued after the commit, so the caller can tell that at least one line had
                ' no supplier partner.
                If ArtikliGreska Then
                    'greska javi toline da je artikl
                    _PartneriZaPovrat.Enqueue(-1)
                End If
                SpremiPovrat = True
            Catch ex As Exception
                ' Everything written in this call is undone. A new return's ID is set back to -1;
                ' an edited return keeps its ID, so the next save updates it again.
                If transakcija IsNot Nothing Then transakcija.Rollback()
                SpremiPovrat = False
                If Uredi <> 1 Then m_IDPovratnice = -1
                GreskaExec = ex.Message
            Finally
                PokusajKonekcija.Close()
            End Try
        End Using

        ' The error message is shown after the connection is closed and the rollback has run.
        If SpremiPovrat = False Then MsgBox("Opis greške :" & vbNewLine & GreskaExec, MsgBoxStyle.Critical, "Spremanje povratnice - Greška")
    End Function
    ''' <summary>
    ''' Recomputes both totals from the counted lines. It is skipped while mjenjam is set, and
    ''' UcitajPonudu calls it once after loading.
    ''' </summary>
    Private Sub m_TablaArtikli_RowChanged(ByVal sender As System.Object, ByVal e As System.Data.DataRowChangeEventArgs)
        If mjenjam = False Then
            Try
                ' Compute returns DBNull when no line matches. Converting that to Decimal throws,
                ' and the catch turns it into 0.
                m_IznosNabava = m_Tablica.Compute("SUM(NabavaIznos)", "NabavaIznos IS NOT NULL AND c > 0")
            Catch ex As Exception
                m_IznosNabava = 0
            End Try
            Try
                m_IznosProdaja = m_Tablica.Compute("SUM(ProdajaIznos)", "ProdajaIznos IS NOT NULL AND c > 0")
            Catch ex As Exception
                m_IznosProdaja = 0
            End Try
        End If
    End Sub
    Private disposedValue As Boolean = False        ' To detect redundant calls
    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Disposes the line table only once. Further calls just keep the flag set.
        If Not Me.disposedValue Then
            m_Tablica.Dispose()
        End If
        Me.disposedValue = True
    End Sub
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' Loads a stored return into edit mode. It reads the header into the fields, rebuilds the
    ''' partner's document list, then fills the lines and attachment names. The totals are computed
    ''' once at the end.
    ''' </summary>
    Public Function UcitajPonudu(ByVal ID_Fakture As Integer) As Integer
        Uredi = 1
        m_IDPovratnice = ID_Fakture
        Using PokusajKonekcija As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            'Koristim mjenjam zato sto se popunjavanjem tablice okida sub itemchange koji onda ponovo računa za podatke za sve artikle u listi
            Try

                ' Blocks the row handler and the FakturaTemelj loader while lines are added.
                mjenjam = True
                PokusajKonekcija.Open()
                Dim Jeli As String = String.Empty
                Dim Pokusaj As New SQLiteCommand("SELECT Datum, Broj, Partner, IDFaktura, Temelj, Posto, Ukupno, Porez, Sveukupno, IDPorez, RacunUkupno  FROM PovratKupcima WHERE ID = @ID", PokusajKonekcija)
                Pokusaj.Parameters.AddWithValue("@ID", m_IDPovratnice)
                Dim Ucitaj As SQLiteDataReader = Pokusaj.ExecuteReader(CommandBehavior.SingleRow)
                Dim Row As DataRow = Nothing
                If Ucitaj.Read Then
                    With Ucitaj
                        m_Datum = .GetDateTime(.GetOrdinal("Datum"))
                        m_Broj = .GetInt32(.GetOrdinal("Broj"))
                        m_Partner = .GetInt32(.GetOrdinal("Partner"))
                        _Temelj = .GetInt32(.GetOrdinal("Temelj"))
                        ' m_Partner and _Temelj are set first because PopuniPartnerFakture reads
                        ' them. The list must be filled so that the source date can be looked up
                        ' when saving.
                        PopuniPartnerFakture()
                        ' Set as a field so the stored lines are not replaced by a fresh copy from
                        ' the source document.
                        mFakturaTemelj = .GetInt32(.GetOrdinal("IDFaktura"))
                        ' The credit values go straight into the fields, so the stored amounts are
                        ' kept as they are and not recomputed by the setters.
                        _OdobrenjePosto = .GetDecimal(.GetOrdinal("Posto"))
                        _OdobrenjeUkupno = .GetDecimal(.GetOrdinal("Ukupno"))
                        _OdobrenjePorez = CDec(.GetDecimal(.GetOrdinal("Porez")))
                        _OdobrenjeSveukupno = .GetDecimal(.GetOrdinal("Sveukupno"))
                        _OdobrenjeIDPorez = .GetInt32(.GetOrdinal("IDPorez"))
                        _PorezPosto = kGlavna.DajPorezStopa(_OdobrenjeIDPorez)
                        _IznosRacun = .GetDecimal(.GetOrdinal("RacunUkupno"))
                    End With
                End If
                ' Can only switch the credit section on, and only without a notification.
                ' PopuniPartnerFakture has already set it from Temelj.
                If _OdobrenjePosto <> 0 And _OdobrenjeIDPorez > -1 And _OdobrenjeSveukupno <> 0 Then _OdobrenjeVidljivo = True

                Ucitaj.Close()
                'Ovdje nastavi popunjavati s artiklima i tako
                Pokusaj.CommandText = "SELECT IDArtikal, Sifra, Naziv, Mjera, NabCijena, ProdCijena, Kolicina, rbr, ArtikalVrsta, IDArtikalTemelj FROM PovratKupciArtikli WHERE IDPovrat = @ID ORDER BY rbr"
                Ucitaj = Pokusaj.ExecuteReader
                Row = Nothing
                With Ucitaj
                    Do While .Read
                        Row = m_Tablica.NewRow
                        Row("IDArtikal") = .Item("IDArtikal")
                        Row("Sifra") = .Item("Sifra")
                        Row("Naziv") = .Item("Naziv")
                        Row("Mjera") = .Item("Mjera")
                        Row("NabCijena") = .Item("NabCijena")
                        Row("Cijena") = .Item("ProdCijena")
                        Row("Kolicina") = .Item("Kolicina")
                        Row("rbr") = .Item("rbr")
                        Row("ArtikalVrsta") = .Item("ArtikalVrsta")
                        Row("IDArtikalTemelj") = .Item("IDArtikalTemelj")
                        ' Stored lines are all counted, so they reappear in the totals and in the
                        ' next save.
                        Row("c") = 1
                        m_Tablica.Rows.Add(Row)
                    Loop
                    .Close()
                End With
                If m_Tablica.Rows.Count > 0 Then
                    ' Set as a field, so no PropertyChanged is raised for it.
                    _PovratVidljiv = True
                End If

                Pokusaj.CommandText = "SELECT ID, [FileName] FROM PovratKupcimaPrivitci WHERE IDPovrat = " & m_IDPovratnice.ToString
                Ucitaj = Pokusaj.ExecuteReader(CommandBehavior.CloseConnection)
                With Ucitaj
                    Do While .Read
                        Row = _TablicaDatoteke.NewRow
                        ' Only ID and FileName are loaded. FilePath stays null, so DisplayName
                        ' shows the name alone, and SpremiPovrat does not insert these rows again.
                        Row(0) = .Item(0)
                        Row(1) = .Item(1)
                        _TablicaDatoteke.Rows.Add(Row)
                    Loop
                    .Close()
                End With

            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                mjenjam = False
                ' Runs after mjenjam is cleared, so the totals cover every loaded line even when
                ' loading stopped partway.
                m_TablaArtikli_RowChanged(Nothing, New System.Data.DataRowChangeEventArgs(Nothing, DataRowAction.Add))
            End Try
        End Using
    End Function
    ''' <summary>
    ''' New empty return: today's date and the next number for this year. Uredi stays 0, so saving
    ''' inserts.
    ''' </summary>
    Public Sub New()
        'postavi datume
        m_Datum = Now
        'Broj( dohvatiti broj) - ovo izvana u konstruktor
        NoviBroj()
        InicijalizirajTablice()
    End Sub
    Public Sub New(ByVal ID As Integer)
        ' Set before the tables exist, so no handler or loader reacts while UcitajPonudu fills
        ' them.
        mjenjam = True 'da mi ne prati tablicu dok puna
        InicijalizirajTablice()
        'izvedi sve detalje iz DB i napuni ADP i datume
        UcitajPonudu(ID)
    End Sub
    ''' <summary>
    ''' New return built from a source document. sustav is the Temelj kind, and Uredi 2 makes saving
    ''' insert a new record.
    ''' </summary>
    Public Sub New(ByVal IDPartner As Integer, ByVal idfaktura As Integer, ByVal sustav As Integer)
        Uredi = 2
        'postavi datume
        m_Datum = Now
        'Broj( dohvatiti broj) - ovo izvana u konstruktor
        NoviBroj()
        'Odaberi ga ovdje
        InicijalizirajTablice()
        ' _Temelj is set before Partner, so the Partner setter loads the document list.
        ' FakturaTemelj then loads the lines unless idfaktura is -1.
        _Temelj = sustav
        Me.Partner = IDPartner
        Me.FakturaTemelj = idfaktura
    End Sub
    ' Notifies the property value change.
    Public Sub NotifyPropertyChanged(ByVal info As String)
        ' Raises PropertyChanged with the given name. Bound views refresh only the property with
        ' that name.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    ' The PropertyChanged event.
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
