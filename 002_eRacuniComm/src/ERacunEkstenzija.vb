Imports System.Data.SQLite

''' <summary>
''' One document's e-invoice extension (references, profile, invoice type code, VAT on payment),
''' loaded on construction through Baza's ERacunDodatnoHelper.UcitajERacunDodatno on a connection
''' of its own to connectionString (the caller passes no command). With no saved row it keeps the
''' model's defaults.
''' </summary>
Public Class ERacunEkstenzija
    Inherits ERacunEkstenzijaModel

    Public Sub New(connectionString As String, vrstaDokumenta As Integer, idDokument As Integer, dbKomanda As SQLiteCommand)
        Dim model As ERacunEkstenzijaModel
        Using db As New SQLiteConnection(connectionString)
            db.Open()
            Using komanda As New SQLiteCommand With {.Connection = db}
                model = UcitajERacunDodatno(komanda, idDokument, vrstaDokumenta)
            End Using
        End Using

        ' The loaded model's values, property by property.
        For Each svojstvo In GetType(ERacunEkstenzijaModel).GetProperties()
            If svojstvo.CanWrite Then svojstvo.SetValue(Me, svojstvo.GetValue(model))
        Next
    End Sub
End Class
