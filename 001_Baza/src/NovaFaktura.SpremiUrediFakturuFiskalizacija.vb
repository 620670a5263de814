' Saves edits to an existing invoice's header and item texts in one SQLite transaction, and checks
' whether the invoice's partner has discounts on the listed items. The save path uses the tables
' with the suffix Malo when _Sustav is 1. It updates the header row by m_IDFakture, and only if
' exactly one header row changed does it walk m_Tablica to rewrite each item's Naziv and
' DodatniTekst. Both methods read m_Tablica rows, using the ID, Naziv, DodatniTekst, artikal and
' IDArtikal columns. The discount check splits rows by their artikal code and leaves the decision
' to kGlavna.ImaPopustiPartner.
Option Compare Text
Imports System.Data.SQLite
Imports Coder
Imports Tipovi
Imports System.Data.Common
Imports Raverus
Imports MigraDoc, PdfSharp.Drawing, PdfSharp.Pdf
Imports Serilog
Partial Public Class NovaFaktura

    ''' <summary>
    ''' Updataj vec postojecu fakturu
    ''' </summary>
    Function SpremiUrediFakturuFiskalizacija() As Boolean
        Dim _UspjesnaIzmjenaFakture As Boolean = False
        ' When Uredi is 0, nothing is written and the result is False.
        If Me.Uredi = 0 Then Return False
        Dim SQLQuery As String
        Dim QueryCommand As SQLiteCommand
        Dim t_ As SQLiteTransaction = Nothing
        Using vezaFaktura As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                vezaFaktura.Open()
                t_ = vezaFaktura.BeginTransaction
                SQLQuery = "UPDATE Fakture Set Partner = @Partner, Odgoda = @Odgoda, IDPonuda = @IDPonuda, BrojDodatno=@BrojDodatno, Komentar = @Komentar , DatumOtpreme = @DatumOtpreme, Model=@Model, PozivBroj =@PozivBroj WHERE ID = @ID"
                ' With _Sustav = 1 the text becomes "UPDATE FaktureMalo Set ...", so the same
                ' statement serves both table sets.
                If Me._Sustav = 1 Then
                    SQLQuery = SQLQuery.Replace("Fakture", "FaktureMalo")
                End If

                QueryCommand = New SQLiteCommand(SQLQuery, vezaFaktura)
                QueryCommand.Transaction = t_
                With QueryCommand.Parameters
                    .Clear()
                    .AddWithValue("@ID", m_IDFakture)
                    .AddWithValue("@Partner", m_Partner)
                    .AddWithValue("@Odgoda", m_Odgoda)
                    .AddWithValue("@IDPonuda", m_PonudaID)
                    .AddWithValue("@BrojDodatno", _BrojDodatno)
                    ' Empty strings for Komentar, Model and PozivBroj are stored as NULL rather
                    ' than as "".
                    If _Komentar.Length = 0 Then
                        .AddWithValue("@Komentar", DBNull.Value)
                    Else
                        .AddWithValue("@Komentar", _Komentar)
                    End If
                    .AddWithValue("@DatumOtpreme", _DatumOtpreme)
                    If _Model.Length = 0 Then
                        .AddWithValue("@Model", DBNull.Value)
                    Else
                        .AddWithValue("@Model", _Model)
                    End If
                    If _PozivNaBroj.Length = 0 Then
                        .AddWithValue("@PozivBroj", DBNull.Value)
                    Else
                        .AddWithValue("@PozivBroj", _PozivNaBroj)
                    End If
                End With
                ' Items are touched only when the header update hit exactly one row; zero rows,
                ' such as for an unknown ID, leaves the result False and skips the commit.
                If QueryCommand.ExecuteNonQuery() = 1 Then
                    SQLQuery = "UPDATE FakturaArtikli Set Naziv=@Naziv, DodatniTekst=@DodatniTekst where ID = @ID"
                    If Me._Sustav = 1 Then
                        SQLQuery = SQLQuery.Replace("FakturaArtikli", "FakturaArtikliMalo")
                    End If
                    QueryCommand.CommandText = SQLQuery
                    With QueryCommand.Parameters
                        .Clear()
                        ' Parameters are declared once with their types, and only their values
                        ' change for each row, so one command serves every item.
                        .Add("@Naziv", DbType.String)
                        .Add("@DodatniTekst", DbType.String)
                        .Add("@ID", DbType.Int32)
                    End With
                    ' Item rows are matched by their own ID column; an ID with no matching row
                    ' updates nothing and raises no error.
                    For i As Integer = 0 To m_Tablica.Rows.Count - 1
                        QueryCommand.Parameters("@Naziv").Value = m_Tablica.Rows(i).Item("Naziv")
                        QueryCommand.Parameters("@DodatniTekst").Value = m_Tablica.Rows(i).Item("DodatniTekst")
                        QueryCommand.Parameters("@ID").Value = m_Tablica.Rows(i).Item("ID")
                        QueryCommand.ExecuteNonQuery()
                    Next
                    _UspjesnaIzmjenaFakture = True
                End If
                ' The commit happens only after the header and all items succeed; any exception
                ' rolls back the changes, shows the message and returns False.
                If _UspjesnaIzmjenaFakture Then
                    t_.Commit()
                End If
            Catch ex As Exception
                If t_ IsNot Nothing Then t_.Rollback()
                MsgBox(ex.Message, MsgBoxStyle.Critical, "Spremanje računa - Greška")
            Finally
                vezaFaktura.Close()
            End Try
        End Using
        Return _UspjesnaIzmjenaFakture
    End Function


    Public Function ImaPartnerRabateArtikli() As Boolean
        ' A row's artikal value of 1, 0 or 2 routes its IDArtikal into one of three lists; rows
        ' with any other value are left out of all three.
        Dim _listaArtikala = (From row As DataRow In m_Tablica.Rows Where row("artikal").ToString = "1" Select CInt(row("IDArtikal"))).ToArray
        Dim _listaUsluga = (From row As DataRow In m_Tablica.Rows Where row("artikal").ToString = "0" Select CInt(row("IDArtikal"))).ToArray
        Dim _listaDodaci = (From row As DataRow In m_Tablica.Rows Where row("artikal").ToString = "2" Select CInt(row("IDArtikal"))).ToArray
        Return kGlavna.ImaPopustiPartner(Me.Partner, _listaArtikala, _listaUsluga, _listaDodaci)
    End Function

End Class
