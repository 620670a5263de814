' Renumbers the invoices of one year and keeps the database and the in-memory table in step. It
' also sets up the class's default filter dates and first load. Renumeriraj reads the year's IDs
' in date order and gives them numbers 1, 2, 3 and so on. It writes those numbers inside one
' transaction and reformats each matching row's display number. If anything fails, it rolls back
' and restores the old in-memory values. _Sustav picks between the Fakture and FaktureMalo tables
' for every query.
Imports System.Data.SQLite
Partial Public Class Fakture
Implements IDisposable
    Implements ComponentModel.INotifyPropertyChanged
    Private m_StringFilter As String = String.Empty
    ''' <summary>
    ''' When 1, each query's " Fakture " table name is swapped for " FaktureMalo ". Any other value
    ''' leaves Fakture.
    ''' </summary>
    Private _Sustav As Integer = 0
    ''' <summary>
    ''' Starts True and is set True for the whole of a renumbering, then reset to False in the
    ''' Finally block.
    ''' </summary>
    Private _Popunjavam As Boolean = True
    Private _SelektiraniID As Integer = -1
    Private _IDOperater As Integer = -1

    Private disposedValue As Boolean = False ' To detect redundant calls
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

#Region "Renumeriranje"
    ''' <summary>
    ''' Returns True only after the commit succeeds. Any exception turns into False plus a message
    ''' box.
    ''' </summary>
    Public Function Renumeriraj() As Boolean


        Dim cmd As SQLiteCommand
        Dim dr As SQLiteDataReader
        Dim Trans As SQLiteTransaction = Nothing
        Dim sTemp As String
        ' Holds each changed DataRow's original BrojInt and Broj, recorded once per row, so the
        ' catch block can undo in-memory edits that the rollback cannot reach.
        Dim stareVrijednosti As New System.Collections.Generic.Dictionary(Of DataRow, Object())

        Using cn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)

            Try
                _Popunjavam = True
                Dim brojac As Integer
                Dim dr1() As DataRow
                Dim mList As New Hashtable
                Dim Entry As DictionaryEntry
                cn.Open()
                Trans = cn.BeginTransaction
                ' The year comes from m_DatumOd, so only invoices dated in the start year of the
                ' current filter are renumbered. Date order decides who gets number 1.
                cmd = New SQLiteCommand("Select ID FROM Fakture WHERE strftime('%Y',datum) = '" & m_DatumOd.Year.ToString & "' ORDER BY Datum", cn)
                If _Sustav = 1 Then
                    cmd.CommandText = cmd.CommandText.Replace(" Fakture ", " FaktureMalo ")
                End If
                cmd.Transaction = Trans
                dr = cmd.ExecuteReader
                brojac = 1
                While dr.Read
                    ' Maps invoice ID to its new sequential number. The numbers are fixed here, so
                    ' the Hashtable's unordered enumeration below does not change which number
                    ' each ID gets.
                    mList.Add(dr.Item(0), brojac)
                    brojac += 1
                End While
                dr.Close()
                dr = Nothing
                Dim mListE = mList.GetEnumerator
                While mListE.MoveNext
                    Entry = mListE.Current
                    ' The spaces around Fakture in this statement let the Replace below switch it
                    ' to FaktureMalo as well.
                    cmd.CommandText = "UPDATE Fakture SET Broj = " & Entry.Value.ToString & " WHERE ID = " & Entry.Key.ToString
                    If _Sustav = 1 Then
                        cmd.CommandText = cmd.CommandText.Replace(" Fakture ", " FaktureMalo ")
                    End If
                    Dim ii As Integer = cmd.ExecuteNonQuery
                    ' Only rows the database actually updated are mirrored into m_Tablica. IDs not
                    ' loaded in the table are skipped.
                    If ii > 0 Then
                        dr1 = m_Tablica.Select("ID=" & Entry.Key.ToString)
                        If dr1.Length = 1 Then
                            If Not stareVrijednosti.ContainsKey(dr1(0)) Then stareVrijednosti.Add(dr1(0), New Object() {dr1(0).Item("BrojInt"), dr1(0).Item("Broj")})
                            dr1(0).Item("BrojInt") = Entry.Value
                            Select Case bOpcijeTvrtka.NumeriranjeRacuna
                                Case NumColNum.Broj_Godina
                                    ' "00#" pads to at least three digits: BrojInt 7 gives 007,
                                    ' then a slash and the four-digit year, while 1234 stays 1234.
                                    dr1(0).Item("Broj") = Format(dr1(0).Item("BrojInt"), "00#") & "/" & Format(dr1(0).Item("Datum"), "yyyy")
                                Case NumColNum.Godina_Mjesec_Broj
                                    ' Four-digit year, a dash, two-digit month, then the padded
                                    ' number with no separator.
                                    dr1(0).Item("Broj") = Format(dr1(0).Item("Datum"), "yyyy") & "-" & Format(dr1(0).Item("Datum"), "MM") & Format(dr1(0).Item("BrojInt"), "00#")
                                Case NumColNum.CustomString
                                    If bOpcijeTvrtka.NumeriranjeCustomString.Length > 0 Then
                                        sTemp = bOpcijeTvrtka.NumeriranjeCustomString
                                        ' Tags are replaced shortest first. A tag such as <GG> is
                                        ' never touched by the <G> pass because its second
                                        ' character is not followed by ">".
                                        sTemp = sTemp.Replace("<G>", Format(dr1(0).Item("Datum"), "%y"))
                                        sTemp = sTemp.Replace("<GG>", Format(dr1(0).Item("Datum"), "yy"))
                                        sTemp = sTemp.Replace("<GGG>", Format(dr1(0).Item("Datum"), "yyy"))
                                        sTemp = sTemp.Replace("<GGGG>", Format(dr1(0).Item("Datum"), "yyyy"))
                                        sTemp = sTemp.Replace("<M>", Format(dr1(0).Item("Datum"), "%M"))
                                        sTemp = sTemp.Replace("<MM>", Format(dr1(0).Item("Datum"), "MM"))
                                        sTemp = sTemp.Replace("<MMM>", Format(dr1(0).Item("Datum"), "MMM"))
                                        sTemp = sTemp.Replace("<MMMM>", Format(dr1(0).Item("Datum"), "MMMM"))
                                        sTemp = sTemp.Replace("<D>", Format(dr1(0).Item("Datum"), "%d"))
                                        sTemp = sTemp.Replace("<DD>", Format(dr1(0).Item("Datum"), "dd"))
                                        sTemp = sTemp.Replace("<DDD>", Format(dr1(0).Item("Datum"), "ddd"))
                                        sTemp = sTemp.Replace("<DDDD>", Format(dr1(0).Item("Datum"), "dddd"))
                                        sTemp = sTemp.Replace("<B>", dr1(0).Item("BrojInt").ToString)
                                        ' Each pass builds a tag of n+1 B's and a format of n
                                        ' zeros plus "#". For n=2 that is <BBB> with "00#", so
                                        ' BrojInt 7 becomes 007. For n=1, <BB> with "0#" gives 07.
                                        For n = 1 To sTemp.Length - 1
                                            Dim sEx As String = "<"
                                            For i = 0 To n
                                                sEx &= "B"
                                            Next
                                            sEx &= ">"
                                            Dim ss As String = String.Empty
                                            For i = 0 To n - 1
                                                ss &= "0"
                                            Next
                                            ss &= "#"
                                            sTemp = sTemp.Replace(sEx, Format(dr1(0).Item("BrojInt"), ss))
                                        Next
                                        ' A null BrojDodatno removes the <DODATNO> tag instead of
                                        ' leaving it in the text.
                                        If Not IsDBNull(dr1(0).Item("BrojDodatno")) Then
                                            sTemp = sTemp.Replace("<DODATNO>", dr1(0).Item("BrojDodatno").ToString)
                                        Else
                                            sTemp = sTemp.Replace("<DODATNO>", String.Empty)
                                        End If
                                        dr1(0).Item("Broj") = sTemp
                                    Else
                                        ' An empty custom pattern falls back to the number/year
                                        ' layout.
                                        dr1(0).Item("Broj") = Format(dr1(0).Item("BrojInt"), "00#") & "/" & Format(dr1(0).Item("Datum"), "yyyy")
                                    End If
                            End Select
                        End If
                    End If
                End While
                Trans.Commit()
                Renumeriraj = True
            Catch ex As Exception
                Renumeriraj = False
                If Trans IsNot Nothing Then Trans.Rollback()
                ' Puts back every row touched before the failure, because those DataRow edits
                ' happen outside the transaction.
                For Each par In stareVrijednosti
                    par.Key.Item("BrojInt") = par.Value(0)
                    par.Key.Item("Broj") = par.Value(1)
                Next
                MsgBox(ex.Message)
            Finally
                cn.Close()
                _Popunjavam = False
            End Try
        End Using
        ' Logging happens only after success, and any logging error is swallowed so it cannot
        ' change the returned result.
        If Renumeriraj AndAlso bLog IsNot Nothing Then
            Try
                bLog.Upis(82, " godina " & m_DatumOd.Year.ToString, String.Empty, -1, _Sustav)
            Catch
            End Try
        End If
    End Function

#End Region

#Region "Konstruktori"
    ''' <summary>
    ''' Sets the default filter from the first second of the current year to the end of today, with
    ''' no partner. The "Stari" copies start equal to these values. The filter string and tables
    ''' must be built before Popuni loads data.
    ''' </summary>
    Public Sub New(mSustav As Integer)
        _Sustav = mSustav
        ' Registers this instance in kFakture before any loading runs.
        kFakture = Me
        m_DatumOd = New Date(Now.Year, 1, 1, 0, 0, 1)
        _StariDatumOd = m_DatumOd
        m_DatumDo = New Date(Now.Year, Now.Month, Now.Day, 23, 59, 59)
        _StariDatumDo = m_DatumDo
        m_Partner = -1
        FilterString()
        InicijalizirajTablice()
        Popuni(-1, "")
    End Sub
#End Region

#Region "PropertyChanged"

    ''' <summary>
    ''' Raises PropertyChanged with the given property name so bound listeners refresh.
    ''' </summary>
    Private Sub NotifyPropertyChanged(info As String)
        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(info))
    End Sub
#End Region

End Class
