Imports System.Data.SQLite
Imports Tipovi.Class1
Partial Public Class Printanje
    Implements IDisposable

    ''' <summary>
    ''' Numeric kind selector exposed through Vrsta; the code here only stores and returns it.
    ''' </summary>
    Private mVrsta As Integer
    ''' <summary>
    ''' Header table with one row per invoice, rebuilt with a fresh schema on every IzlazniRacuni
    ''' call.
    ''' </summary>
    Private mTablica As DataTable
    ''' <summary>
    ''' Invoice line-item table. Its ID column is the key PopuniArtikliDodatno uses to attach the
    ''' ten extra values to each line.
    ''' </summary>
    Private mTablicaArtikli As DataTable
    ''' <summary>
    ''' Per-invoice tax summary named "Porezi". It holds a base and a tax amount per IDPorez and
    ''' links to the headers through IDFakture.
    ''' </summary>
    Private mTablicaArtikli1 As DataTable

    Private mTablicaArtikli2 As DataTable

    Private _TablicaNormativi As DataTable
    Private _TablicaNormativiArtikli As DataTable

    ''' <summary>
    ''' Selection of invoice indexes passed to IzlazniRacuni and kept for the fill step that
    ''' follows.
    ''' </summary>
    Private mIndexi As Integer()

    ''' <summary>
    ''' This flag and _IspisUOsnovnojValuti below keep the base-language and base-currency print
    ''' options given to IzlazniRacuni.
    ''' </summary>
    Private _IspisUOsnovnomJeziku As Boolean

    Private _IspisUOsnovnojValuti As Boolean

    Private _TablicaArtikliDodatno As DataTable

    Private _StrPartneriDugujeFilter As String

    Private _DatumOd As Date

    Private _datumDo As Date

    Private _SviZapisi As Boolean

    Private _fifo As Boolean

    Private _Sustav As Integer

    Private _JeExcel As Boolean

    Private b_fifo As Byte


    Private _FilterPlacanje As Integer

    Private m_KnjiznaOdobrenja As Boolean

    Private m_DatumIzrade As Byte

    Private _VrstaDokumenta As Integer

    Private _OpcijaNabavnaCijena As Integer

    Private _UkljuciPorez As Boolean

    Private _Razvrstaj As Boolean


    Public ReadOnly Property DatumOd As Date
        Get
            Return Me._DatumOd
        End Get
    End Property

    Public ReadOnly Property DatumDo As Date
        Get
            Return Me._datumDo
        End Get
    End Property

    Public Property Vrsta() As Integer
        Get
            Return mVrsta
        End Get
        Set(value As Integer)
            mVrsta = value
        End Set
    End Property

    Public Property Tablica() As DataTable
        Get
            Return mTablica
        End Get
        Set(value As DataTable)
            mTablica = value
        End Set
    End Property

    Public Property TablicaNormativiArtikli As DataTable
        Get
            Return _TablicaNormativiArtikli
        End Get
        Set(value As DataTable)

        End Set
    End Property

    Public Property TablicaNormativi As DataTable
        Get
            Return _TablicaNormativi
        End Get
        Set(value As DataTable)

        End Set
    End Property

    Public Property TablicaArtikli() As DataTable
        Get
            Return mTablicaArtikli
        End Get
        Set(value As DataTable)
            mTablicaArtikli = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the "Porezi" tax table that InicijalizirajIzlazniRacuni creates.
    ''' </summary>
    Public Property TablicaArtikli1() As DataTable
        Get
            Return mTablicaArtikli1
        End Get
        Set(value As DataTable)

        End Set
    End Property

    Public Property TablicaArtikliDodatno As DataTable
        Get
            Return _TablicaArtikliDodatno
        End Get
        Set(value As DataTable)
            _TablicaArtikliDodatno = value
        End Set
    End Property

    ''' <summary>
    ''' Entry point for printing outgoing invoices. It copies every option into fields first,
    ''' because the initialize and fill steps take no parameters and read the options from those
    ''' fields.
    ''' </summary>
    Public Function IzlazniRacuni(ByVal IspisOsnovnaValuta As Boolean, ByVal IspisOsnovniJezik As Boolean, ByVal indexi() As Integer, ByVal Sustav As Integer, Optional ByVal JeExcel As Boolean = False, Optional ByVal m_je_fisklaizacija As Boolean = False) As Byte
        Me._Sustav = Sustav
        Me.mIndexi = indexi
        Me._JeExcel = JeExcel
        Me._IspisUOsnovnojValuti = IspisOsnovnaValuta
        Me._IspisUOsnovnomJeziku = IspisOsnovniJezik
        Me._je_fiskalizacija = m_je_fisklaizacija
        ' New tables are built before PopuniIzlazniRacuni runs, so rows from an earlier call never
        ' carry over into this one.
        InicijalizirajIzlazniRacuni()
        PopuniIzlazniRacuni()
    End Function


    ''' <summary>
    ''' Builds three empty tables with fixed schemas. The header, item and tax tables share the
    ''' invoice key, as ID in the header and IDFakture in the other two.
    ''' </summary>
    Private Function InicijalizirajIzlazniRacuni() As Byte
        Me.mTablica = New DataTable
        With mTablica.Columns
            ' The table was just created, so Clear has nothing to remove. The order in which
            ' columns are added here is the order any consumer of the table sees.
            .Clear()
            .Add("ID", GetType(Integer))
            .Add("Broj", GetType(Integer))
            .Add("Datum", GetType(Date))
            .Add("Partner", GetType(String))
            .Add("Adresa", GetType(String))
            .Add("Mjesto", GetType(String))
            .Add("Maticni", GetType(String))
            .Add("OIB", GetType(String))
            .Add("Iznos", GetType(Decimal))
            .Add("PDV", GetType(Decimal))
            .Add("Ukupno", GetType(Decimal))
            .Add("Odgoda", GetType(Integer))
            .Add("BrojDodatno", GetType(String))
            .Add("Komentar", GetType(String)) 'Komentar vezan na naplatu fakture
            .Add("Storno", GetType(Integer))
            .Add("Rabat", GetType(Decimal))
            .Add("IznosPlusRabat", GetType(Decimal))
            .Add("IspisJezik", GetType(Integer))
            .Add("IDValuta", GetType(Integer))
            .Add("TecajJedinica", GetType(Decimal)) 'Tecaj iskazan u osnovnoj valuti
            .Add("Tecaj", GetType(Decimal)) 'konkretni tecaj definiran u urudzbici
            .Add("NacinPlacanja", GetType(String))
            .Add("Dostavnice", GetType(Integer))
            .Add("IDPartner", GetType(Integer))
            .Add("Dodatno", GetType(String)) 'komentar koji stoji u izlazni racun
            .Add("DatumIsporuke", GetType(Date))
            .Add("Drzava", GetType(String))
            .Add("Izradio", GetType(String))
            .Add("Model", GetType(String))
            .Add("PozivBroj", GetType(String))
            .Add("Popust", GetType(Decimal))
            .Add("Prolazna", GetType(Integer))
            .Add("FiskalniBroj", GetType(String))
            .Add("JIR", GetType(String))
            .Add("ZK", GetType(String))
            .Add("IDOperater", GetType(Integer))
            .Add("OIBOperater", GetType(String))
            .Add("IDNacinPlacanja", GetType(Integer))
            .Add("PorezniBroj", GetType(String))
            .Add("Posta", GetType(String))
            .Add("ElectronicID", GetType(String))
            .Add("Ino", GetType(Integer))
            .Add("ImaSlike", GetType(Integer))
        End With

        mTablicaArtikli = New DataTable
        With mTablicaArtikli.Columns
            .Clear()
            .Add("IDFakture", GetType(Integer))
            .Add("Sifra", GetType(String))
            .Add("Naziv", GetType(String))
            .Add("Mjera", GetType(String))
            .Add("Kolicina", GetType(Decimal))
            .Add("Cijena", GetType(Decimal))
            .Add("RabatPosto", GetType(Decimal))
            .Add("RabatIznos", GetType(Decimal))
            .Add("Popust", GetType(Decimal))
            .Add("PopustPosto", GetType(Decimal))
            .Add("RabCijena", GetType(Decimal))
            .Add("Iznos", GetType(Decimal))
            .Add("rbr", GetType(Integer))
            .Add("NabCijena", GetType(Decimal))
            .Add("artikal", GetType(Integer))
            .Add("IDArtikal", GetType(Integer))
            .Add("TBP", GetType(Integer))
            .Add("Datum", GetType(Date))
            .Add("Dodatno", GetType(String)) 'Komentar samog stavka
            .Add("MaloprodajnaCijena", GetType(Decimal))
            ' Expression column computed by the DataTable itself, so it is never written directly.
            ' For example, RabatIznos 2.5 and Kolicina 4 give 10.
            .Add("MaloprodajniRabatIznos", GetType(Decimal), "RabatIznos * Kolicina")
            .Add("Osnovica", GetType(Decimal))
            .Add("ID", GetType(Integer))
            .Add("Slika", GetType(String))
            .Add("PorezNaziv", GetType(String))
            .Add("PorezIznos", GetType(Decimal))
            ' Dodatno1 to Dodatno8 hold text, while Dodatno9 and Dodatno10 below are decimals.
            ' PopuniArtikliDodatno fills all ten by name, so these names must stay in step with
            ' its loop.
            For i As Integer = 1 To 8
                .Add("Dodatno" & i.ToString, GetType(String))
            Next

            For i As Integer = 9 To 10
                .Add("Dodatno" & i.ToString, GetType(Decimal))
            Next
            .Add("KPD2025", GetType(String))
        End With

        mTablicaArtikli1 = New DataTable("Porezi")
        With mTablicaArtikli1.Columns
            .Add("IDFakture", GetType(Integer))
            .Add("IDPorez", GetType(Integer))
            .Add("Naziv", GetType(String))
            .Add("Osnovica", GetType(Decimal))
            .Add("Porez", GetType(Decimal))
        End With
    End Function

    ''' <summary>
    ''' Copies the ten extra per-line values of one document into matching rows of the given item
    ''' table. The document kind picks both the extra-value table and the item table with its
    ''' parent-key column.
    ''' </summary>
    Private Function PopuniArtikliDodatno(ByVal dbKomanda As SQLiteCommand, _
                                          ByVal VrstaDokument As ArtikalDodatnoParent, _
                                          ByVal IDDokument As Integer, _
                                          ByVal inTablicaArtikili As DataTable, _
                                          ByVal citac As SQLiteDataReader) As Byte

        ' For example, Faktura with IDDokument 42 yields SELECT ID,Dodatno1 through Dodatno10 FROM
        ' FakturaArtikliDodatno WHERE ID IN (SELECT ID FROM FakturaArtikli WHERE IDFaktura=42).
        Dim s As String = "SELECT ID,Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Dodatno7, Dodatno8, Dodatno9, Dodatno10 FROM "
        ' The same document kind drives this Select Case and the one below, so a new kind needs a
        ' matching case in both to produce a complete query.
        Select Case VrstaDokument
            Case ArtikalDodatnoParent.IzlazniRacun : s += " ArtikliDodatno "
            Case ArtikalDodatnoParent.UlazniRacun : s += " DostavniceDobavljacaArtikliDodatno "
            Case ArtikalDodatnoParent.Faktura : s += " FakturaArtikliDodatno "
            Case ArtikalDodatnoParent.FakturaMalo : s += " FakturaArtikliMaloDodatno "
            Case ArtikalDodatnoParent.Narudzbenica : s += " NarudzbenicaArtikliDodatno "
            Case ArtikalDodatnoParent.Dostavnica : s += " DostavnicaArtikliDodatno "
            Case ArtikalDodatnoParent.DostavnicaMalo : s += " DostavnicaMaloArtikliDodatno "
            Case ArtikalDodatnoParent.Ponuda : s += " PonudaArtikliDodatno "
            Case ArtikalDodatnoParent.Fatkura : s += " UFaktureArtikliDodatno "
        End Select
        s += " WHERE ID IN (SELECT ID FROM "
        Select Case VrstaDokument
            ' For outgoing invoices the inner query filters Artikli on its own ID rather than on a
            ' parent-key column, unlike every other kind here.
            Case ArtikalDodatnoParent.IzlazniRacun : s += " Artikli WHERE ID="
            Case ArtikalDodatnoParent.UlazniRacun : s += " DostavniceDobavljacaArtikli WHERE IDDostavnica="
            Case ArtikalDodatnoParent.Faktura : s += " FakturaArtikli WHERE IDFaktura="
            Case ArtikalDodatnoParent.FakturaMalo : s += " FakturaArtikliMalo WHERE IDFaktura="
            Case ArtikalDodatnoParent.Narudzbenica : s += " NarudzbenicaArtikli WHERE IDNarudzbenica="
            Case ArtikalDodatnoParent.Dostavnica : s += " DostavnicaArtikli WHERE IDDostavnica="
            Case ArtikalDodatnoParent.DostavnicaMalo : s += " DostavnicaMaloArtikli WHERE IDDostavnica="
            Case ArtikalDodatnoParent.Ponuda : s += " PonudaArtikli WHERE IDPonuda="
            Case ArtikalDodatnoParent.Fatkura : s += " UFaktureArtikli  WHERE IDUFaktura="
        End Select
        ' IDDokument is an Integer, so its text form holds only digits and an optional minus sign
        ' when joined into the SQL.
        s += IDDokument.ToString & ")"
        dbKomanda.CommandText = s
        ' The reader passed in is replaced by this new one. The caller's variable is not updated,
        ' because the parameter is ByVal.
        citac = dbKomanda.ExecuteReader
        With citac
            Dim row() As DataRow
            While .Read
                ' Lines are matched by the extra-value row's ID.
                row = inTablicaArtikili.Select("ID = " & .Item(0).ToString)
                ' A line is updated only when exactly one item row has that ID, so zero or
                ' duplicate matches are skipped without notice.
                If row.Length = 1 Then
                    For i As Integer = 1 To 10
                        ' Values are copied by column name from the reader, so a NULL in the
                        ' database arrives as DBNull in the item row.
                        row(0)("Dodatno" & i.ToString) = .Item("Dodatno" & i.ToString)
                    Next


                End If


            End While

            ' The reader must be closed before dbKomanda can run another reader-based query.
            .Close()

        End With

    End Function

End Class
