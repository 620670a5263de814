' Imports change-tracked rows from the in-memory DataSet MojSet into the SQLite database named by
' kGlavna.PutDoBaze, inside one transaction. Uvoz opens the connection, builds one shared
' SQLiteCommand and calls the import steps in a fixed order: lookup tables first, then tool
' tables, then document tables. Each step builds its INSERT and UPDATE text from the DataTable's
' column list. Each row's Akcija value picks the statement, and the new rowid is written back into
' the row's NoviID column. Later steps pass foreign keys through UvozDajNoviID. Progress is
' reported through the Uvoz* events, and any exception rolls the whole import back.
Imports System.ComponentModel
Imports System.Data.SQLite
Imports System.Security.Cryptography

Partial Public Class SinkronizacijaBaze
    Implements IDisposable
    Implements INotifyPropertyChanged


    Private _Popunjavam As Boolean
    ''' <summary>
    ''' Opened in Uvoz for the length of one import and handed to Disconnect in its Finally block,
    ''' so each Uvoz call creates a fresh connection.
    ''' </summary>
    Dim KonekcijaBaza As SQLiteConnection
    Dim KonekcijaBazaBackup As SQLiteConnection
    Dim dSet As DataSet


    ''' <summary>
    ''' Each table-name list and lookup table below raises a change notification with its property
    ''' name as a literal string, so renaming a property means changing that string too.
    ''' ImenaTabliceDokumenti also decides, in UvozDokumenti, how many trailing columns a table's
    ''' import leaves out.
    ''' </summary>
    Public Property ImenaTabliceDokumenti As String()
        Get
            Return _ImenaTabliceDokumenti
        End Get
        Set(value As String())
            _ImenaTabliceDokumenti = value
            NotifyPropertyChanged("ImenaTabliceDokumenti")
        End Set
    End Property

    Public Property TabliceRelacije As DataTable
        Get
            Return _TabliceRelacije
        End Get
        Set(value As DataTable)
            _TabliceRelacije = value
            NotifyPropertyChanged("TabliceRelacije")
        End Set
    End Property

    Public Property ImenaTablicaOsnovno As String()
        Get
            Return _ImenaTablicaOsnovno
        End Get
        Set(value As String())
            _ImenaTablicaOsnovno = value
            NotifyPropertyChanged("ImenaTablicaOsnovno")
        End Set
    End Property

    Public Property ImenaTablicaOsnovnoArtikli As String()
        Get
            Return _ImenaTablicaOsnovnoArtikli
        End Get
        Set(value As String())
            _ImenaTablicaOsnovnoArtikli = value
            NotifyPropertyChanged("ImenaTablicaOsnovnoArtikli")
        End Set
    End Property

    Public Property ImenaTablicaSifrarnici As String()
        Get
            Return _ImenaTablicaSifrarnici
        End Get
        Set(value As String())
            _ImenaTablicaSifrarnici = value
            NotifyPropertyChanged("ImenaTablicaSifrarnici")
        End Set
    End Property

    Public Property ImenaTablicaAlati As String()
        Get
            Return _ImenaTablicaAlati
        End Get
        Set(value As String())
            _ImenaTablicaAlati = value
            NotifyPropertyChanged("ImenaTablicaAlati")
        End Set
    End Property

    Public Property ImenaTablicaAlatiArtikli As String()
        Get
            Return _ImenaTablicaAlatiArtikli
        End Get
        Set(value As String())
            _ImenaTablicaAlatiArtikli = value
            NotifyPropertyChanged("ImenaTablicaAlatiArtikli")
        End Set
    End Property

    Public Property ImenaTablicaPeriodicni As String()
        Get
            Return _ImenaTablicaPeriodicni
        End Get
        Set(value As String())
            _ImenaTablicaPeriodicni = value
            NotifyPropertyChanged("ImenaTablicaPeriodicni")
        End Set
    End Property

    Public Property ImenaTablicaProdajaRate As String()
        Get
            Return _ImenaTablicaProdajaRate
        End Get
        Set(value As String())
            _ImenaTablicaProdajaRate = value
            NotifyPropertyChanged("ImenaTablicaProdajaRate")
        End Set
    End Property

    Public Property TablicaPartneriZaFilter As DataTable
        Get
            Return _TablicaPartneriZaFilter
        End Get
        Set(value As DataTable)
            _TablicaPartneriZaFilter = value
            NotifyPropertyChanged("TablicaPartneriZaFilter")
        End Set
    End Property

    Public Property TablicaPoreziZaFilter As DataTable
        Get
            Return _TablicaPoreziZaFilter
        End Get
        Set(value As DataTable)
            _TablicaPoreziZaFilter = value
            NotifyPropertyChanged("TablicaPoreziZaFilter")
        End Set
    End Property

    Public Property TablicaStatus As DataTable
        Get
            Return _TablicaStatus
        End Get
        Set(value As DataTable)
            _TablicaStatus = value
            NotifyPropertyChanged("TablicaStatus")
        End Set
    End Property

    Public Property TablicaRadnja As DataTable
        Get
            Return _TablicaRadnja
        End Get
        Set(value As DataTable)
            _TablicaRadnja = value
            NotifyPropertyChanged("TablicaRadnja")
        End Set
    End Property

    ''' <summary>
    ''' Backing field read directly by UvozDokumenti through Array.IndexOf. A document table listed
    ''' here has its last 7 columns left out of the SQL and has its Akcija column honoured. A table
    ''' not listed loses only its last column and is always inserted.
    ''' </summary>
    Private _ImenaTabliceDokumenti As String()
    Private _TabliceRelacije As DataTable
    Private _ImenaTablicaOsnovno As String()
    Private _ImenaTablicaOsnovnoArtikli As String()
    Private _ImenaTablicaSifrarnici As String()
    Private _ImenaTablicaAlati As String()
    Private _ImenaTablicaAlatiArtikli As String()
    Private _ImenaTablicaPeriodicni As String()
    Private _ImenaTablicaProdajaRate As String()
    Private _TablicaPartneriZaFilter As DataTable
    Private _TablicaPoreziZaFilter As DataTable
    Private _TablicaStatus As DataTable
    Private _TablicaRadnja As DataTable
    Private _MojSet As DataSet
    Private _IntHeaderNabavaNarudzbenice As Integer
    Private _IntHeaderNabavaDostavniceDobavljaca As Integer
    Private _IntHeaderNabavaUlazniRacuni As Integer
    Private _IntHeaderNabavaPovratniceDobavljacu As Integer
    Private _IntHeaderProdajaPonude As Integer
    Private _IntHeaderProdajaPovratniceKupca As Integer
    Private _IntHeaderProdajaOtpremnice As Integer
    Private _IntHeaderProdajaRacuni As Integer
    Private _IntHeaderOsnovniPorezi As Integer
    Private _IntHeaderOsnovniArtikli As Integer
    Private _IntHeaderOsnovniUsluge As Integer
    Private _IntHeaderOsnovniPartneri As Integer
    Private _IntHeaderOsnovniNormativiGrupeNornativi As Integer
    Private _IntHeaderOsnovniNormativiGrupeGrupe As Integer
    Private _IntHeaderAlatiZiroRacuni As Integer
    Private _IntHeaderAlatiPlaner As Integer
    Private _IntHeaderAlatiFondovi As Integer
    Private _IntHeaderAlatiTecajna As Integer
    Private _IntHeaderAlatiPodsjetnik As Integer
    Private _IntHeaderSifrarniciGrupe As Integer
    Private _IntHeaderSifrarniciMjere As Integer
    Private _IntHeaderSifrarniciNaciniPlacanja As Integer
    Private _IntHeaderSifrarniciSkladista As Integer
    Private _IntHeaderSifrarniciGrupePartnera As Integer
    Private _IntHeaderSifrarniciDostavljaci As Integer
    Private _IntHeaderSifrarniciVozila As Integer
    Private _FilterOd As Boolean
    Private _FilterDo As Boolean
    Private _FIlterDatumOd As Date
    Private _FilterDatumDo As Date
    Private _FilterSustav As Integer
    Private _BackupBazePath As String
    Private _BazaOdabrana As Boolean
    Private _UvozBezPerioda As Boolean
    Private _DatumOd As Date
    Private _DatumDo As Date
    ''' <summary>
    ''' Per-area import switches with no reader in this class part; Uvoz itself goes by its three
    ''' parameters and by the Akcija values in MojSet.
    ''' </summary>
    Private _UvozNabava As Boolean
    Private _UvozNabavaNarudzbenice As Boolean
    Private _UvozNabavaDostavniceDobavljaca As Boolean
    Private _UvozNabavaUlazniRacuni As Boolean
    Private _UvozNabavaPovratniceDobavljacu As Boolean
    Private _UvozProdaja As Boolean
    Private _UvozProdajaPonude As Boolean
    Private _UvozProdajaPovratniceKupca As Boolean
    Private _UvozProdajaMaloprodaja As Boolean
    Private _UvozProdajaMaloprodajaOtpremnice As Boolean
    Private _UvozProdajaMaloprodajaRacuni As Boolean
    Private _UvozProdajaVeleprodaja As Boolean
    Private _UvozProdajaVeleprodajaOtpremnice As Boolean
    Private _UvozProdajaVeleprodajaRacuni As Boolean
    <Category("3. Osnovni podatci")>
    Private _UvozOsnovni As Boolean
    Private _UvozOsnovniPorezi As Boolean
    Private _UvozOsnovniArtikli As Boolean
    Private _UvozOsnovniUsluge As Boolean
    Private _UvozOsnovniPartneri As Boolean
    Private _UvozOsnovniNormativiGrupe As Boolean
    Private _UvozOsnovniNormativiGrupeNormativi As Boolean
    Private _UvozOsnovniNormativiGrupeGrupe As Boolean
    Private _UvozOsnovniZiroRacuni As Boolean
    Private _UvozAlati As Boolean
    Private _UvozAlatiPlaner As Boolean
    Private _UvozAlatiFondovi As Boolean
    Private _UvozAlatiTecajna As Boolean
    Private _UvozAlatiPodsjetnik As Boolean

    ''' <summary>
    ''' Raised once at the start of Uvoz with MojSet.Tables.Count minus 13 as the total for a
    ''' table-level progress display.
    ''' </summary>
    Public Event UvozTablicaUkupno As UvozTablicaUkupnoEventHandler
    ''' <summary>
    ''' Raised with the table name each time UvozDokumenti or UvozAlata starts a table, even when
    ''' that table has no rows to import.
    ''' </summary>
    Public Event UvozTablicaNapred As UvozTablicaNapredEventHandler
    ''' <summary>
    ''' Raised only for tables that have rows with Akcija 0, 1 or 2, carrying that row count so a
    ''' row-level progress bar can be reset per table.
    ''' </summary>
    Public Event UvozPodatakaUkupno As UvozPodatakaUkupnoEventHandler
    ''' <summary>
    ''' Raised once per imported row, before its parameters are filled, so it pairs one-to-one with
    ''' the count from UvozPodatakaUkupno.
    ''' </summary>
    Public Event UvozPodatakNapred As UvozPodatakNapredEventHandler

    ''' <summary>
    ''' Source of all imported data. Every step looks its tables up by name in MojSet, so each name
    ''' in the step arrays must exist here. Each table also needs Akcija and NoviID columns, because
    ''' rows are filtered on Akcija and NoviID is written.
    ''' </summary>
    Public Property MojSet As DataSet
        Get
            Return _MojSet
        End Get
        Set(value As DataSet)
            _MojSet = value
            NotifyPropertyChanged("MojSet")
        End Set
    End Property


    ''' <summary>
    ''' Returns True only when every step finished and the transaction committed. On any exception
    ''' it rolls back, shows the message in a MsgBox and returns False, so nothing is written in
    ''' part. DokumentiNoviBroj makes document inserts renumber Broj per year. ArtikliUvozKolicina
    ''' is passed on to UvozSifrarnika. IskljuciUvozRacunaAkoJeSamoPlacanje runs ProvijeraPlacanje
    ''' before any other step.
    ''' </summary>
    Public Function Uvoz(DokumentiNoviBroj As Boolean, ArtikliUvozKolicina As Boolean, IskljuciUvozRacunaAkoJeSamoPlacanje As Boolean) As Boolean
        KonekcijaBaza = New SQLiteConnection(kGlavna.PutDoBaze)
        Dim tnx As SQLiteTransaction = Nothing
        Try
            KonekcijaBaza.Open()
            ' Throws a NullReferenceException if MojSet has not been set. The exception is caught
            ' below and reported like any other failure.
            RaiseEvent UvozTablicaUkupno(MojSet.Tables.Count - 13)
            ' One command object is reused by every step; each step clears its parameters and
            ' resets CommandText. Bound to tnx, it makes every statement part of the same
            ' transaction.
            Dim dbKomanda As SQLiteCommand = New SQLiteCommand(String.Empty, KonekcijaBaza)
            ' The transaction starts only after Open succeeds. If Open throws, tnx is still
            ' Nothing and the Catch block skips Rollback.
            tnx = KonekcijaBaza.BeginTransaction
            dbKomanda.Transaction = tnx

            If IskljuciUvozRacunaAkoJeSamoPlacanje Then
                ProvijeraPlacanje()
            End If


            ' Lookup and basic tables go first because UvozDokumenti and UvozAlata translate keys
            ' such as Partner, Mjera, TBP and IDValuta against tables like Partneri, Mjere, Porezi
            ' and Valute.
            UvozSifrarnika(dbKomanda, ArtikliUvozKolicina)


            UvozOsnovnihSaPodTablicom(dbKomanda)
            UvozOsnovnihSaPodTablicom_UnosPodTablice(dbKomanda)
            UvozOsnovnihPartneriKontakti(dbKomanda)

            ' UvozAlata inserts Valute itself. UvozDokumenti translates IDValuta after it, so its
            ' Valute rows already have NoviID.
            UvozAlata(dbKomanda)

            ' Old document articles are removed before UvozDokumenti writes the headers, and new
            ' articles are added only after it. This lets UvozDokumentiDodajNoveArtikle rely on
            ' the NoviID values UvozDokumenti stored.
            UvozDokumentiBrisiStareArtikle(dbKomanda)
            UvozDokumenti(dbKomanda, DokumentiNoviBroj)

            UvozDokumentiDodajNoveArtikle(dbKomanda)

            ' Nothing is permanent until this Commit. An exception in any earlier step lands in
            ' the Catch block and undoes every step.
            tnx.Commit()
            Uvoz = True
        Catch ex As Exception
            Uvoz = False
            If tnx IsNot Nothing Then
                tnx.Rollback()
            End If

            MsgBox(ex.Message)
        Finally
            ' Runs on success and on failure, so the connection opened above is passed to
            ' Disconnect either way.
            Disconnect()
        End Try
    End Function

    Private Function UvozDokumenti(dbKomanda As SQLiteCommand, UnosNoviBroj As Boolean) As Byte
        Dim ImeKolone As String
        Dim ImeParametra As String
        ' The order matters for key translation. Ponude comes before the tables that map IDPonuda,
        ' Fakture and FaktureMalo before PovratKupcima, and UFakture before PovratDobavljacima.
        ' That way the referenced rows were inserted, and given their NoviID, earlier in this
        ' pass.
        Dim TablicaImena() As String = {"Ponude", "Dostavnice", "DostavniceMalo", "Fakture", "FaktureMalo", "PovratKupcima", "Narudzbenica", "DostavniceDobavljaca", "UFakture", "PovratDobavljacima"}
        Dim RedakFiltriran As DataRow()
        Dim SQInsert As String
        Dim SQInsertFielda As String
        Dim SQInsertParametra As String
        Dim SQUpdate As String
        Dim dbCijeliBroj As Object
        Dim AkcijaString As String

        SQInsert = String.Empty
        SQInsertFielda = String.Empty
        SQInsertParametra = String.Empty
        SQUpdate = String.Empty


        For i = 0 To TablicaImena.Length - 1
            RaiseEvent UvozTablicaNapred(TablicaImena(i))
            ' Number of trailing columns left out of the SQL. For a table in
            ' _ImenaTabliceDokumenti with 12 columns, the loops run over columns 1 to 5 (12 - 7).
            ' For other tables they run to Count - 1. Column 0 is never imported.
            Dim LimitSharafyFieldova As Integer

            'ovaj if skuplja datume, sifre operatera i radnje
            If System.Array.IndexOf(_ImenaTabliceDokumenti, CStr(TablicaImena(i))) > -1 Then
                LimitSharafyFieldova = 7
            Else
                LimitSharafyFieldova = 1
            End If

            ' The statement strings are rebuilt from scratch per table. Only the field and
            ' parameter lists are reset here, because SQInsert and SQUpdate are reassigned
            ' outright.
            SQInsert = "INSERT INTO " & TablicaImena(i) & " ("
            SQUpdate = "UPDATE " & TablicaImena(i) & " SET "
            SQInsertFielda = String.Empty
            SQInsertParametra = String.Empty
            ' DataTable.Select filter: Akcija 0 or 2 means insert, 1 means update. Rows with any
            ' other value, or a null Akcija, are left out.
            RedakFiltriran = MojSet.Tables(TablicaImena(i)).Select("Akcija > -1 AND Akcija < 3")
            If RedakFiltriran.Length > 0 Then
                RaiseEvent UvozPodatakaUkupno(RedakFiltriran.Length)
                With dbKomanda.Parameters
                    ' Parameters from the previous table are dropped, so each table's parameter
                    ' set matches its own columns by name, including @ID.
                    .Clear()
                    For y = 1 To MojSet.Tables(TablicaImena(i)).Columns.Count - LimitSharafyFieldova
                        .Add(UvozKomandaDajParametar(MojSet.Tables(TablicaImena(i)).Columns(y)))
                        ' ID gets a parameter, for the UPDATE's WHERE clause, but is left out of
                        ' the INSERT lists so SQLite assigns a new rowid.
                        If MojSet.Tables(TablicaImena(i)).Columns(y).ColumnName <> "ID" Then
                            If SQInsertFielda.Length > 0 Then
                                SQInsertFielda = SQInsertFielda & ", " & MojSet.Tables(TablicaImena(i)).Columns(y).ColumnName
                            Else
                                SQInsertFielda = MojSet.Tables(TablicaImena(i)).Columns(y).ColumnName
                            End If

                            If SQInsertParametra.Length > 0 Then
                                SQInsertParametra = SQInsertParametra & ", @" & MojSet.Tables(TablicaImena(i)).Columns(y).ColumnName
                            Else
                                SQInsertParametra = "@" & MojSet.Tables(TablicaImena(i)).Columns(y).ColumnName
                            End If

                            ' The SET list is written without a leading comma at column 2 and with
                            ' one after it. This expects ID at column 1, so that column 2 is the
                            ' first assignment. For columns ID, Broj, Datum it gives "UPDATE t SET
                            ' Broj=@Broj, Datum=@Datum WHERE ID = @ID".
                            Select Case y

                                Case 2
                                    SQUpdate = SQUpdate & " " & MojSet.Tables(TablicaImena(i)).Columns(y).ColumnName & "=@" & MojSet.Tables(TablicaImena(i)).Columns(y).ColumnName
                                Case Is > 2
                                    SQUpdate = SQUpdate & ", " & MojSet.Tables(TablicaImena(i)).Columns(y).ColumnName & "=@" & MojSet.Tables(TablicaImena(i)).Columns(y).ColumnName
                            End Select

                        End If
                    Next
                    SQUpdate = SQUpdate & " WHERE ID = @ID"
                    ' The trailing SELECT returns the new rowid, which ExecuteScalar hands back as
                    ' the row's NoviID.
                    SQInsert = SQInsert & SQInsertFielda & ") VALUES (" & SQInsertParametra & ");SELECT last_insert_rowid()"
                End With

                If UnosNoviBroj Then
                    ' Swaps the Broj parameter for a per-year counter. If the year of @Datum
                    ' already holds Broj 41, the new row gets 42; in a year with no rows ifnull
                    ' yields 1. The match needs "@Broj," with a comma, so it has no effect when
                    ' Broj is the last inserted column.
                    SQInsert = SQInsert.Replace("@Broj,", "ifnull((SELECT MAX(Broj) +1 FROM " & TablicaImena(i) & " WHERE strftime('%Y',datum) = strftime('%Y',@Datum)),1),")
                End If

                For x = 0 To RedakFiltriran.Length - 1
                    RaiseEvent UvozPodatakNapred()
                    For z = 1 To MojSet.Tables(TablicaImena(i)).Columns.Count - LimitSharafyFieldova
                        ImeKolone = MojSet.Tables(TablicaImena(i)).Columns(z).ColumnName
                        ImeParametra = "@" & ImeKolone

                        ' An empty value (DBNull or an empty string) is bound as it is, without
                        ' translation. This keeps CInt from being called on it and failing.
                        If Not RedakFiltriran(x)(MojSet.Tables(TablicaImena(i)).Columns(z).ColumnName).ToString.Length = 0 Then
                            Select Case ImeKolone

                                ' Each key column is paired with the table its value points to,
                                ' and UvozDajNoviID gets that table name with the old integer key.
                                ' The result is bound in place of the source value.
                                Case "Partner", "IDPartner"

                                    dbKomanda.Parameters(ImeParametra).Value = UvozDajNoviID("Partneri", CInt(RedakFiltriran(x)(ImeKolone)))

                                Case "IDNacPlac"

                                    dbKomanda.Parameters(ImeParametra).Value = UvozDajNoviID("NacinPlacanja", CInt(RedakFiltriran(x)(ImeKolone)))

                                Case "IDOperater"

                                    dbKomanda.Parameters(ImeParametra).Value = UvozDajNoviID("Operateri", CInt(RedakFiltriran(x)(ImeKolone)))

                                Case "IDValuta"

                                    dbKomanda.Parameters(ImeParametra).Value = UvozDajNoviID("Valute", CInt(RedakFiltriran(x)(ImeKolone)))

                                Case "IDVozilo"
                                    dbKomanda.Parameters(ImeParametra).Value = UvozDajNoviID("Vozila", CInt(RedakFiltriran(x)(ImeKolone)))

                                ' Which table the article key points to depends on the row's
                                ' artikal column: 0 maps to Usluge, 1 to Artikli and 2 to
                                ' NormativPravi.
                                Case "IDArtikal"
                                    If MojSet.Tables(TablicaImena(i)).Columns.Contains("artikal") Then
                                        Select Case RedakFiltriran(x)("artikal").ToString

                                            Case "0"    '0 je usluga
                                                dbKomanda.Parameters(ImeParametra).Value = UvozDajNoviID("Usluge", CInt(RedakFiltriran(x)(ImeKolone)))

                                            Case "1"    '1 je artikl
                                                dbKomanda.Parameters(ImeParametra).Value = UvozDajNoviID("Artikli", CInt(RedakFiltriran(x)(ImeKolone)))

                                            Case "2"    '2 je normativ koji se moze izraditi
                                                dbKomanda.Parameters(ImeParametra).Value = UvozDajNoviID("NormativPravi", CInt(RedakFiltriran(x)(ImeKolone)))

                                        End Select
                                    End If

                                Case "Mjera"

                                    dbKomanda.Parameters(ImeParametra).Value = UvozDajNoviID("Mjere", CInt(RedakFiltriran(x)(ImeKolone)))

                                Case "TBP"

                                    dbKomanda.Parameters(ImeParametra).Value = UvozDajNoviID("Porezi", CInt(RedakFiltriran(x)(ImeKolone)))

                                Case "IDPonuda"

                                    dbKomanda.Parameters(ImeParametra).Value = UvozDajNoviID("Ponude", CInt(RedakFiltriran(x)(ImeKolone)))

                                Case "IDUFaktura", "IDUFakture"        'naknadni upisi

                                    dbKomanda.Parameters(ImeParametra).Value = UvozDajNoviID("UFakture", CInt(RedakFiltriran(x)(ImeKolone)))

                                ' When a Temelj column exists, Temelj "1" sends the key to
                                ' FaktureMalo and anything else to Fakture. Without that column,
                                ' the target is chosen by whether the current table's name
                                ' contains "Malo".
                                Case "IDFaktura", "IDFakture"      'naknadni upisi

                                    If MojSet.Tables(TablicaImena(i)).Columns.Contains("Temelj") Then
                                        If RedakFiltriran(x)("Temelj").ToString = "1" Then
                                            dbKomanda.Parameters(ImeParametra).Value = UvozDajNoviID("FaktureMalo", CInt(RedakFiltriran(x)(ImeKolone)))
                                        Else
                                            dbKomanda.Parameters(ImeParametra).Value = UvozDajNoviID("Fakture", CInt(RedakFiltriran(x)(ImeKolone)))
                                        End If
                                    Else
                                        If TablicaImena(i).Contains("Malo") Then
                                            dbKomanda.Parameters(ImeParametra).Value = UvozDajNoviID("FaktureMalo", CInt(RedakFiltriran(x)(ImeKolone)))
                                        Else
                                            dbKomanda.Parameters(ImeParametra).Value = UvozDajNoviID("Fakture", CInt(RedakFiltriran(x)(ImeKolone)))
                                        End If
                                    End If

                                ' These branches, and the IDDostavnica ones below, choose the
                                ' target from the current table's name. DostavniceDobavljaca is
                                ' checked before "Malo" so supplier delivery notes never map to
                                ' DostavniceMalo.
                                Case "IDFakturaArtikal", "IDFakturaArtikli"        'naknadni upisi

                                    If TablicaImena(i).Contains("Malo") Then
                                        dbKomanda.Parameters(ImeParametra).Value = UvozDajNoviID("FakturaArtikliMalo", CInt(RedakFiltriran(x)(ImeKolone)))
                                    Else
                                        dbKomanda.Parameters(ImeParametra).Value = UvozDajNoviID("FakturaArtikli", CInt(RedakFiltriran(x)(ImeKolone)))
                                    End If

                                Case "IDDostavnica"        'naknadni upisi

                                    If TablicaImena(i).Contains("Dobavljaca") Then
                                        dbKomanda.Parameters(ImeParametra).Value = UvozDajNoviID("DostavniceDobavljaca", CInt(RedakFiltriran(x)(ImeKolone)))
                                    ElseIf TablicaImena(i).Contains("Malo") Then
                                        dbKomanda.Parameters(ImeParametra).Value = UvozDajNoviID("DostavniceMalo", CInt(RedakFiltriran(x)(ImeKolone)))
                                    Else
                                        dbKomanda.Parameters(ImeParametra).Value = UvozDajNoviID("Dostavnice", CInt(RedakFiltriran(x)(ImeKolone)))
                                    End If

                                Case "IDDostavnicaArtikli"        'naknadni upisi

                                    If TablicaImena(i).Contains("Malo") Then
                                        dbKomanda.Parameters(ImeParametra).Value = UvozDajNoviID("DostavnicaMaloArtikli", CInt(RedakFiltriran(x)(ImeKolone)))
                                    Else
                                        dbKomanda.Parameters(ImeParametra).Value = UvozDajNoviID("DostavnicaArtikli", CInt(RedakFiltriran(x)(ImeKolone)))
                                    End If

                                Case "IDPovrat"

                                    dbKomanda.Parameters(ImeParametra).Value = UvozDajNoviID("PovratKupcima", CInt(RedakFiltriran(x)(ImeKolone)))

                                Case Else

                                    ' Columns with no key meaning are copied through unchanged.
                                    dbKomanda.Parameters(ImeParametra).Value = RedakFiltriran(x)(ImeKolone)
                            End Select
                        Else
                            dbKomanda.Parameters(ImeParametra).Value = RedakFiltriran(x)(ImeKolone)
                        End If
                    Next


                    ' Only tables in _ImenaTabliceDokumenti reach this branch, and only they
                    ' honour Akcija and record NoviID.
                    If LimitSharafyFieldova = 7 Then

                        AkcijaString = RedakFiltriran(x)("Akcija").ToString

                        ' Akcija "0" and "2" both insert a new row and store its rowid in NoviID.
                        ' "1" updates the existing row matched by @ID and leaves NoviID unchanged.
                        Select Case AkcijaString
                            Case "0"

                                dbKomanda.CommandText = SQInsert
                                dbCijeliBroj = dbKomanda.ExecuteScalar
                                RedakFiltriran(x)("NoviID") = dbCijeliBroj

                            Case "1"

                                dbKomanda.CommandText = SQUpdate
                                dbKomanda.ExecuteNonQuery()

                            Case "2"
                                dbKomanda.CommandText = SQInsert
                                dbCijeliBroj = dbKomanda.ExecuteScalar
                                RedakFiltriran(x)("NoviID") = dbCijeliBroj
                        End Select


                    Else
                        ' Tables outside _ImenaTabliceDokumenti are inserted for every filtered
                        ' row, even those marked 1, and no NoviID is kept.
                        dbKomanda.CommandText = SQInsert
                        dbKomanda.ExecuteNonQuery()
                    End If


                Next
            End If
        Next

    End Function


    ''' <summary>
    ''' Imports the currency, bank-account, fund, planner and note tables with the same
    ''' Akcija-driven insert/update scheme as UvozDokumenti. Here the last 7 columns are always left
    ''' out, and parameters are bound by position instead of by name. The Byte return value is never
    ''' assigned.
    ''' </summary>
    Private Function UvozAlata(dbKomanda As SQLiteCommand) As Byte
        Dim ImeKolone As String

        ' Each parent table comes before its child: Valute before Tecaj, Zirac before ZiracPromet
        ' and Fondovi before FondoviPrometi. The parent rows' NoviID is therefore set before
        ' IDValuta, IDZirac and IDFond are translated.
        Dim TablicaImena() As String = {"Valute", "Tecaj", "Zirac", "ZiracPromet", "Fondovi", "FondoviPrometi", "Planer", "Zabiljeske"}
        Dim RedakFiltriran As DataRow()
        Dim SQInsert As String
        Dim SQInsertFielda As String
        Dim SQInsertParametra As String
        Dim SQUpdate As String
        Dim dbCijeliBroj As Object
        Dim AkcijaString As String

        SQInsert = String.Empty
        SQInsertFielda = String.Empty
        SQInsertParametra = String.Empty
        SQUpdate = String.Empty

        For i = 0 To TablicaImena.Length - 1
            RaiseEvent UvozTablicaNapred(TablicaImena(i))

            SQInsert = "INSERT INTO " & TablicaImena(i) & " ("
            SQUpdate = "UPDATE " & TablicaImena(i) & " SET "
            SQInsertFielda = String.Empty
            SQInsertParametra = String.Empty
            RedakFiltriran = MojSet.Tables(TablicaImena(i)).Select("Akcija > -1 AND Akcija < 3")
            If RedakFiltriran.Length > 0 Then
                RaiseEvent UvozPodatakaUkupno(RedakFiltriran.Length)
                With dbKomanda.Parameters
                    .Clear()
                    For y = 1 To MojSet.Tables(TablicaImena(i)).Columns.Count - 7
                        .Add(UvozKomandaDajParametar(MojSet.Tables(TablicaImena(i)).Columns(y)))
                        ' A column is left out of the INSERT and SET lists when its name is a
                        ' substring of "ID RowStatus". That covers ID and RowStatus, but also
                        ' names such as Status. A parameter is still added for it, so @ID stays
                        ' available to the UPDATE.
                        If Not "ID RowStatus".Contains(MojSet.Tables(TablicaImena(i)).Columns(y).ColumnName) Then
                            If SQInsertFielda.Length > 0 Then
                                SQInsertFielda = SQInsertFielda & ", " & MojSet.Tables(TablicaImena(i)).Columns(y).ColumnName
                            Else
                                SQInsertFielda = MojSet.Tables(TablicaImena(i)).Columns(y).ColumnName
                            End If

                            If SQInsertParametra.Length > 0 Then
                                SQInsertParametra = SQInsertParametra & ", @" & MojSet.Tables(TablicaImena(i)).Columns(y).ColumnName
                            Else
                                SQInsertParametra = "@" & MojSet.Tables(TablicaImena(i)).Columns(y).ColumnName
                            End If

                            ' Same comma rule as in UvozDokumenti: column 2 opens the SET list and
                            ' later columns are appended with a comma.
                            Select Case y

                                Case 2
                                    SQUpdate = SQUpdate & " " & MojSet.Tables(TablicaImena(i)).Columns(y).ColumnName & "=@" & MojSet.Tables(TablicaImena(i)).Columns(y).ColumnName
                                Case Is > 2
                                    SQUpdate = SQUpdate & ", " & MojSet.Tables(TablicaImena(i)).Columns(y).ColumnName & "=@" & MojSet.Tables(TablicaImena(i)).Columns(y).ColumnName
                            End Select

                        End If
                    Next
                    SQUpdate = SQUpdate & " WHERE ID = @ID"
                    SQInsert = SQInsert & SQInsertFielda & ") VALUES (" & SQInsertParametra & ");SELECT last_insert_rowid()"
                End With

                For x = 0 To RedakFiltriran.Length - 1
                    RaiseEvent UvozPodatakNapred()
                    ' Parameter z - 1 is the one added for column z, because parameters were added
                    ' in column order from column 1. The column and parameter loops must keep the
                    ' same bounds for this to hold.
                    For z = 1 To MojSet.Tables(TablicaImena(i)).Columns.Count - 7
                        ImeKolone = MojSet.Tables(TablicaImena(i)).Columns(z).ColumnName

                        Select Case ImeKolone


                            Case "IDFond"

                                ' There is no empty-value check here. A DBNull in IDFond, IDZirac
                                ' or IDValuta makes CInt throw, which rolls back the whole import
                                ' in Uvoz.
                                dbKomanda.Parameters(CInt(z - 1)).Value = UvozDajNoviID("Fondovi", CInt(RedakFiltriran(x)(z)))

                            Case "IDZirac"

                                dbKomanda.Parameters(CInt(z - 1)).Value = UvozDajNoviID("Zirac", CInt(RedakFiltriran(x)(z)))

                            Case "IDValuta"

                                dbKomanda.Parameters(CInt(z - 1)).Value = UvozDajNoviID("Valute", CInt(RedakFiltriran(x)(z)))

                            ' Values are copied by column index, which matches ImeKolone because
                            ' both come from the same column z.
                            Case Else

                                dbKomanda.Parameters(CInt(z - 1)).Value = RedakFiltriran(x)(z)

                        End Select


                    Next

                    ' Every filtered row goes through this Akcija switch. 0 and 2 insert and
                    ' record NoviID; 1 updates by @ID.
                    AkcijaString = RedakFiltriran(x)("Akcija").ToString

                    Select Case AkcijaString
                        Case "0"

                            dbKomanda.CommandText = SQInsert
                            dbCijeliBroj = dbKomanda.ExecuteScalar
                            RedakFiltriran(x)("NoviID") = dbCijeliBroj

                        Case "1"

                            dbKomanda.CommandText = SQUpdate
                            dbKomanda.ExecuteNonQuery()

                        Case "2"
                            dbKomanda.CommandText = SQInsert
                            dbCijeliBroj = dbKomanda.ExecuteScalar
                            RedakFiltriran(x)("NoviID") = dbCijeliBroj
                    End Select

                Next


            End If
        Next

    End Function

    Private disposedValue As Boolean ' To detect redundant calls


    Public Event OpcijaPromijenjena As OpcijaPromijenjenaEventHandler
    Public Event ProgresNapred As ProgresNapredEventHandler
    Public Event ProgresOpis As ProgresOpisEventHandler


End Class
