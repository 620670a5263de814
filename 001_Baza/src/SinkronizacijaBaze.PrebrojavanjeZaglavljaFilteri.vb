' Compares rows held in the in-memory DataSet `MojSet` with the same rows in an SQLite database
' and marks each row with status, action and changed-column fields. It then counts the rows per
' table that are marked for display, and it exposes those counts as bindable header labels. The
' class also holds the date-filter settings, including the filter expression built from them, and
' the import option flags. Every setter raises PropertyChanged through `NotifyPropertyChanged`, so
' a bound UI refreshes. The header getters read counts that only `PrebrojiRedove` writes, so that
' method must run after the rows are marked for the labels to change.
Imports System.Data.SQLite

Partial Public Class SinkronizacijaBaze
    Implements IDisposable, ComponentModel.INotifyPropertyChanged

#Region "Prebrojavanje"
    ''' <summary>
    ''' For every table named in `_ImenaTablicaProdajaRate`, looks up each DataSet row in SQLite by
    ''' its `RowID` and sets the row's `OpisStatus`, `RowStatus`, `Akcija` and `Prikaz`. The caller
    ''' supplies the command, and the method reuses it for each query. The DataSet rows need
    ''' `RowID`, `Broj`, `Datum`, `OpisStatus`, `RowStatus`, `Akcija` and `Prikaz` columns, plus
    ''' either `Partner` or `IDPartner`.
    ''' </summary>
    Private Function ProvijeraProdajaNaRate(dbKomanda As SQLiteCommand) As Boolean
        Dim imalipromjenu As Integer
        Dim imalipromjenuPartner As Boolean
        Dim imalipromjenuBroj As Boolean
        Dim imalipromjenuString As String
        Dim dbReader As SQLiteDataReader


        ' The flags are reset again for each row inside the loop, so nothing carries over from one
        ' row to the next.
        imalipromjenuString = String.Empty
        ' An empty name array or an empty table skips the loops, and no row is touched.
        For ul = 0 To _ImenaTablicaProdajaRate.Length - 1
            For i = 0 To Me.MojSet.Tables(_ImenaTablicaProdajaRate(ul)).Rows.Count - 1
                imalipromjenuString = String.Empty
                imalipromjenu = 0
                imalipromjenuBroj = False
                imalipromjenuPartner = False

                ' The table name is joined into the SQL text because a parameter cannot name a
                ' table, while the row key goes in as a parameter. Aliasing rowid as `RowID` puts
                ' it in reader column 0, ahead of the table's own columns.
                dbKomanda.CommandText = "SELECT  rowid AS RowID,* FROM " & Me.MojSet.Tables(_ImenaTablicaProdajaRate(ul)).TableName &
                                        " WHERE rowid = @RowID"
                ' Parameters from the previous row's query are removed first, so `@RowID` is never
                ' added twice to the shared command.
                dbKomanda.Parameters.Clear()
                dbKomanda.Parameters.AddWithValue("@RowID", Me.MojSet.Tables(_ImenaTablicaProdajaRate(ul)).Rows(i).Item("RowID"))
                ' The reader returns at most one row, because rowid is unique in SQLite.
                dbReader = dbKomanda.ExecuteReader

                ' If a row comes back, the database still holds that record and it is classified
                ' as changed. If no row comes back, the else branch marks it as having no
                ' counterpart.
                If dbReader.Read Then
                    ' Broj, Partner and Datum are compared as strings, so values that differ only
                    ' in type but print the same text count as equal.
                    If dbReader.GetOrdinal("Broj") > -1 Then
                        If dbReader.Item("Broj").ToString <> Me.MojSet.Tables(_ImenaTablicaProdajaRate(ul)).Rows(i).Item("Broj").ToString Then imalipromjenuBroj = True
                    End If

                    ' Tables that have no `Partner` column are compared on `IDPartner` instead.
                    ' Either way the result sets the single partner flag.
                    If dbReader.GetOrdinal("Partner") > -1 Then
                        If dbReader.Item("Partner").ToString <> Me.MojSet.Tables(_ImenaTablicaProdajaRate(ul)).Rows(i).Item("Partner").ToString Then imalipromjenuPartner = True
                    Else
                        If dbReader.Item("IDPartner").ToString <> Me.MojSet.Tables(_ImenaTablicaProdajaRate(ul)).Rows(i).Item("IDPartner").ToString Then imalipromjenuPartner = True
                    End If

                    ' A changed date is kept as 1 in an Integer flag and is used below only to
                    ' raise a change to a collision.
                    If dbReader.GetOrdinal("Datum") > -1 Then
                        If dbReader.Item("Datum").ToString <> Me.MojSet.Tables(_ImenaTablicaProdajaRate(ul)).Rows(i).Item("Datum").ToString Then imalipromjenu = 1
                    End If

                    ' Starts at 1 to skip the `RowID` column. The DataSet column at each index is
                    ' compared with the reader column at the same index, so the DataSet table must
                    ' list its columns in the same order as `rowid, *`.
                    For nn = 1 To dbReader.FieldCount - 1
                        If Me.MojSet.Tables(_ImenaTablicaProdajaRate(ul)).Rows(i).Item(nn).ToString <> dbReader.Item(nn).ToString Then
                            ' Each differing column name is added after a newline. For example, if
                            ' `Broj` and `Datum` differ, the text is
                            ' newline+"Broj"+newline+"Datum", which begins with a newline.
                            imalipromjenuString = imalipromjenuString & vbNewLine & Me.MojSet.Tables(_ImenaTablicaProdajaRate(ul)).Columns(nn).ColumnName
                        End If
                    Next
                    ' The list of changed column names is stored on the row for display, and
                    ' `Prikaz` = 1 marks the row for counting and showing.
                    Me.MojSet.Tables(_ImenaTablicaProdajaRate(ul)).Rows(i).Item("OpisStatus") = imalipromjenuString
                    Me.MojSet.Tables(_ImenaTablicaProdajaRate(ul)).Rows(i).Item("Prikaz") = 1
                    ' `Akcija` becomes 2 when any two of the three key fields differ (Broj with
                    ' Partner, Broj with Datum, or Partner with Datum). Otherwise it becomes 1,
                    ' including when none of them differ. For example, if only Datum changed, the
                    ' result is 1. If Partner and Datum changed, the result is 2. `RowStatus` is 1
                    ' on every path of this branch.
                    If imalipromjenuBroj Then
                        If imalipromjenuPartner Then
                            Me.MojSet.Tables(_ImenaTablicaProdajaRate(ul)).Rows(i).Item("RowStatus") = 1
                            Me.MojSet.Tables(_ImenaTablicaProdajaRate(ul)).Rows(i).Item("Akcija") = 2 'koliizja
                        Else
                            If imalipromjenu > 0 Then
                                Me.MojSet.Tables(_ImenaTablicaProdajaRate(ul)).Rows(i).Item("RowStatus") = 1
                                Me.MojSet.Tables(_ImenaTablicaProdajaRate(ul)).Rows(i).Item("Akcija") = 2 'koliizja
                            Else
                                Me.MojSet.Tables(_ImenaTablicaProdajaRate(ul)).Rows(i).Item("RowStatus") = 1 'imala promjen
                                Me.MojSet.Tables(_ImenaTablicaProdajaRate(ul)).Rows(i).Item("Akcija") = 1 'Update - nema vise podataka
                            End If
                        End If
                    Else
                        If imalipromjenuPartner Then
                            If imalipromjenu > 0 Then
                                Me.MojSet.Tables(_ImenaTablicaProdajaRate(ul)).Rows(i).Item("RowStatus") = 1
                                Me.MojSet.Tables(_ImenaTablicaProdajaRate(ul)).Rows(i).Item("Akcija") = 2 'koliizja
                            Else
                                Me.MojSet.Tables(_ImenaTablicaProdajaRate(ul)).Rows(i).Item("RowStatus") = 1
                                Me.MojSet.Tables(_ImenaTablicaProdajaRate(ul)).Rows(i).Item("Akcija") = 1 'Update - nema vise podataka
                            End If
                        Else
                            Me.MojSet.Tables(_ImenaTablicaProdajaRate(ul)).Rows(i).Item("RowStatus") = 1
                            Me.MojSet.Tables(_ImenaTablicaProdajaRate(ul)).Rows(i).Item("Akcija") = 1 'Update - nema vise podataka
                        End If
                    End If

                Else
                    ' The row's rowid is absent from the database, so it gets `RowStatus` 0 and
                    ' `Akcija` 0, with an empty change list. It is still marked with `Prikaz` 1,
                    ' so it is shown and counted.
                    Me.MojSet.Tables(_ImenaTablicaProdajaRate(ul)).Rows(i).Item("OpisStatus") = imalipromjenuString
                    Me.MojSet.Tables(_ImenaTablicaProdajaRate(ul)).Rows(i).Item("RowStatus") = 0
                    Me.MojSet.Tables(_ImenaTablicaProdajaRate(ul)).Rows(i).Item("Akcija") = 0
                    Me.MojSet.Tables(_ImenaTablicaProdajaRate(ul)).Rows(i).Item("Prikaz") = 1
                End If
                ' The reader is closed before the next iteration changes `CommandText` and runs
                ' the shared command again.
                dbReader.Close()
            Next
        Next

    End Function

    ''' <summary>
    ''' Same classification as `ProvijeraProdajaNaRate`, row by row, but run over the tables named
    ''' in `_ImenaTabliceDokumenti`. A change to the rules in one method has to be copied into the
    ''' other to keep the two groups consistent.
    ''' </summary>
    Private Function ProvijeraDokumenata(dbKomanda As SQLiteCommand) As Boolean
        Dim imalipromjenu As Integer
        Dim imalipromjenuPartner As Boolean
        Dim imalipromjenuBroj As Boolean
        Dim imalipromjenuString As String
        Dim dbReader As SQLiteDataReader


        imalipromjenuString = String.Empty
        For ul = 0 To _ImenaTabliceDokumenti.Length - 1
            For i = 0 To Me.MojSet.Tables(_ImenaTabliceDokumenti(ul)).Rows.Count - 1
                imalipromjenuString = String.Empty
                imalipromjenu = 0
                imalipromjenuBroj = False
                imalipromjenuPartner = False

                dbKomanda.CommandText = "SELECT  rowid AS RowID,* FROM " & Me.MojSet.Tables(_ImenaTabliceDokumenti(ul)).TableName &
                                        " WHERE rowid = @RowID"
                dbKomanda.Parameters.Clear()
                dbKomanda.Parameters.AddWithValue("@RowID", Me.MojSet.Tables(_ImenaTabliceDokumenti(ul)).Rows(i).Item("RowID"))
                dbReader = dbKomanda.ExecuteReader

                If dbReader.Read Then
                    If dbReader.GetOrdinal("Broj") > -1 Then
                        If dbReader.Item("Broj").ToString <> Me.MojSet.Tables(_ImenaTabliceDokumenti(ul)).Rows(i).Item("Broj").ToString Then imalipromjenuBroj = True
                    End If

                    If dbReader.GetOrdinal("Partner") > -1 Then
                        If dbReader.Item("Partner").ToString <> Me.MojSet.Tables(_ImenaTabliceDokumenti(ul)).Rows(i).Item("Partner").ToString Then imalipromjenuPartner = True
                    Else
                        If dbReader.Item("IDPartner").ToString <> Me.MojSet.Tables(_ImenaTabliceDokumenti(ul)).Rows(i).Item("IDPartner").ToString Then imalipromjenuPartner = True
                    End If

                    If dbReader.GetOrdinal("Datum") > -1 Then
                        If dbReader.Item("Datum").ToString <> Me.MojSet.Tables(_ImenaTabliceDokumenti(ul)).Rows(i).Item("Datum").ToString Then imalipromjenu = 1
                    End If

                    For nn = 1 To dbReader.FieldCount - 1
                        If Me.MojSet.Tables(_ImenaTabliceDokumenti(ul)).Rows(i).Item(nn).ToString <> dbReader.Item(nn).ToString Then
                            imalipromjenuString = imalipromjenuString & vbNewLine & Me.MojSet.Tables(_ImenaTabliceDokumenti(ul)).Columns(nn).ColumnName
                        End If
                    Next
                    Me.MojSet.Tables(_ImenaTabliceDokumenti(ul)).Rows(i).Item("OpisStatus") = imalipromjenuString
                    Me.MojSet.Tables(_ImenaTabliceDokumenti(ul)).Rows(i).Item("Prikaz") = 1
                    If imalipromjenuBroj Then
                        If imalipromjenuPartner Then
                            Me.MojSet.Tables(_ImenaTabliceDokumenti(ul)).Rows(i).Item("RowStatus") = 1
                            Me.MojSet.Tables(_ImenaTabliceDokumenti(ul)).Rows(i).Item("Akcija") = 2 'koliizja
                        Else
                            If imalipromjenu > 0 Then
                                Me.MojSet.Tables(_ImenaTabliceDokumenti(ul)).Rows(i).Item("RowStatus") = 1
                                Me.MojSet.Tables(_ImenaTabliceDokumenti(ul)).Rows(i).Item("Akcija") = 2 'koliizja
                            Else
                                Me.MojSet.Tables(_ImenaTabliceDokumenti(ul)).Rows(i).Item("RowStatus") = 1 'imala promjen
                                Me.MojSet.Tables(_ImenaTabliceDokumenti(ul)).Rows(i).Item("Akcija") = 1 'Update - nema vise podataka
                            End If
                        End If
                    Else
                        If imalipromjenuPartner Then
                            If imalipromjenu > 0 Then
                                Me.MojSet.Tables(_ImenaTabliceDokumenti(ul)).Rows(i).Item("RowStatus") = 1
                                Me.MojSet.Tables(_ImenaTabliceDokumenti(ul)).Rows(i).Item("Akcija") = 2 'koliizja
                            Else
                                Me.MojSet.Tables(_ImenaTabliceDokumenti(ul)).Rows(i).Item("RowStatus") = 1
                                Me.MojSet.Tables(_ImenaTabliceDokumenti(ul)).Rows(i).Item("Akcija") = 1 'Update - nema vise podataka
                            End If
                        Else
                            Me.MojSet.Tables(_ImenaTabliceDokumenti(ul)).Rows(i).Item("RowStatus") = 1
                            Me.MojSet.Tables(_ImenaTabliceDokumenti(ul)).Rows(i).Item("Akcija") = 1 'Update - nema vise podataka
                        End If
                    End If

                Else
                    Me.MojSet.Tables(_ImenaTabliceDokumenti(ul)).Rows(i).Item("OpisStatus") = imalipromjenuString
                    Me.MojSet.Tables(_ImenaTabliceDokumenti(ul)).Rows(i).Item("RowStatus") = 0
                    Me.MojSet.Tables(_ImenaTabliceDokumenti(ul)).Rows(i).Item("Akcija") = 0
                    Me.MojSet.Tables(_ImenaTabliceDokumenti(ul)).Rows(i).Item("Prikaz") = 1
                End If
                dbReader.Close()
            Next
        Next

    End Function
    ''' <summary>
    ''' Counts the rows in each named table whose `Prikaz` is above -1, so rows the check methods
    ''' set to 1 are included. It stores each count in the matching `_IntHeader` field and then
    ''' raises change notifications so bound labels re-read them. Each table name must exist in
    ''' `MojSet`, because indexing a missing table by name returns Nothing and the following
    ''' `.Select` call would then fail.
    ''' </summary>
    Public Function PrebrojiRedove() As Byte
        '========================================================================= NABAVA ##########################################
        _IntHeaderNabavaNarudzbenice = Me.MojSet.Tables("Narudzbenica").Select("Prikaz > -1").Length
        _IntHeaderNabavaDostavniceDobavljaca = Me.MojSet.Tables("DostavniceDobavljaca").Select("Prikaz > -1").Length
        _IntHeaderNabavaUlazniRacuni = Me.MojSet.Tables("UFakture").Select("Prikaz > -1").Length
        _IntHeaderNabavaPovratniceDobavljacu = Me.MojSet.Tables("PovratDobavljacima").Select("Prikaz > -1").Length


        '========================================================================= PRODAJA ##########################################
        _IntHeaderProdajaPonude = Me.MojSet.Tables("Ponude").Select("Prikaz > -1").Length
        _IntHeaderProdajaPovratniceKupca = Me.MojSet.Tables("PovratKupcima").Select("Prikaz > -1").Length
        ' Otpremnice and Računi each combine two tables. For example, 3 matching rows in
        ' `Dostavnice` and 2 in `DostavniceMalo` give a count of 5.
        _IntHeaderProdajaOtpremnice = Me.MojSet.Tables("Dostavnice").Select("Prikaz > -1").Length + Me.MojSet.Tables("DostavniceMalo").Select("Prikaz > -1").Length
        _IntHeaderProdajaRacuni = Me.MojSet.Tables("Fakture").Select("Prikaz > -1").Length + Me.MojSet.Tables("FaktureMalo").Select("Prikaz > -1").Length

        '========================================================================= OSNOVNO ##########################################
        _IntHeaderOsnovniPorezi = Me.MojSet.Tables("Porezi").Select("Prikaz > -1").Length
        _IntHeaderOsnovniArtikli = Me.MojSet.Tables("Artikli").Select("Prikaz > -1").Length
        _IntHeaderOsnovniUsluge = Me.MojSet.Tables("Usluge").Select("Prikaz > -1").Length
        _IntHeaderOsnovniPartneri = Me.MojSet.Tables("Partneri").Select("Prikaz > -1").Length
        _IntHeaderOsnovniNormativiGrupeGrupe = Me.MojSet.Tables("Normativ").Select("Prikaz > -1").Length
        _IntHeaderOsnovniNormativiGrupeNornativi = Me.MojSet.Tables("NormativPravi").Select("Prikaz > -1").Length

        '========================================================================= ALATI ##########################################
        _IntHeaderAlatiZiroRacuni = Me.MojSet.Tables("Zirac").Select("Prikaz > -1").Length
        _IntHeaderAlatiFondovi = Me.MojSet.Tables("Fondovi").Select("Prikaz > -1").Length
        _IntHeaderAlatiPlaner = Me.MojSet.Tables("Planer").Select("Prikaz > -1").Length
        _IntHeaderAlatiPodsjetnik = Me.MojSet.Tables("Zabiljeske").Select("Prikaz > -1").Length
        _IntHeaderAlatiTecajna = Me.MojSet.Tables("Valute").Select("Prikaz > -1").Length

        '========================================================================= SIFRARNIK ##########################################
        _IntHeaderSifrarniciDostavljaci = Me.MojSet.Tables("Operateri").Select("Prikaz > -1").Length
        _IntHeaderSifrarniciGrupe = Me.MojSet.Tables("Grupe").Select("Prikaz > -1").Length
        _IntHeaderSifrarniciGrupePartnera = Me.MojSet.Tables("GrupePartnera").Select("Prikaz > -1").Length
        _IntHeaderSifrarniciMjere = Me.MojSet.Tables("Mjere").Select("Prikaz > -1").Length
        _IntHeaderSifrarniciNaciniPlacanja = Me.MojSet.Tables("NacinPlacanja").Select("Prikaz > -1").Length
        _IntHeaderSifrarniciSkladista = Me.MojSet.Tables("Skladista").Select("Prikaz > -1").Length
        _IntHeaderSifrarniciVozila = Me.MojSet.Tables("Vozila").Select("Prikaz > -1").Length


        ' Notifications are raised only after every count field is written, so each getter that a
        ' listener calls sees the new numbers.
        NotifyPropertyChanged("HeaderSifrarniciDostavljaci")
        NotifyPropertyChanged("HeaderSifrarniciGrupe")
        NotifyPropertyChanged("HeaderSifrarniciGrupePartnera")
        NotifyPropertyChanged("HeaderSifrarniciMjere")
        NotifyPropertyChanged("HeaderSifrarniciNaciniPlacanja")
        NotifyPropertyChanged("HeaderSifrarniciSkladista")
        NotifyPropertyChanged("HeaderSifrarniciVozila")

        NotifyPropertyChanged("HeaderNabavaPovratniceDobavljacu")
        NotifyPropertyChanged("HeaderNabavaUlazniRacuni")
        NotifyPropertyChanged("HeaderNabavaDostavniceDobavljaca")
        NotifyPropertyChanged("HeaderNabavaNarudzbenice")
        ' The group totals are notified together with their items, because their getters add up
        ' several of the fields set above.
        NotifyPropertyChanged("HeaderNabava")

        NotifyPropertyChanged("HeaderProdajaPonude")
        NotifyPropertyChanged("HeaderProdajaPovratniceKupca")
        NotifyPropertyChanged("HeaderProdajaOtpremnice")
        NotifyPropertyChanged("HeaderProdajaRacuni")
        NotifyPropertyChanged("HeaderProdaja")

        NotifyPropertyChanged("HeaderAlati")
        NotifyPropertyChanged("HeaderAlatiZiroRacuni")
        NotifyPropertyChanged("HeaderAlatiFondovi")
        NotifyPropertyChanged("HeaderAlatiPlaner")
        NotifyPropertyChanged("HeaderAlatiTecajna")
        NotifyPropertyChanged("HeaderAlatiPodsjetnik")

        NotifyPropertyChanged("HeaderSifrarnici")
        NotifyPropertyChanged("HeaderOsnovniPartneri")
        NotifyPropertyChanged("HeaderOsnovniUsluge")
        NotifyPropertyChanged("HeaderOsnovniArtikli")
        NotifyPropertyChanged("HeaderOsnovniPorezi")
        NotifyPropertyChanged("HeaderOsnovniNormativiGrupeGrupe")
        NotifyPropertyChanged("HeaderOsnovniNormativiGrupeNormativi")
        NotifyPropertyChanged("HeaderOsnovniNormativiGrupe")
        NotifyPropertyChanged("HeaderOsnovni")

    End Function


    ''' <summary>
    ''' Header properties are read-only in effect: each getter builds "label (count)" from the count
    ''' fields, and each setter ignores its value and only raises a notification.
    ''' </summary>
    Public Property HeaderNabava As String
        Get
            ' In VB `+` binds tighter than `&`, so the four counts are added before the text is
            ' joined. Counts of 2, 1, 0 and 3 give "Nabava (6)".
            Return "Nabava (" & Me._IntHeaderNabavaNarudzbenice + Me._IntHeaderNabavaDostavniceDobavljaca + Me._IntHeaderNabavaUlazniRacuni + Me._IntHeaderNabavaPovratniceDobavljacu & ")"
        End Get
        Set(value As String)
            ' The assigned value is discarded, so assigning only makes bindings re-read the
            ' getter.
            NotifyPropertyChanged("HeaderNabava")
        End Set
    End Property

    ''' <summary>
    ''' Item headers show one count field. Those fields change only when `PrebrojiRedove` runs.
    ''' </summary>
    Public Property HeaderNabavaNarudzbenice As String
        Get
            Return "Narudžbenice robe (" & Me._IntHeaderNabavaNarudzbenice.ToString & ")"
        End Get
        Set(value As String)
            NotifyPropertyChanged("HeaderNabavaNarudzbenice")
        End Set
    End Property

    Public Property HeaderNabavaDostavniceDobavljaca As String
        Get
            Return "Dostavnice dobavljača (" & Me._IntHeaderNabavaDostavniceDobavljaca.ToString & ")"
        End Get
        Set(value As String)
            NotifyPropertyChanged("HeaderNabavaDostavniceDobavljaca")
        End Set
    End Property

    Public Property HeaderNabavaUlazniRacuni As String
        Get
            Return "Ulazni računi (" & Me._IntHeaderNabavaUlazniRacuni.ToString & ")"
        End Get
        Set(value As String)
            NotifyPropertyChanged("HeaderNabavaUlazniRacuni")
        End Set
    End Property

    Public Property HeaderNabavaPovratniceDobavljacu As String
        Get
            Return "Povratnice dobavljaču (" & Me._IntHeaderNabavaPovratniceDobavljacu.ToString & ")"
        End Get
        Set(value As String)
            NotifyPropertyChanged("HeaderNabavaPovratniceDobavljacu")
        End Set
    End Property

    Public Property HeaderProdaja As String
        Get
            ' Sums the four sales counts, where Otpremnice and Računi already include both of
            ' their tables.
            Return "Prodaja (" & Me._IntHeaderProdajaPonude + Me._IntHeaderProdajaPovratniceKupca + Me._IntHeaderProdajaOtpremnice + Me._IntHeaderProdajaRacuni & ")"
        End Get
        Set(value As String)
            NotifyPropertyChanged("HeaderProdaja")
        End Set
    End Property


    Public Property HeaderProdajaPonude As String
        Get
            Return "Ponude kupcima (" & Me._IntHeaderProdajaPonude.ToString & ")"
        End Get
        Set(value As String)
            NotifyPropertyChanged("HeaderProdajaPonude")
        End Set
    End Property

    Public Property HeaderProdajaPovratniceKupca As String
        Get
            Return "Povratnice kupaca (" & Me._IntHeaderProdajaPovratniceKupca.ToString & ")"
        End Get
        Set(value As String)
            NotifyPropertyChanged("HeaderProdajaPovratniceKupca")
        End Set
    End Property

    Public Property HeaderProdajaOtpremnice As String
        Get
            ' This count already includes both delivery tables, added in `PrebrojiRedove`.
            Return "Otpremnice (" & Me._IntHeaderProdajaOtpremnice.ToString & ")"
        End Get
        Set(value As String)
            NotifyPropertyChanged("HeaderProdajaVeleprodajaOtpremnice")
        End Set
    End Property

    Public Property HeaderProdajaRacuni As String
        Get
            ' This count already includes both invoice tables, added in `PrebrojiRedove`.
            Return "Računi (" & Me._IntHeaderProdajaRacuni.ToString & ")"
        End Get
        Set(value As String)
            NotifyPropertyChanged("HeaderProdajaVeleprodajaRacuni")
        End Set
    End Property


    Public Property HeaderOsnovni As String
        Get
            ' Sums six counts, which include both normative counts, so "Normativi i grupe
            ' artikala" is part of this total too.
            Return "Osnovni podatci (" & Me._IntHeaderOsnovniArtikli + Me._IntHeaderOsnovniNormativiGrupeGrupe + Me._IntHeaderOsnovniNormativiGrupeNornativi + Me._IntHeaderOsnovniPartneri + Me._IntHeaderOsnovniPorezi + Me._IntHeaderOsnovniUsluge & ")"
        End Get
        Set(value As String)
            NotifyPropertyChanged("HeaderOsnovni")
        End Set
    End Property

    Public Property HeaderOsnovniPorezi As String
        Get
            Return "Porezi (" & Me._IntHeaderOsnovniPorezi.ToString & ")"
        End Get
        Set(value As String)
            NotifyPropertyChanged("HeaderOsnovniPorezi")
        End Set
    End Property

    Public Property HeaderOsnovniArtikli As String
        Get
            Return "Artikli (" & Me._IntHeaderOsnovniArtikli.ToString & ")"
        End Get
        Set(value As String)
            NotifyPropertyChanged("HeaderOsnovniArtikli")
        End Set
    End Property

    Public Property HeaderOsnovniUsluge As String
        Get
            Return "Usluge (" & Me._IntHeaderOsnovniUsluge.ToString & ")"
        End Get
        Set(value As String)
            NotifyPropertyChanged("HeaderUsluge")
        End Set
    End Property

    Public Property HeaderOsnovniPartneri As String
        Get
            Return "Dobavljači i kupci (" & Me._IntHeaderOsnovniPartneri.ToString & ")"
        End Get
        Set(value As String)
            NotifyPropertyChanged("HeaderOsnovniPartneri")
        End Set
    End Property

    Public Property HeaderOsnovniNormativiGrupe As String
        Get
            ' The sum of the two normative counts. For example, 4 normatives and 2 groups give
            ' "Normativi i grupe artikala (6)".
            Return "Normativi i grupe artikala (" & Me._IntHeaderOsnovniNormativiGrupeNornativi + Me._IntHeaderOsnovniNormativiGrupeGrupe & ")"
        End Get
        Set(value As String)
            NotifyPropertyChanged("HeaderOsnovniNormativiGrupe")
        End Set
    End Property

    Public Property HeaderOsnovniNormativiGrupeNormativi As String
        Get
            Return "Normativi (" & Me._IntHeaderOsnovniNormativiGrupeNornativi.ToString & ")"
        End Get
        Set(value As String)
            NotifyPropertyChanged("HeaderOsnovniNormativiGrupeNormativi")
        End Set
    End Property
    Public Property HeaderOsnovniNormativiGrupeGrupe As String
        Get
            Return "Grupe artikala (" & Me._IntHeaderOsnovniNormativiGrupeGrupe.ToString & ")"
        End Get
        Set(value As String)
            NotifyPropertyChanged("HeaderOsnovniNormativiGrupeGrupe")
        End Set
    End Property

    Public Property HeaderAlatiZiroRacuni As String
        Get
            Return "Žiro računi (" & Me._IntHeaderAlatiZiroRacuni.ToString & ")"
        End Get
        Set(value As String)
            NotifyPropertyChanged("HeaderAlatiZiroRacuni")
        End Set
    End Property

    Public Property HeaderAlati As String
        Get
            ' Sums the five tools counts: planner, funds, reminders, exchange rates and bank
            ' accounts.
            Return "Alati (" & Me._IntHeaderAlatiPlaner + Me._IntHeaderAlatiFondovi + Me._IntHeaderAlatiPodsjetnik + Me._IntHeaderAlatiTecajna + Me._IntHeaderAlatiZiroRacuni & ")"
        End Get
        Set(value As String)
            NotifyPropertyChanged("HeaderAlati")
        End Set
    End Property

    Public Property HeaderAlatiPlaner As String
        Get
            Return "Planer (" & Me._IntHeaderAlatiPlaner.ToString & ")"
        End Get
        Set(value As String)
            NotifyPropertyChanged("HeaderAlatiPlaner")
        End Set
    End Property

    Public Property HeaderAlatiFondovi As String
        Get
            Return "Fondovi (" & Me._IntHeaderAlatiFondovi.ToString & ")"
        End Get
        Set(value As String)
            NotifyPropertyChanged("HeaderAlatiFondovi")
        End Set
    End Property


    Public Property HeaderAlatiTecajna As String
        Get
            Return "Tečajna lista (" & Me._IntHeaderAlatiTecajna.ToString & ")"
        End Get
        Set(value As String)
            NotifyPropertyChanged("HeaderAlatiTecajna")
        End Set
    End Property

    Public Property HeaderAlatiPodsjetnik As String
        Get
            Return "Podsjetnik (" & Me._IntHeaderAlatiPodsjetnik.ToString & ")"
        End Get
        Set(value As String)
            NotifyPropertyChanged("HeaderAlatiPodsjetnik")
        End Set
    End Property


    Public Property HeaderSifrarnici As String
        Get
            ' Sums all seven code-list counts before joining the text, for the same precedence
            ' reason as the other totals.
            Return "Šifrarnici (" & Me._IntHeaderSifrarniciGrupe + Me._IntHeaderSifrarniciMjere + Me._IntHeaderSifrarniciNaciniPlacanja + Me._IntHeaderSifrarniciSkladista + Me._IntHeaderSifrarniciGrupePartnera + Me._IntHeaderSifrarniciDostavljaci + Me._IntHeaderSifrarniciVozila & ")"
        End Get
        Set(value As String)
            NotifyPropertyChanged("HeaderSifrarniciGrupe")
        End Set
    End Property

    Public Property HeaderSifrarniciGrupe As String
        Get
            Return "Grupe (" & Me._IntHeaderSifrarniciGrupe.ToString & ")"
        End Get
        Set(value As String)
            NotifyPropertyChanged("HeaderSifrarniciGrupe")
        End Set
    End Property
    Public Property HeaderSifrarniciMjere As String
        Get
            Return "Mjerne jedinice (" & Me._IntHeaderSifrarniciMjere.ToString & ")"
        End Get
        Set(value As String)
            NotifyPropertyChanged("HeaderSifrarniciMjere")
        End Set
    End Property

    Public Property HeaderSifrarniciNaciniPlacanja As String
        Get
            Return "Načini plaćanja (" & Me._IntHeaderSifrarniciNaciniPlacanja.ToString & ")"
        End Get
        Set(value As String)
            NotifyPropertyChanged("HeaderSifrarniciNaciniPlacanja")
        End Set
    End Property

    Public Property HeaderSifrarniciSkladista As String
        Get
            Return "Skladišta (" & Me._IntHeaderSifrarniciSkladista.ToString & ")"
        End Get
        Set(value As String)
            NotifyPropertyChanged("HeaderSifrarniciSkladista")
        End Set
    End Property

    Public Property HeaderSifrarniciGrupePartnera As String
        Get
            Return "Grupe partnera (" & Me._IntHeaderSifrarniciGrupePartnera.ToString & ")"
        End Get
        Set(value As String)
            NotifyPropertyChanged("HeaderSifrarniciGrupePartnera")
        End Set
    End Property

    Public Property HeaderSifrarniciDostavljaci As String
        Get
            Return "Dostavljači (" & Me._IntHeaderSifrarniciDostavljaci.ToString & ")"
        End Get
        Set(value As String)
            NotifyPropertyChanged("HeaderSifrarniciDostavljaci")
        End Set
    End Property


    Public Property HeaderSifrarniciVozila As String
        Get
            Return "Vozila (" & Me._IntHeaderSifrarniciVozila.ToString & ")"
        End Get
        Set(value As String)
            NotifyPropertyChanged("HeaderSifrarniciVozila")
        End Set
    End Property

#End Region

    ''' <summary>
    ''' When True, `ViewFilter` adds a lower date bound taken from `FIlterDatumOd`.
    ''' </summary>
    Public Property FilterOd As Boolean
        Get
            Return _FilterOd
        End Get
        Set(value As Boolean)
            _FilterOd = value
            NotifyPropertyChanged("FilterOd")
        End Set
    End Property

    ''' <summary>
    ''' When True, `ViewFilter` adds an upper date bound taken from `FilterDatumDo`.
    ''' </summary>
    Public Property FilterDo As Boolean
        Get
            Return _FilterDo
        End Get
        Set(value As Boolean)
            _FilterDo = value
            NotifyPropertyChanged("FilterDo")
        End Set
    End Property

    ''' <summary>
    ''' Used only when `FilterOd` is True, and read by `ViewFilter` through its backing field.
    ''' </summary>
    Public Property FIlterDatumOd As DateTime
        Get
            Return _FIlterDatumOd
        End Get
        Set(value As DateTime)
            _FIlterDatumOd = value
            NotifyPropertyChanged("FIlterDatumOd")
        End Set
    End Property

    Public Property FilterDatumDo As DateTime
        Get
            Return _FilterDatumDo
        End Get
        Set(value As DateTime)
            _FilterDatumDo = value
            NotifyPropertyChanged("FilterDatumDo")
        End Set
    End Property

    ''' <summary>
    ''' Stored and notified only. Nothing in this part of the class reads it.
    ''' </summary>
    Public Property FilterSustav As Integer
        Get
            Return _FilterSustav
        End Get
        Set(value As Integer)
            _FilterSustav = value
            NotifyPropertyChanged("FilterSustav")
        End Set
    End Property

    ''' <summary>
    ''' Builds a filter expression on the `Datum` column from the two flags. It returns an empty
    ''' string when both flags are False, so the result can be applied as a filter that passes every
    ''' row.
    ''' </summary>
    Private Function ViewFilter() As String
        Dim vraceniStRing As String
        vraceniStRing = String.Empty
        If FilterOd Then
            ' `Vratidatum` formats the date for the expression. Its second argument is False for
            ' the lower bound and True for the upper bound, so each bound can be formatted
            ' differently.
            vraceniStRing = "Datum >= " & Vratidatum(Me._FIlterDatumOd, False, True)
        End If
        If _FilterDo Then
            ' " AND " is added only when a lower bound already exists. With only `FilterDo` set,
            ' the result starts directly with "Datum <= ".
            If vraceniStRing.Length > 0 Then vraceniStRing = vraceniStRing & " AND "
            vraceniStRing = vraceniStRing & "Datum <= " & Vratidatum(Me._FilterDatumDo, True, True)
        End If
        Return vraceniStRing
    End Function

    ''' <summary>
    ''' Stored and notified only here. Using the path is left to other members of the class.
    ''' </summary>
    Public Property BackupBazePath As String
        Get
            Return _BackupBazePath
        End Get
        Set(value As String)
            _BackupBazePath = value
            NotifyPropertyChanged("BackupBazePath")
        End Set
    End Property

    Public Property BazaOdabrana As Boolean
        Get
            Return _BazaOdabrana
        End Get
        Set(value As Boolean)
            _BazaOdabrana = value
            NotifyPropertyChanged("BazaOdabrana")
        End Set
    End Property

    ''' <summary>
    ''' Stored and notified only here. It sits beside `DatumOd` and `DatumDo`, but nothing in this
    ''' part links them.
    ''' </summary>
    Public Property UvozBezPerioda As Boolean
        Get
            Return _UvozBezPerioda
        End Get
        Set(value As Boolean)
            _UvozBezPerioda = value
            NotifyPropertyChanged("UvozBezPerioda")
        End Set
    End Property

    ''' <summary>
    ''' Stored and notified only. Unlike `FIlterDatumOd`, it does not feed `ViewFilter`.
    ''' </summary>
    Public Property DatumOd As DateTime
        Get
            Return _DatumOd
        End Get
        Set(value As DateTime)
            _DatumOd = value
            NotifyPropertyChanged("DatumOd")
        End Set
    End Property

    Public Property DatumDo As DateTime
        Get
            Return _DatumDo
        End Get
        Set(value As DateTime)
            _DatumDo = value
            NotifyPropertyChanged("DatumDo")
        End Set
    End Property


    ''' <summary>
    ''' The Category attribute groups this option under "1. Nabava" in a property grid. This is the
    ''' group-level switch next to the per-document options.
    ''' </summary>
    <ComponentModel.Category("1. Nabava")>
    Public Property UvozNabava As Boolean
        Get
            Return _UvozNabava
        End Get
        Set(value As Boolean)
            _UvozNabava = value
            NotifyPropertyChanged("UvozNabava")
            ' After the normal change notification, the name and new value also go to
            ' `NotifyOpcijaPromijenjena`. Every import option setter shown here follows this same
            ' order.
            Me.NotifyOpcijaPromijenjena("UvozNabava", value)
        End Set
    End Property


    ''' <summary>
    ''' DisplayName gives the property grid a readable label in place of the property name.
    ''' </summary>
    <ComponentModel.Category("1. Nabava")>
    <ComponentModel.DisplayName("Narudžbenice robe")>
    Public Property UvozNabavaNarudzbenice As Boolean
        Get
            Return _UvozNabavaNarudzbenice
        End Get
        Set(value As Boolean)
            _UvozNabavaNarudzbenice = value
            NotifyPropertyChanged("UvozNabavaNarudzbenice")
            Me.NotifyOpcijaPromijenjena("UvozNabavaNarudzbenice", value)
        End Set
    End Property

    <ComponentModel.Category("1. Nabava")>
    <ComponentModel.DisplayName("Dostavnice dobavljača")>
    Public Property UvozNabavaDostavniceDobavljaca As Boolean
        Get
            Return _UvozNabavaDostavniceDobavljaca
        End Get
        Set(value As Boolean)
            _UvozNabavaDostavniceDobavljaca = value
            NotifyPropertyChanged("UvozNabavaDostavniceDobavljaca")
            Me.NotifyOpcijaPromijenjena("UvozNabavaDostavniceDobavljaca", value)
        End Set
    End Property

    <ComponentModel.Category("1. Nabava")>
    <ComponentModel.DisplayName("Ulazni računi")>
    Public Property UvozNabavaUlazniRacuni As Boolean
        Get
            Return _UvozNabavaUlazniRacuni
        End Get
        Set(value As Boolean)
            _UvozNabavaUlazniRacuni = value
            NotifyPropertyChanged("UvozNabavaUlazniRacuni")
            Me.NotifyOpcijaPromijenjena("UvozNabavaUlazniRacuni", value)
        End Set
    End Property

    <ComponentModel.Category("1. Nabava")>
    <ComponentModel.DisplayName("Povratnice dobavljaču")>
    Public Property UvozNabavaPovratniceDobavljacu As Boolean
        Get
            Return _UvozNabavaPovratniceDobavljacu
        End Get
        Set(value As Boolean)
            _UvozNabavaPovratniceDobavljacu = value
            NotifyPropertyChanged("UvozNabavaPovratniceDobavljacu")
            Me.NotifyOpcijaPromijenjena("UvozNabavaPovratniceDobavljacu", value)
        End Set
    End Property

    ''' <summary>
    ''' Group-level sales switch, shown under "2. Prodaja" and notified through both channels like
    ''' the purchasing options.
    ''' </summary>
    <ComponentModel.Category("2. Prodaja")>
    Public Property UvozProdaja As Boolean
        Get
            Return _UvozProdaja
        End Get
        Set(value As Boolean)
            _UvozProdaja = value
            NotifyPropertyChanged("UvozProdaja")
            Me.NotifyOpcijaPromijenjena("UvozProdaja", value)
        End Set
    End Property

    ''' <summary>
    ''' One sales document option. Setting it raises both notifications in the same order as the
    ''' other import options.
    ''' </summary>
    <ComponentModel.Category("2. Prodaja")>
    <ComponentModel.DisplayName("Ponude kupcima")>
    Public Property UvozProdajaPonude As Boolean
        Get
            Return _UvozProdajaPonude
        End Get
        Set(value As Boolean)
            _UvozProdajaPonude = value
            NotifyPropertyChanged("UvozProdajaPonude")
            Me.NotifyOpcijaPromijenjena("UvozProdajaPonude", value)
        End Set
    End Property

    <ComponentModel.Category("2. Prodaja")>
    <ComponentModel.DisplayName("Povratnice kupaca")>
    Public Property UvozProdajaPovratniceKupca As Boolean
        Get
            Return _UvozProdajaPovratniceKupca
        End Get
        Set(value As Boolean)
            _UvozProdajaPovratniceKupca = value
            NotifyPropertyChanged("UvozProdajaPovratniceKupca")
            Me.NotifyOpcijaPromijenjena("UvozProdajaPovratniceKupca", value)
        End Set
    End Property


End Class
