' Prepares and saves a service delivery note for one service receipt. The constructor takes the
' receipt id, sets the date to now and fetches the next free number for that year, and changing
' the date to another day fetches it again. SpremiOtpremnicu writes the note, marks the receipt's
' work orders and copies the receipt's items into the note within one transaction. It then stores
' the new id in IDOtpremnica.
Imports System.Data.SQLite
Imports Tipovi
Imports System.ComponentModel

Public Class UnosServisOtpremnica
    Implements INotifyPropertyChanged

    Public Property IDOtpremnica As Integer
        Get
            Return _IDOtpremnica
        End Get

        Set(ByVal value As Integer)
            _IDOtpremnica = value
            NotifyPropertyChanged("IDOtpremnica")
        End Set
    End Property
    Private _IDOtpremnica As Integer

    Public Property IDPrimka As Integer
        Get
            Return _IDPrimka
        End Get

        Set(ByVal value As Integer)
            _IDPrimka = value
            NotifyPropertyChanged("IDPrimka")
        End Set
    End Property
    Private _IDPrimka As Integer

    Public Property Komentar As String
        Get
            Return _Komentar
        End Get

        Set(ByVal value As String)
            _Komentar = value
            NotifyPropertyChanged("Komentar")
        End Set
    End Property
    Private _Komentar As String

    Public Property Broj As Integer
        Get
            Return _Broj
        End Get

        Set(ByVal value As Integer)
            _Broj = value
            NotifyPropertyChanged("Broj")
        End Set
    End Property
    Private _Broj As Integer

    ''' <summary>
    ''' SpremiOtpremnicu takes the partner and contact from this receipt, so the id should point to
    ''' an existing receipt.
    ''' </summary>
    Public Sub New(m_id_primka As Integer)
        _IDPrimka = m_id_primka
        _Datum = Now
        _StariDatum = _Datum
        NoviBroj()
    End Sub

    Public Property IDOperater As Integer
        Get
            Return _IDOperater
        End Get

        Set(ByVal value As Integer)
            _IDOperater = value
            NotifyPropertyChanged("IDOperater")
        End Set
    End Property
    ''' <summary>
    ''' Stays -1 until the caller sets an operator, and is written into the insert as given.
    ''' </summary>
    Private _IDOperater As Integer = -1

    ''' <summary>
    ''' Renumbers only when the calendar day changes, so a change of time alone keeps the number and
    ''' raises no Datum notification. _StariDatum is updated in both cases for the next comparison.
    ''' </summary>
    Public Property Datum As DateTime
        Get
            Return _Datum
        End Get

        Set(ByVal value As DateTime)
            _Datum = value
            If _StariDatum.Date <> _Datum.Date Then
                NoviBroj()
                NotifyPropertyChanged("Datum")
            End If

            _StariDatum = _Datum
        End Set
    End Property
    Private _Datum, _StariDatum As DateTime

    ''' <summary>
    ''' Numbers run per calendar year: the result is the highest Broj among notes dated in the year
    ''' of _Datum plus one, or 1 when that year has none. For example, if notes 1 to 7 exist this
    ''' year, Broj becomes 8. On error the previous Broj stays and a message is shown.
    ''' </summary>
    Private Function NoviBroj() As Byte
        Using konekcija As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                konekcija.Open()

                Dim komanda As New SQLiteCommand("Select ifnull(MAX(Broj),0)+1 FROM ServisOtpremnice WHERE strftime('%Y',Datum) = strftime('%Y',@Datum)", konekcija)
                komanda.Parameters.AddWithValue("@Datum", _Datum)

                Dim rezultat As Object = komanda.ExecuteScalar
                Me.Broj = CInt(rezultat)

            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical, "Greška - novi broj otpremnice")
            End Try
        End Using
    End Function


    ''' <summary>
    ''' Returns True only after the commit. On any error the transaction is rolled back, a message
    ''' is shown and the function returns the default False.
    ''' </summary>
    Public Function SpremiOtpremnicu() As Boolean
        Using konekcija As SQLiteConnection = New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            'Postavljanje transakcije
            Dim transakcija As SQLiteTransaction = Nothing
            Try
                konekcija.Open()
                transakcija = konekcija.BeginTransaction()

                'INSERT u tablicu servisotpremnice

                Dim strSQL As String = "INSERT INTO ServisOtpremnice (Broj, Datum, IDOperater, IDKontakt, IDPartner, IDPrimka, Komentar)
SELECT @Broj, @Datum, @IDOperater, IDKontakt, IDPartner, @IDPrimke, @Komentar FROM ServisPrimke WHERE ID = @IDPrimke;UPDATE ServisRadniNalog SET Status = 2 WHERE IDPrimka = @IDPrimke; SELECT last_insert_rowid()"
                ' The batch inserts the note with IDKontakt and IDPartner copied from the receipt
                ' and sets Status 2 on every work order of that receipt. It ends with
                ' last_insert_rowid, which ExecuteScalar reads as the new note id.
                Dim command As SQLiteCommand = New SQLiteCommand(strSQL, konekcija)

                'Postavljanje vrijednosti
                With command.Parameters
                    .AddWithValue("@Broj", _Broj)
                    .AddWithValue("@Datum", _Datum)
                    .AddWithValue("@IDOperater", _IDOperater)
                    .AddWithValue("@Komentar", _Komentar)
                    .AddWithValue("@IDPrimke", _IDPrimka)
                End With

                'Izvršavanje upita i dohvaćanje id-a
                Dim rezultat As Object = command.ExecuteScalar()
                Me.IDOtpremnica = CInt(rezultat)

                'Umetanje artikala iz tablice ServisPrimkeArtikli u ServisOtpremniceArtikli
                command.CommandText = "INSERT INTO ServisOtpremniceArtikli(IDOtpremnica, IDArtikal, Kolicina) SELECT @IDOtpremnica, ID, Kolicina FROM ServisPrimkeArtikli WHERE IDPrimka = @IDPrimke"
                ' The same command is reused, so the parameters added earlier, including
                ' @IDPrimke, stay bound and only @IDOtpremnica is added. Each receipt item is
                ' copied with its quantity and linked by its own ID.
                command.Parameters.AddWithValue("@IDOtpremnica", Me.IDOtpremnica)
                command.ExecuteNonQuery()

                transakcija.Commit()

                SpremiOtpremnicu = True
            Catch ex As Exception
                If transakcija IsNot Nothing Then transakcija.Rollback()
                MsgBox(ex.Message, MsgBoxStyle.Critical, "Greška - unos otpremnice")
            End Try
        End Using
    End Function

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Each setter passes its own property name, and listeners use that name to tell which property
    ''' changed.
    ''' </summary>
    Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub
End Class
