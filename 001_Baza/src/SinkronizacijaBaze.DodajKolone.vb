' Extends the in-memory tables of MojSet with working columns used to mark and show row changes
' during synchronisation. DodajKolone walks six groups of table names (_ImenaTablicaOsnovno,
' _ImenaTablicaOsnovnoArtikli, _ImenaTabliceDokumenti, _ImenaTablicaSifrarnici,
' _ImenaTablicaAlati, _ImenaTablicaAlatiArtikli) and gives every listed table the same six
' columns. A final pass adds only NoviID to eight fixed document-item tables. The tables must
' already be in MojSet before the call, and the method is meant to run once per schema, since
' adding a column name a second time fails.
Imports System.Data.SQLite
Imports System.ComponentModel

Partial Public Class SinkronizacijaBaze : Implements IDisposable, INotifyPropertyChanged


#Region "Dodani stuff 20181207"

    'Dodano 1.2.0.0
    'JAKO PAZI SVAKA STVAR MORA ISTO GLASITI

#End Region

    ''' <summary>
    ''' No value is ever assigned to the result, so callers get the Byte default of 0 whether or not
    ''' the columns were added.
    ''' </summary>
    Public Function DodajKolone() As Byte

        ' Any exception, such as a table name missing from MojSet (Tables returns Nothing) or a
        ' duplicate column name, stops the work at that point and is swallowed. Columns added
        ' before the failure stay in place.
        Try

            'Osnovna š ifrarnik
            For i As Integer = 0 To _ImenaTablicaOsnovno.Length - 1
                ' Each group gets the same set and order of columns, so code reading RowStatus,
                ' Akcija, Prikaz or NoviID can treat every table alike. The names must match
                ' exactly across all groups.
                With MojSet.Tables(_ImenaTablicaOsnovno(i)).Columns
                    .Add("RowStatus", GetType(Integer))
                    .Add("OpisStatus", GetType(String))
                    ' OpisStatusGrid is a computed expression column. It is never stored and
                    ' always shows the fixed prefix followed by the current OpisStatus text, for
                    ' example "x" gives "Promijenjena polja :x".
                    .Add("OpisStatusGrid", GetType(String), "'Promijenjena polja :' + OpisStatus")

                    .Add("Akcija", GetType(Integer))
                    .Add("Prikaz", GetType(Integer))

                    ' The default is set before DBNull is forbidden, so rows created afterwards
                    ' start with Prikaz = 1 instead of failing the non-null rule.
                    .Item("Prikaz").DefaultValue = 1
                    .Item("Prikaz").AllowDBNull = False
                    .Add("NoviID", GetType(Integer))
                End With
            Next

            For i As Integer = 0 To _ImenaTablicaOsnovnoArtikli.Length - 1 '_ImenaTablicaOsnovnoArtikli
                With MojSet.Tables(_ImenaTablicaOsnovnoArtikli(i)).Columns
                    .Add("RowStatus", GetType(Integer))
                    .Add("OpisStatus", GetType(String))

                    .Add("OpisStatusGrid", GetType(String), "'Promijenjena polja :' + OpisStatus")

                    .Add("Akcija", GetType(Integer))
                    .Add("Prikaz", GetType(Integer))
                    .Item("Prikaz").DefaultValue = 1
                    .Item("Prikaz").AllowDBNull = False
                    .Add("NoviID", GetType(Integer))
                End With
            Next

            'Dodavanje kolone o promjeni na svim ostalim tablicama i to tj ovih tablica
            For i As Integer = 0 To _ImenaTabliceDokumenti.Length - 1 '_ImenaTabliceDokumenti
                With MojSet.Tables(_ImenaTabliceDokumenti(i)).Columns
                    .Add("RowStatus", GetType(Integer))
                    .Add("OpisStatus", GetType(String))

                    .Add("OpisStatusGrid", GetType(String), "'Promijenjena polja :' + OpisStatus")

                    .Add("Akcija", GetType(Integer))
                    .Add("Prikaz", GetType(Integer))
                    .Item("Prikaz").DefaultValue = 1
                    .Item("Prikaz").AllowDBNull = False
                    .Add("NoviID", GetType(Integer))
                End With
            Next

            'Dodavanje kolone o promjeni na svim ostalim tablicama i to tj ovih tablica
            For i As Integer = 0 To _ImenaTablicaSifrarnici.Length - 1 '_ImenaTablicaSifrarnici
                With MojSet.Tables(_ImenaTablicaSifrarnici(i)).Columns
                    .Add("RowStatus", GetType(Integer))
                    .Add("OpisStatus", GetType(String))
                    .Add("OpisStatusGrid", GetType(String), "'Promijenjena polja :' + OpisStatus")

                    .Add("Akcija", GetType(Integer))
                    .Add("Prikaz", GetType(Integer))

                    .Item("Prikaz").DefaultValue = 1
                    .Item("Prikaz").AllowDBNull = False
                    .Add("NoviID", GetType(Integer))
                End With
            Next
            'Dodano 20200207
            For i As Integer = 0 To _ImenaTablicaAlati.Length - 1
                With MojSet.Tables(_ImenaTablicaAlati(i)).Columns
                    .Add("RowStatus", GetType(Integer))
                    .Add("OpisStatus", GetType(String))
                    .Add("OpisStatusGrid", GetType(String), "'Promijenjena polja :' + OpisStatus")

                    .Add("Akcija", GetType(Integer))
                    .Add("Prikaz", GetType(Integer))

                    .Item("Prikaz").DefaultValue = 1
                    .Item("Prikaz").AllowDBNull = False
                    .Add("NoviID", GetType(Integer))
                End With
            Next
            For i As Integer = 0 To _ImenaTablicaAlatiArtikli.Length - 1
                With MojSet.Tables(_ImenaTablicaAlatiArtikli(i)).Columns
                    .Add("RowStatus", GetType(Integer))
                    .Add("OpisStatus", GetType(String))
                    .Add("OpisStatusGrid", GetType(String), "'Promijenjena polja :' + OpisStatus")

                    .Add("Akcija", GetType(Integer))
                    .Add("Prikaz", GetType(Integer))

                    .Item("Prikaz").DefaultValue = 1
                    .Item("Prikaz").AllowDBNull = False
                    .Add("NoviID", GetType(Integer))
                End With
            Next
            ' The array literal is built anew here and again inside the loop, and both copies must
            ' list the same names in the same order so that index i picks a valid table.
            For i As Integer = 0 To {"PonudaArtikli", "DostavnicaArtikli",
                "DostavnicaMaloArtikli", "FakturaArtikli", "FakturaArtikliMalo",
                "FakturaArtikliMaloProlazni", "FakturaArtikliProlazni", "PonudaArtikliProlazni"}.Length - 1
                With MojSet.Tables({"PonudaArtikli", "DostavnicaArtikli",
                "DostavnicaMaloArtikli", "FakturaArtikli", "FakturaArtikliMalo",
                "FakturaArtikliMaloProlazni", "FakturaArtikliProlazni", "PonudaArtikliProlazni"}(i)).Columns
                    ' Only NoviID is added here. If one of these tables already got it in an
                    ' earlier group, Add throws a duplicate-name error and the catch ends the
                    ' method.
                    .Add("NoviID", GetType(Integer))
                End With
            Next


        Catch ex As Exception

        End Try

    End Function

End Class
