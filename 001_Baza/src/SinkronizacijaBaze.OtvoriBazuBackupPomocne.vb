' Opens the main SQLite database, attaches a backup file to the same connection as schema BB, and
' loads tables into a fresh DataSet. It then sets up columns and relations and runs a fixed
' sequence of per-table checks, raising progress events between stages. Every check step receives
' one shared command bound to that connection. Import helpers map old IDs to new ones through the
' DataSet's NoviID column and build typed SQLite parameters from DataColumns.
Imports System.ComponentModel

Partial Public Class SinkronizacijaBaze
    Implements IDisposable
    Implements INotifyPropertyChanged

    Private Function NormativDajRoba(ByVal ID_Artikal As Integer, ByVal KolicinaNormativ As Decimal, ByVal _HashRoba As Hashtable, ByVal _NazivTablice As String) As Byte
        Dim komGetRoba As New SQLite.SQLiteCommand(KonekcijaBaza)
        Select Case _NazivTablice
            Case "FakturaArtikli"
                komGetRoba.CommandText = "SELECT "
            Case "FakturaArtikliMalo"
        End Select

    End Function

    ''' <summary>
    ''' Looks up stari_id in the named DataSet table and returns NoviID only when exactly one row
    ''' matches and its NoviID is non-empty. For example, ID 5 with NoviID 12 gives 12, while a null
    ''' NoviID (empty text) or zero or several matching rows give back 5.
    ''' </summary>
    Private Function UvozDajNoviID(ByVal tablica_ime As String, ByVal stari_id As Integer) As Integer
        'u slučaju da je zbog promjene poreze došlo do zabune sa tuđim ID-om
        Dim Dret() As DataRow = MojSet.Tables(tablica_ime).Select("ID = " & stari_id.ToString)
        If Dret.Length = 1 Then
            If Dret(0)("NoviID").ToString.Length > 0 Then
                Return Dret(0)("NoviID")
            Else
                Return stari_id
            End If
        Else
            Return stari_id
        End If
    End Function


    ''' <summary>
    ''' Names the parameter after the column with an @ prefix, so it matches placeholders built from
    ''' the same column names; column types other than Int32, String and Decimal leave DbType unset.
    ''' </summary>
    Private Function UvozKomandaDajParametar(ByVal kolona As DataColumn) As SQLite.SQLiteParameter
        Dim oPar As New SQLite.SQLiteParameter("@" & kolona.ColumnName)
        Select Case kolona.DataType.Name
            Case "Int32"
                oPar.DbType = DbType.Int32
            Case "String"
                oPar.DbType = DbType.String
            Case "Decimal"
                oPar.DbType = DbType.Decimal
        End Select
        Return oPar

    End Function

    ''' <summary>
    ''' Returns False with the exception message in strGreska if any step fails. The connection is
    ''' closed either way; rows are counted only when every step succeeded.
    ''' </summary>
    Public Function OtovoriBazuBackup(ByRef strGreska As String) As Boolean
        _MojSet = New DataSet
        KonekcijaBaza = New SQLite.SQLiteConnection(kGlavna.PutDoBaze)
        Try
            KonekcijaBaza.Open()
            ' Attaching the backup as BB lets later queries on this one connection read both
            ' databases.
            Dim kom As New SQLite.SQLiteCommand("ATTACH DATABASE @BackupPath AS BB", KonekcijaBaza)
            kom.Parameters.AddWithValue("@BackupPath", _BackupBazePath)
            kom.ExecuteNonQuery()
            ' Clearing the path parameter lets each following step reuse kom with its own
            ' parameters.
            kom.Parameters.Clear()
            BazaOdabrana = True
            InicijalizirajTablice(kom)
            RaiseEvent ProgresOpis("Dodajem kontrolne kolone")
            ' Control columns and relations are added before any of the checks run.
            DodajKolone()
            RaiseEvent ProgresOpis("Dodajem relacije")
            DodajRelacije()

            RaiseEvent ProgresOpis("Provjeravam dokumente")
            ProvijeraDokumenata(kom)
            RaiseEvent ProgresOpis("Provjeravam poreze")
            ProvijeraPoreza(kom)
            RaiseEvent ProgresOpis("Provjeravam po šifri")
            ProvijeraPoSifri(kom)
            RaiseEvent ProgresOpis("Provjeravam po nazivu")
            ProvijeraPoNazivu(kom)
            RaiseEvent ProgresOpis("Provjeravam po imenu")
            ProvijeraPoImenu(kom)
            RaiseEvent ProgresOpis("Provjeravam žiro račune")
            ProvijeraZiro(kom)
            RaiseEvent ProgresOpis("Provjeravam fondove")
            ProvijeraFondovi(kom)
            RaiseEvent ProgresOpis("Provjeravam stavke")
            ProvijeraAlatiArtikli(kom)
            RaiseEvent ProgresNapred()

            ProvijeraMasterDetail(kom)
            RaiseEvent ProgresNapred()

            ProvijeraNormativiGrupeArtikliNaziv(kom)
            RaiseEvent ProgresOpis("Provjeravam zabilješke")
            ProvijeraPlanerZabiljeske(kom)
            PrebrojiRedove()

        Catch ex As Exception
            strGreska = ex.Message
            _BazaOdabrana = False

        Finally
            ' Runs on success and failure alike; Disconnect swallows any error from Close or
            ' Dispose, so strGreska keeps the message of the step that failed.
            Disconnect()

        End Try

        Return _BazaOdabrana
    End Function
    Public Sub Disconnect()
        Try
            KonekcijaBaza.Close()
            KonekcijaBaza.Dispose()

        Catch ex As Exception

        End Try
    End Sub


End Class
