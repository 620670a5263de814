' Saves edits to an invoice that is already stored, inside one SQLite transaction, writing to the
' "Malo" tables when _Sustav is 1. The header row is updated first. Only when exactly one header
' row changes does the method go on: it rewrites each item's name and extra text, then replaces
' all FakturaArtikliIno rows of the invoice with copies taken from m_Tablica. One command object
' is reused across these steps. The work is committed only when every step completes. Any
' exception rolls it back and is shown in a message box.
Partial Public Class NovaInoFaktura : Implements IDisposable, System.ComponentModel.INotifyPropertyChanged

    Public Function SpremiUrediFakturuFiskalizacija() As Boolean
        ' Uredi being 0 means there is no existing invoice to edit, so False is returned without
        ' opening a connection.
        If Uredi = 0 Then Return False
        Dim Provjera As Boolean = False
        Using cn As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Dim mtran As System.Data.SQLite.SQLiteTransaction = Nothing
            Dim Naredba As SQLite.SQLiteCommand = Nothing
            Try
                cn.Open()
                mtran = cn.BeginTransaction
                Dim sUpit As String = "UPDATE Fakture SET Partner = @Partner, Odgoda = @Odgoda, IDPonuda = @IDPonuda, BrojDodatno=@BrojDodatno, Komentar = @Komentar , DatumOtpreme = @DatumOtpreme, Model=@Model, PozivBroj =@PozivBroj,IspisJezik=@IspisJezik, IDValuta=@IDValuta, Jedinica=@Jedinica, Tecaj =@Tecaj WHERE ID = @ID"
                ' With _Sustav = 1 the table name is swapped, for example "UPDATE Fakture SET"
                ' becomes "UPDATE FaktureMalo SET". Every later statement gets the same switch, so
                ' all writes go to one table family.
                If _Sustav = 1 Then
                    sUpit = sUpit.Replace("Fakture", "FaktureMalo")
                End If
                Naredba = New SQLite.SQLiteCommand(sUpit, cn)
                Naredba.Transaction = mtran
                With Naredba.Parameters
                    .Clear()
                    .AddWithValue("@ID", m_IDFakture)
                    .AddWithValue("@Partner", m_Partner)
                    .AddWithValue("@Odgoda", m_Odgoda)
                    .AddWithValue("@IDPonuda", m_PonudaID)
                    .AddWithValue("@BrojDodatno", _BrojDodatno)
                    ' An empty comment, model or reference number is stored as NULL rather than as
                    ' an empty string.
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
                    .AddWithValue("@IspisJezik", _IspisJezik)
                    .AddWithValue("@IDValuta", _IDValuta)
                    .AddWithValue("@Jedinica", _TecajJedinica)
                    .AddWithValue("@Tecaj", _Tecaj)

                End With
                ' Requiring exactly one affected row means an ID that matches nothing leaves
                ' Provjera False, so no item rows are touched and nothing is committed.
                If Naredba.ExecuteNonQuery = 1 Then
                    sUpit = "UPDATE FakturaArtikli SET Naziv=@Naziv, DodatniTekst=@DodatniTekst where ID = @ID"
                    If _Sustav = 1 Then
                        sUpit = sUpit.Replace("FakturaArtikli", "FakturaArtikliMalo")
                    End If
                    Naredba.CommandText = sUpit
                    With Naredba.Parameters
                        .Clear()
                        .Add("@Naziv", DbType.String)
                        .Add("@DodatniTekst", DbType.String)
                        .Add("@ID", DbType.Int32)
                    End With
                    ' Each m_Tablica row is matched to its stored item through its ID column.
                    For i As Int32 = 0 To m_Tablica.Rows.Count - 1
                        Naredba.Parameters("@Naziv").Value = m_Tablica.Rows(i).Item("Naziv")
                        Naredba.Parameters("@DodatniTekst").Value = m_Tablica.Rows(i).Item("DodatniTekst")
                        Naredba.Parameters("@ID").Value = m_Tablica.Rows(i).Item("ID")
                        Naredba.ExecuteNonQuery()
                    Next

                    ' Deleting and then inserting replaces the invoice's foreign-language item
                    ' texts completely, so rows no longer in m_Tablica do not remain.
                    sUpit = "DELETE FROM FakturaArtikliIno WHERE IDFaktura = @IDFaktura"
                    If _Sustav = 1 Then
                        sUpit = sUpit.Replace("FakturaArtikliIno", "FakturaArtikliMaloIno")
                    End If
                    Naredba.CommandText = sUpit
                    ' @IDFaktura stays in the parameter collection, so the following INSERT reuses
                    ' the same invoice ID without setting it again.
                    Naredba.Parameters.AddWithValue("@IDFaktura", m_IDFakture)
                    Naredba.ExecuteNonQuery()

                    sUpit = "INSERT INTO FakturaArtikliIno (IDFaktura, IDFakturaArtikal, Naziv, DodatniTekst) VALUES (@IDFaktura, @ID, @Naziv, @DodatniTekst)"
                    If _Sustav = 1 Then
                        sUpit = sUpit.Replace("FakturaArtikliIno", "FakturaArtikliMaloIno")
                    End If
                    Naredba.CommandText = sUpit
                    For i As Int32 = 0 To m_Tablica.Rows.Count - 1
                        Naredba.Parameters("@Naziv").Value = m_Tablica.Rows(i).Item("Naziv")
                        Naredba.Parameters("@DodatniTekst").Value = m_Tablica.Rows(i).Item("DodatniTekst")
                        Naredba.Parameters("@ID").Value = m_Tablica.Rows(i).Item("ID")
                        Naredba.ExecuteNonQuery()
                    Next
                    Provjera = True
                End If

                If Provjera Then
                    mtran.Commit()
                End If
            Catch ex As Exception
                ' mtran is Nothing only when the failure came while opening the connection or
                ' starting the transaction, so in that case no rollback is attempted.
                If mtran IsNot Nothing Then mtran.Rollback()
                MsgBox(ex.Message, MsgBoxStyle.Critical, "Spremanje računa - Greška")
            Finally
                If Naredba IsNot Nothing Then Naredba.Dispose()
                cn.Close()
            End Try
        End Using

        SpremiUrediFakturuFiskalizacija = Provjera
    End Function

End Class
