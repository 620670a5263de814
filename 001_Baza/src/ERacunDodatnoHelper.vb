' Saves and loads one row of e-invoice extension data per document in the SQLite table
' ERacuniDodatno, keyed by the pair of document id and document type, and defines the model that
' carries it. Saving deletes any rows for that pair before inserting, so a later load finds the
' new values. Loading returns a fresh model, which keeps its built-in defaults when no row exists.
' Both methods reuse the caller's command: they overwrite its CommandText and clear its
' parameters, so the caller owns the connection and any transaction. The model raises
' PropertyChanged from most setters so bound controls follow edits.
Imports System.ComponentModel
Imports System.Data.Sqlite

''' <summary>
''' Modul koji će sadržavati metode za spremanje i učitavanje 
''' ekstenzijskih informacija za E-Račune. Prvo su to 
''' referentne buyer informacije: od traženih Broj narudžbenice,
''' referenca prirma, referenca otpremnica... Posebnosti su informacije
''' o Projektu i o dijelovima adrese Buyer-a.
''' </summary>
Public Module ERacunDodatnoHelper

    ''' <summary>
    ''' Overwrites the stored extension data for one document, so saving twice leaves the second
    ''' values.
    ''' </summary>
    Public Sub SpremiERacunDodatno(dbKomanda As SqliteCommand, model As ERacunEkstenzijaModel, idDokument As Integer, vrstaDokumenta As Integer)
        If dbKomanda Is Nothing Then Throw New ArgumentNullException(NameOf(dbKomanda))
        ' A missing model is saved as a fresh one, which writes ProfileID "P1" and InvoiceTypeCode
        ' 380 with no references and a NULL date.
        If model Is Nothing Then model = New ERacunEkstenzijaModel()

        ' The DELETE runs first so that the INSERT leaves a single row for this IDDokument and
        ' VrstaDokument pair instead of piling up duplicates that the loader would ignore.
        dbKomanda.CommandText = "DELETE FROM ERacuniDodatno WHERE IDDokument = @IDDokument AND VrstaDokument = @VrstaDokument;INSERT INTO ERacuniDodatno (RefNarudzbenica, RefOtpremnica, RefPonuda, RefUgovor, RefPrimka, RefProjekt, RefKupac, RefDatum, SifraFina, IDDokument, VrstaDokument, DeliveryID, DeliveryCity, DeliveryAdress, ProfileID, InvoiceTypeCode, HRObracunPDVPoNaplati) " &
            "VALUES (@RefNarudzbenica, @RefOtpremnica, @RefPonuda, @RefUgovor, @RefPrimka, @RefProjekt, @RefKupac, @RefDatum, @SifraFina, @IDDokument, @VrstaDokument, @DeliveryID, @DeliveryCity, @DeliveryAdress, @ProfileID, @InvoiceTypeCode, @HRObracunPDVPoNaplati)"
        With dbKomanda.Parameters
            ' Required because the command is reused, and parameters left over from an earlier
            ' call on it would otherwise still be attached.
            .Clear()
            .AddWithValue("@IDDokument", idDokument)
            .AddWithValue("@VrstaDokument", vrstaDokumenta)
            .AddWithValue("@RefNarudzbenica", model.ReferencaNarudzbenica)
            .AddWithValue("@RefOtpremnica", model.ReferencaOtpremnica)
            .AddWithValue("@RefPonuda", model.ReferencaPonuda)
            .AddWithValue("@RefUgovor", model.ReferencaUgovor)
            .AddWithValue("@RefPrimka", model.ReferencaPrimka)
            .AddWithValue("@RefProjekt", model.ReferencaProjekt)
            .AddWithValue("@RefKupac", model.ReferencaKupac)
            .AddWithValue("@SifraFina", model.SifraFina)
            ' Datum always holds some value (it starts as the creation time), so the flag decides
            ' whether a real date or NULL is stored.
            If model.DatumImaValue Then
                .AddWithValue("@RefDatum", model.Datum)
            Else
                .AddWithValue("@RefDatum", DBNull.Value)
            End If
            .AddWithValue("@DeliveryID", model.DeliveryID)
            .AddWithValue("@DeliveryCity", model.DeliveryCity)
            .AddWithValue("@DeliveryAdress", model.DeliveryAdress)
            .AddWithValue("@ProfileID", model.ProfileID)
            ' Stored as text, so 380 becomes "380"; the loader converts it back only if it is
            ' numeric.
            .AddWithValue("@InvoiceTypeCode", model.InvoiceTypeCode.ToString())
            .AddWithValue("@HRObracunPDVPoNaplati", model.HRObracunPDVPoNaplati)
        End With
        ' One call runs both the delete and the insert statements.
        dbKomanda.ExecuteNonQuery()

    End Sub

    ''' <summary>
    ''' Returns a new model filled from the stored row; with no row the model keeps ProfileID "P1",
    ''' InvoiceTypeCode 380, DatumImaValue False and Nothing in every string property.
    ''' </summary>
    Public Function UcitajERacunDodatno(dbKomanda As SqliteCommand, idDokument As Integer, vrstaDokumenta As Integer) As ERacunEkstenzijaModel
        If dbKomanda Is Nothing Then Throw New ArgumentNullException(NameOf(dbKomanda))
        Dim model As New ERacunEkstenzijaModel()

        dbKomanda.CommandText = "SELECT RefNarudzbenica, RefOtpremnica, RefPonuda, RefUgovor, RefPrimka, RefProjekt, RefKupac, RefDatum, SifraFina, DeliveryID, DeliveryCity, DeliveryAdress, ProfileID, InvoiceTypeCode, HRObracunPDVPoNaplati FROM ERacuniDodatno WHERE IDDokument = @IDDokument AND VrstaDokument=@VrstaDokument"
        dbKomanda.Parameters.Clear()
        dbKomanda.Parameters.AddWithValue("@IDDokument", idDokument)
        dbKomanda.Parameters.AddWithValue("@VrstaDokument", vrstaDokumenta)

        ' Only the first matching row is read, since the save step keeps at most one per key.
        With dbKomanda.ExecuteReader(CommandBehavior.SingleRow)
            If .Read() Then
                ' ToString on a NULL column gives an empty string, so a stored NULL comes back as
                ' "" rather than Nothing.
                model.ReferencaNarudzbenica = .Item("RefNarudzbenica").ToString()
                model.ReferencaOtpremnica = .Item("RefOtpremnica").ToString()
                model.ReferencaPonuda = .Item("RefPonuda").ToString()
                model.ReferencaUgovor = .Item("RefUgovor").ToString()
                model.ReferencaPrimka = .Item("RefPrimka").ToString()
                model.ReferencaProjekt = .Item("RefProjekt").ToString()
                model.ReferencaKupac = .Item("RefKupac").ToString()
                model.SifraFina = .Item("SifraFina").ToString()
                model.DeliveryID = .Item("DeliveryID").ToString()
                model.DeliveryCity = .Item("DeliveryCity").ToString()
                model.DeliveryAdress = .Item("DeliveryAdress").ToString()
                ' A NULL or empty ProfileID falls back to "P1", the same value a new model starts
                ' with.
                If Not IsDBNull(.Item("ProfileID")) AndAlso .Item("ProfileID").ToString().Length > 0 Then
                    model.ProfileID = .Item("ProfileID").ToString()
                Else
                    model.ProfileID = "P1" ' default vrijednost
                End If
                ' For example "381" loads as 381, while NULL or "abc" falls back to 380.
                If Not IsDBNull(.Item("InvoiceTypeCode")) AndAlso IsNumeric(.Item("InvoiceTypeCode")) Then
                    model.InvoiceTypeCode = CInt(.Item("InvoiceTypeCode"))
                Else
                    model.InvoiceTypeCode = 380 ' default vrijednost
                End If
                ' The flag is set only when a date is stored, so a NULL date keeps the
                ' construction-time Datum but marks it as unused.
                If Not IsDBNull(.Item("RefDatum")) Then
                    model.Datum = CDate(.Item("RefDatum"))
                    model.DatumImaValue = True
                Else
                    model.DatumImaValue = False
                End If
                model.HRObracunPDVPoNaplati = .Item("HRObracunPDVPoNaplati").ToString()

            End If
            ' Closed explicitly because the reader is not wrapped in a Using block.
            .Close()
        End With
        Return model
    End Function

End Module

''' <summary>
''' Ekstenzija dokumenta koji služi isključivo za E-Račune.
''' </summary>
Public Class ERacunEkstenzijaModel
    Implements INotifyPropertyChanged

    Private _SifraFina As String
    Private _ReferencaNarudzbenica As String
    Private _ReferencaOtpremnica As String
    Private _ReferencaPonuda As String
    Private _ReferencaUgovor As String
    Private _ReferencaPrimka As String
    Private _ReferencaKupac As String
    Private _ReferencaProjekt As String
    Private _DeliveryID As String
    Private _DeliveryCity As String
    Private _DeliveryAdress As String
    ''' <summary>
    ''' Starts at "P1" so a new model and a loaded row with no ProfileID agree.
    ''' </summary>
    Private _ProfileID As String = "P1"
    ''' <summary>
    ''' Starts at 380, matching the loader's fallback for a missing or non-numeric code.
    ''' </summary>
    Private _InvoiceTypeCode As Integer = 380
    Private _HRObracunPDVPoNaplati As String

#Region "Properties"

    ''' <summary>
    ''' Raised by each notifying setter on every assignment, even when the value does not change.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' The name passed in is a literal string, so renaming a property without updating its Notify
    ''' call leaves bindings listening for the old name.
    ''' </summary>
    Private Sub Notify(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    Public Property SifraFina As String
        Set(value As String)
            _SifraFina = value
            Notify("SifraFina")
        End Set
        Get
            Return _SifraFina
        End Get
    End Property

    Public Property ReferencaNarudzbenica As String
        Set(value As String)
            _ReferencaNarudzbenica = value
            Notify("ReferencaNarudzbenica")
        End Set
        Get
            Return _ReferencaNarudzbenica
        End Get
    End Property
    Public Property ReferencaOtpremnica As String
        Set(value As String)
            _ReferencaOtpremnica = value
            Notify("ReferencaOtpremnica")
        End Set
        Get
            Return _ReferencaOtpremnica
        End Get
    End Property
    Public Property ReferencaPonuda As String
        Set(value As String)
            _ReferencaPonuda = value
            Notify("ReferencaPonuda")
        End Set
        Get
            Return _ReferencaPonuda
        End Get
    End Property
    Public Property ReferencaUgovor As String
        Set(value As String)
            _ReferencaUgovor = value
            Notify("ReferencaUgovor")
        End Set
        Get
            Return _ReferencaUgovor
        End Get
    End Property
    Public Property ReferencaPrimka As String
        Set(value As String)
            _ReferencaPrimka = value
            Notify("ReferencaPrimka")
        End Set
        Get
            Return _ReferencaPrimka
        End Get
    End Property
    Public Property ReferencaKupac As String
        Set(value As String)
            _ReferencaKupac = value
            Notify("ReferencaKupac")
        End Set
        Get
            Return _ReferencaKupac
        End Get
    End Property
    Public Property ReferencaProjekt As String
        Set(value As String)
            _ReferencaProjekt = value
            Notify("ReferencaProjekt")
        End Set
        Get
            Return _ReferencaProjekt
        End Get
    End Property
    Public Property DeliveryID As String
        Set(value As String)
            _DeliveryID = value
            Notify("DeliveryID")
        End Set
        Get
            Return _DeliveryID
        End Get
    End Property
    Public Property DeliveryCity As String
        Set(value As String)
            _DeliveryCity = value
            Notify("DeliveryCity")
        End Set
        Get
            Return _DeliveryCity
        End Get
    End Property
    Public Property DeliveryAdress As String
        Set(value As String)
            _DeliveryAdress = value
            Notify("DeliveryAdress")
        End Set
        Get
            Return _DeliveryAdress
        End Get
    End Property
    Public Property ProfileID As String
        Set(value As String)
            _ProfileID = value
            Notify("ProfileID")
        End Set
        Get
            Return _ProfileID
        End Get
    End Property
    Public Property InvoiceTypeCode As Integer
        Set(value As Integer)
            _InvoiceTypeCode = value
            Notify("InvoiceTypeCode")
        End Set
        Get
            Return _InvoiceTypeCode
        End Get
    End Property
    ''' <summary>
    ''' Auto-property with no change notification; it is set to the time the model is created and is
    ''' only meaningful when DatumImaValue is True.
    ''' </summary>
    Public Property Datum As Date = Date.Now


    ''' <summary>
    ''' Chooses between saving Datum and saving NULL; it does not raise PropertyChanged.
    ''' </summary>
    Public Property DatumImaValue As Boolean
    ''' <summary>
    ''' Saved and loaded as plain text with no default; a NULL column loads as an empty string.
    ''' </summary>
    Public Property HRObracunPDVPoNaplati As String
        Set(value As String)
            _HRObracunPDVPoNaplati = value
            Notify("HRObracunPDVPoNaplati")
        End Set
        Get
            Return _HRObracunPDVPoNaplati
        End Get
    End Property

#End Region


End Class
