Imports System.Data.SQLite

' Helpers that Printanje's loaders call.
Partial Public Class Printanje

    ''' <summary>
    ''' Adds the catalogue number (Artikli.Kataloski) to each goods line (artikal = 1) of
    ''' TablicaArtikli, for the exports that print the KataloskiBroj column; services get none.
    ''' </summary>
    Private Sub PopuniKataloski()
        If mTablicaArtikli Is Nothing Then Return
        If Not mTablicaArtikli.Columns.Contains("Kataloski") Then mTablicaArtikli.Columns.Add("Kataloski", GetType(String))
        ZaSvakiArtikal("SELECT Kataloski FROM Artikli WHERE ID = @ID",
                       Sub(red, vrijednost) red("Kataloski") = vrijednost)
    End Sub

    ''' <summary>
    ''' For the invoice's Excel export: with FakturaNabCijenaExcelMetoda on, each goods line's purchase
    ''' price (NabCijena) is the article's purchase price from the master data (Artikli.NabCijena);
    ''' with it off, the price stored on the invoice line stays.
    ''' </summary>
    Private Sub PostelajNabavneCijeneZaExcel()
        If mTablicaArtikli Is Nothing OrElse Not bOpcijeTvrtka.FakturaNabCijenaExcelMetoda Then Return
        ZaSvakiArtikal("SELECT NabCijena FROM Artikli WHERE ID = @ID",
                       Sub(red, vrijednost) If Not IsDBNull(vrijednost) Then red("NabCijena") = vrijednost)
    End Sub

    ''' <summary>Reads one value of the article of each goods line (artikal = 1; the orders' lines, all goods, leave it empty) and hands it to postavi.</summary>
    Private Sub ZaSvakiArtikal(sql As String, postavi As Action(Of DataRow, Object))
        Using con As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            con.Open()
            Using cmd As New SQLiteCommand(sql, con)
                cmd.Parameters.Add("@ID", DbType.Int32)
                For Each red As DataRow In mTablicaArtikli.Rows
                    If red.RowState = DataRowState.Deleted OrElse IsDBNull(red("IDArtikal")) Then Continue For
                    If Not IsDBNull(red("artikal")) AndAlso CInt(red("artikal")) <> 1 Then Continue For
                    cmd.Parameters("@ID").Value = red("IDArtikal")
                    Dim vrijednost As Object = cmd.ExecuteScalar()
                    If vrijednost IsNot Nothing Then postavi(red, vrijednost)
                Next
            End Using
        End Using
    End Sub

End Class
