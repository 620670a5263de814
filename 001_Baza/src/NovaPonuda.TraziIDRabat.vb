' Turns a typed code or name into a catalogue entry for an offer line, and applies the partner's
' discount settings to the offer table. TraziID searches several kGlavna tables in a fixed order
' and stops at the first hit. It returns that row's ID and fills the ByRef outputs with the
' matching name or code, tax, unit, prices and a type code. TraziRabat reads the partner row for
' m_Partner and sets the default percentages of m_Tablica's discount columns and the payment
' delay. ImaPartnerRabateArtikli splits the line IDs in m_Tablica by type code and asks kGlavna
' whether partner discounts exist for them.
Option Compare Text

Imports System.ComponentModel
Imports Baza.Tipovi

Partial Public Class NovaPonuda : Implements IDisposable, INotifyPropertyChanged

    ''' <summary>
    ''' With JeSifra = 1, opis is a code and VratiString receives the name; any other value treats
    ''' opis as a name and returns the code. The search order is articles, services, real norms,
    ''' active finished products, then articles by additional text. It returns 0 when nothing
    ''' matches and leaves the outputs untouched. On a match, strDodatniTekst and PorezStopa are
    ''' only overwritten when data exists, so callers should reset them first.
    ''' </summary>
    Public Function TraziID(JeSifra As Integer, opis As String, ByRef VratiString As String, ByRef PorezID As Integer, ByRef PorezStopa As Decimal, ByRef NabCijena As Decimal, ByRef MjeraID As Integer, ByRef Cijena As Decimal, ByRef intartikal As Integer, ByRef strDodatniTekst As String) As Integer
        'intArtikal 0 – usluga, 1 – artikl, 2 - normativitd
        Dim strOpis = If(JeSifra = 1, "Sifra = '" & opis.Replace("'", "''") & "'", "Naziv = '" & opis.Replace("'", "''") & "'")
        'Traži u artiklima
        Dim row() As DataRow = kGlavna.TablaArtikli.Select(If(bOpcijeTvrtka.ArtikliSamoAktivniUnos, strOpis & " AND Aktivan = 1", strOpis).ToString())
        ' Articles need exactly one match. An ambiguous code matching two articles falls through
        ' to services, whereas later tables take the first of any matches.
        If row.Length = 1 Then
            VratiString = If(JeSifra = 1, row(0).Item("Naziv").ToString(), row(0).Item("Sifra").ToString())
            If Not IsDBNull(row(0).Item("Dodatno")) Then
                strDodatniTekst = row(0).Item("Dodatno").ToString()
            End If
            NabCijena = CDec(row(0).Item("NabCijena"))
            PorezID = CInt(row(0).Item("IDPorez"))
            ' The tax rate changes only when exactly one tax row has this ID; otherwise the
            ' caller's previous PorezStopa stays.
            Dim rowPorez() As DataRow = kGlavna.TablaPorezi.Select("ID = " & PorezID.ToString(), "")
            If rowPorez.Length = 1 Then
                PorezStopa = CDec(rowPorez(0).Item("StopaUkupno"))
            End If
            MjeraID = CInt(row(0).Item("IDMjera"))
            ' The operator option picks between the Cijena column and the retail
            ' MaloprodajnaCijena column for the offered price.
            If bOpcijeOperater.PonudeCijeneMaloprodaja = False Then
                Cijena = CDec(row(0).Item("Cijena"))
            Else
                Cijena = CDec(row(0).Item("MaloprodajnaCijena"))
            End If
            ' Type codes written to intartikal are 1 for article, 0 for service, 2 for real norm
            ' and 3 for finished product; ImaPartnerRabateArtikli reads the same codes from the
            ' artikal column.
            intartikal = 1
            TraziID = CInt(row(0).Item("ID"))
            Exit Function
        End If

        'Traži u uslugama
        row = kGlavna.TablaUsluge.Select(If(bOpcijeTvrtka.UslugeSamoAktivniUnos, strOpis & " AND Aktivan = 1", strOpis).ToString())
        If row.Length > 0 Then
            VratiString = If(JeSifra = 1, row(0).Item("Naziv").ToString(), row(0).Item("Sifra").ToString())
            If Not IsDBNull(row(0).Item("Dodatno")) Then
                strDodatniTekst = row(0).Item("Dodatno").ToString()
            End If
            ' For services, the purchase price comes from the same Cijena column used as the
            ' wholesale sale price.
            NabCijena = CDec(row(0).Item("Cijena"))
            PorezID = CInt(row(0).Item("IDPorez"))
            Dim rowPorez() As DataRow = kGlavna.TablaPorezi.Select("ID = " & PorezID.ToString(), "")
            If rowPorez.Length = 1 Then
                PorezStopa = CDec(rowPorez(0).Item("StopaUkupno"))
            End If
            MjeraID = CInt(row(0).Item("IDMjera"))
            If bOpcijeOperater.PonudeCijeneMaloprodaja = False Then
                Cijena = CDec(row(0).Item("Cijena"))
            Else
                Cijena = CDec(row(0).Item("MaloprodajnaCijena"))
            End If
            intartikal = 0
            TraziID = CInt(row(0).Item("ID"))
            Exit Function
        End If

        'Traži u normativima - pravi
        row = kGlavna.TablicaNormativiPravi.Select(strOpis)
        If row.Length > 0 Then
            VratiString = If(JeSifra = 1, row(0).Item("Naziv").ToString(), row(0).Item("Sifra").ToString())
            ' A norm's purchase value is computed by kGlavna from its ID rather than read from a
            ' column.
            NabCijena = kGlavna.DajNabavnuVrijednostPraviNormativ(CInt(row(0).Item("ID")))
            PorezID = CInt(row(0).Item("IDPorez"))
            Dim rowPorez() As DataRow = kGlavna.TablaPorezi.Select("ID = " & PorezID.ToString(), "")
            If rowPorez.Length = 1 Then
                PorezStopa = CDec(rowPorez(0).Item("StopaUkupno"))
            End If
            MjeraID = CInt(row(0).Item("IDMjera"))
            Cijena = CDec(row(0).Item("Cijena")) ' Updates artirle price (normativ price), cuz on first click in prodaja artikli görid sets to zero 
            intartikal = 2
            TraziID = CInt(row(0).Item("ID"))
            Exit Function
        End If

        'Traži u gotovim proizvodima
        row = kGlavna.TablicaGotoviProizvodi.Select(strOpis & " AND Aktivan = 1")
        If row.Length > 0 Then
            VratiString = If(JeSifra = 1, row(0).Item("Naziv").ToString(), row(0).Item("Sifra").ToString())
            NabCijena = 0
            PorezID = kGlavna.DajOsnovniIDPorez()
            Dim rowPorez() As DataRow = kGlavna.TablaPorezi.Select("ID = " & PorezID.ToString(), "")
            If rowPorez.Length = 1 Then
                PorezStopa = CDec(rowPorez(0).Item("StopaUkupno"))
            End If
            MjeraID = CInt(row(0).Item("IDMjera"))
            Cijena = 0
            intartikal = 3
            TraziID = CInt(row(0).Item("ID"))
            Exit Function
        End If

        '04/10/2019 RKPOS-66 - Start 
        'Traži Artikle po dodatnom tekstu
        row = kGlavna.TablaArtikli.Select(If(bOpcijeTvrtka.ArtikliSamoAktivniUnos, "Dodatno ='" & opis.Replace("'", "''") & "' AND Aktivan = 1", "Dodatno ='" & opis.Replace("'", "''") & "'").ToString())
        If row.Length > 0 Then
            If JeSifra = 1 Then
                VratiString = row(0).Item("Naziv").ToString()
                opis = row(0).Item("Sifra").ToString()
            Else
                VratiString = row(0).Item("Sifra").ToString()
                opis = row(0).Item("Naziv").ToString()
            End If
            If Not IsDBNull(row(0).Item("Dodatno")) Then
                strDodatniTekst = row(0).Item("Dodatno").ToString()
            End If
            NabCijena = CDec(row(0).Item("NabCijena"))
            PorezID = CInt(row(0).Item("IDPorez"))
            Dim rowPorez() As DataRow = kGlavna.TablaPorezi.Select("ID = " & PorezID.ToString(), "")
            If rowPorez.Length = 1 Then
                PorezStopa = CDec(rowPorez(0).Item("StopaUkupno"))
            End If
            MjeraID = CInt(row(0).Item("IDMjera"))
            If bOpcijeOperater.PonudeCijeneMaloprodaja = False Then
                Cijena = CDec(row(0).Item("Cijena"))
            Else
                Cijena = CDec(row(0).Item("MaloprodajnaCijena"))
            End If
            intartikal = 1
            TraziID = CInt(row(0).Item("ID"))
            Exit Function
        End If


        '04/10/2019 RKPOS-66 End 
        TraziID = 0
    End Function


    ''' <summary>
    ''' Does nothing when m_Partner is -1 or lower, or when the partner ID does not match exactly
    ''' one row.
    ''' </summary>
    Private Function TraziRabat() As Byte
        'Traži rabat definiran na šifarniku partnera
        If m_Partner <= -1 Then Exit Function
        Dim row() As DataRow = kGlavna.TablaPartneri.Select("ID = " & m_Partner.ToString(), "")
        If row.Length = 1 Then
            _PartnerRabat = CDec(row(0).Item("Rabat"))

            ' The company option decides whether the partner's rate becomes the default discount
            ' (PopustPosto) or the default rebate (RabatPosto). The other column's default is set
            ' to 0, so only one carries the rate. DataColumn.DefaultValue affects rows added
            ' afterwards, not existing ones.
            If bOpcijeTvrtka.DokumentUnosPopust = True Then
                'Vraća popust % ako je zadan na šifarniku partner                
                m_Tablica.Columns("PopustPosto").DefaultValue = _PartnerRabat
                m_Tablica.Columns("RabatPosto").DefaultValue = 0
            Else
                'Vraća rabat % ako je zadan na šifarniku partner
                m_Tablica.Columns("RabatPosto").DefaultValue = _PartnerRabat
                m_Tablica.Columns("PopustPosto").DefaultValue = 0
            End If

            'Vraća odgodu plaćanja ako je zadana na šifarniku partnera
            Try
                If CInt(row(0).Item("Odgoda")) > 0 Then
                    Me.Odgoda = CInt(row(0).Item("Odgoda"))
                End If
            Catch ex As Exception
                'Ignore
            End Try
        End If
    End Function

    Public Property StariPartner() As Integer
        Get
            Return _StariPartner
        End Get
        Set(Value As Integer)
            _StariPartner = Value
        End Set
    End Property

    ''' <summary>
    ''' Holds the rate last loaded by TraziRabat and keeps it until another partner row is found.
    ''' </summary>
    ReadOnly Property PartnerRabat() As Decimal
        Get
            Return _PartnerRabat
        End Get
    End Property

    Public Property StariRabat() As Decimal
        Get
            Return (_StariRabat)
        End Get
        Set(Value As Decimal)
            _StariRabat = Value
        End Set
    End Property


    ''' <summary>
    ''' Example: rows with artikal 1 and IDs 5 and 7 plus artikal 0 with ID 9 give artikal {5,7},
    ''' usluga {9} and an empty normativ. Finished-product rows (code 3) are not passed on. The
    ''' partner comes from the Partner property, not m_Partner.
    ''' </summary>
    Public Function ImaPartnerRabateArtikli() As Boolean
        Dim rowsArtikal = From row In m_Tablica.Rows.OfType(Of DataRow)() Where row.Item("artikal").ToString() = "1"
        Dim artikal = rowsArtikal.Select(Function(row) CInt(row.Item("IDArtikal"))).ToArray()

        Dim rowsUsluga = From row In m_Tablica.Rows.OfType(Of DataRow)() Where row.Item("artikal").ToString() = "0"
        Dim usluga = rowsUsluga.Select(Function(row) CInt(row.Item("IDArtikal"))).ToArray()

        Dim rowsNormativ = From row In m_Tablica.Rows.OfType(Of DataRow)() Where row.Item("artikal").ToString() = "2"
        Dim normativ = rowsNormativ.Select(Function(row) CInt(row.Item("IDArtikal"))).ToArray()


        Return kGlavna.ImaPopustiPartner(Partner, artikal, usluga, normativ)
    End Function


End Class
