Imports System.Data.SQLite
Imports System.IO

''' <summary>
''' The installer's public calls, used by the program's start: each opens (and if missing creates)
''' its database and gives it its schema. They return String.Empty on success, else the error text.
''' </summary>
Partial Public Class DatabaseSchemaInstaller

    ''' <summary>
    ''' The languages database (ConnectionStringJezici): table Opcije holds each company's settings
    ''' (OpcijeTvrtka) as an XML string, one row per IDTvrtka; tables Jezici (the languages, Osnovni
    ''' marks the base one) and JeziciTekst (a language's text for each caption) serve Jezici.TrenutniJezik; Predlosci holds the document templates (Jezici.Predlosci).
    ''' </summary>
    Public Shared ReadOnly SchemaJezici() As String = {
        "CREATE TABLE IF NOT EXISTS Opcije (IDTvrtka INTEGER PRIMARY KEY NOT NULL, OpcijeString TEXT)",
        "CREATE TABLE IF NOT EXISTS Jezici (ID INTEGER PRIMARY KEY NOT NULL, Naziv TEXT NOT NULL, Osnovni INTEGER NOT NULL DEFAULT 0)",
        "CREATE TABLE IF NOT EXISTS JeziciTekst (IDJezik INTEGER NOT NULL, Naziv TEXT NOT NULL, Tekst TEXT, PRIMARY KEY (IDJezik, Naziv))",
        "CREATE TABLE IF NOT EXISTS Predlosci (ID INTEGER PRIMARY KEY NOT NULL, Vrsta INTEGER NOT NULL, Naziv TEXT, Opcije TEXT)"}

    ''' <summary>
    ''' Creates the program's database when it is missing: CreateDatabase's whole script runs in one
    ''' transaction, rolled back when any statement fails. A database that already holds the table
    ''' Verzije is left as it is.
    ''' </summary>
    Public Function InstalirajBazu(ByVal connectionString As String) As String
        Try
            Using conn As SQLiteConnection = OtvoriIliKreiraj(connectionString)
                Using dbKomanda As New SQLiteCommand("SELECT COUNT(*) FROM sqlite_master WHERE type='table' AND name='Verzije'", conn)
                    If CInt(dbKomanda.ExecuteScalar) > 0 Then Return String.Empty

                    Using tran As SQLiteTransaction = conn.BeginTransaction
                        dbKomanda.Transaction = tran
                        Dim Greska As String = CreateDatabase(dbKomanda)
                        If Greska.Length > 0 Then
                            tran.Rollback()
                            Return Greska
                        End If
                        tran.Commit()
                    End Using
                End Using
            End Using
            Return String.Empty
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Creates the languages database when it is missing and gives it its tables, in one transaction;
    ''' existing tables are left as they are.
    ''' </summary>
    Public Function InstalirajBazuJezici(ByVal connectionString As String) As String
        Try
            Using conn As SQLiteConnection = OtvoriIliKreiraj(connectionString)
                Using tran As SQLiteTransaction = conn.BeginTransaction
                    For Each naredba As String In SchemaJezici
                        Using dbKomanda As New SQLiteCommand(naredba, conn, tran)
                            dbKomanda.ExecuteNonQuery()
                        End Using
                    Next
                    tran.Commit()
                End Using
            End Using
            Return String.Empty
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Opens the database of the connection string, creating the file (and its folder) when it is
    ''' missing, whatever FailIfMissing the program's connection string sets.
    ''' </summary>
    Private Shared Function OtvoriIliKreiraj(ByVal connectionString As String) As SQLiteConnection
        Dim csb As New SQLiteConnectionStringBuilder(connectionString)
        csb.FailIfMissing = False
        Dim folder As String = Path.GetDirectoryName(Path.GetFullPath(csb.DataSource))
        If Not Directory.Exists(folder) Then Directory.CreateDirectory(folder)
        Dim conn As New SQLiteConnection(csb.ToString)
        conn.Open()
        Return conn
    End Function

End Class
