' Keeps an in-memory DataTable of customer return documents read from the SQLite table
' PovratKupcima, and exposes SUM, MAX, MIN and AVG figures over its non-cancelled rows as
' change-notifying properties for a bound view. Popuni loads rows for the widest date range
' requested so far. The date, partner and operator properties only rebuild the filter expression
' m_StringFilter, which Tabla_RowChanged applies when it computes the figures. The _Popunjavam
' flag is raised during bulk loads and edits, so the figures are recomputed once afterwards rather
' than for every row. Storno, BrisiFakturu and Renumeriraj change the database inside a
' transaction and write a log entry only after a successful commit, and Storno and BrisiFakturu
' also take the returned quantities out of stock.
Imports System.Data.SQLite
Imports Baza.Ostali

Public Class PovratKupci
	Implements System.ComponentModel.INotifyPropertyChanged, IDisposable


#Region "Varijable"

	''' <summary>
	''' Owned by this instance: created in InicijalizirajTablice, filled by Popuni and disposed in
	''' Dispose.
	''' </summary>
	Private m_Tablica As DataTable
	Private m_IznosSUM, m_IznosMAX, m_IznosMIN, m_IznosAVG As Decimal
	Private m_ProdajaSUM, m_ProdajaMAX, m_ProdajaMIN, m_ProdajaAVG As Decimal
	Private m_OdobrenjeSUM, m_OdobrenjeMAX, m_OdobrenjeMIN, m_OdobrenjeAVG As Decimal
	Private m_UkupnoSUM, m_UkupnoMAX, m_UkupnoMIN, m_UkupnoAVG As Decimal
	Private m_PorezSUM, m_PorezMAX, m_PorezMIN, m_PorezAVG As Decimal
	Private m_SveUkupnoSUM, m_SveUkupnoMAX, m_SveUkupnoMIN, m_SveUkupnoAVG As Decimal
	''' <summary>
	''' The bounds currently shown, which reach the figures only through m_StringFilter; the rows
	''' actually loaded can cover a wider range.
	''' </summary>
	Private m_DatumOd, m_DatumDo As DateTime
	''' <summary>
	''' A value of -1 means no partner condition is added to the filter.
	''' </summary>
	Private m_Partner As Integer
	''' <summary>
	''' A DataTable filter expression shared by FilterString and every Compute call in
	''' Tabla_RowChanged. It is empty only until FilterString first runs.
	''' </summary>
	Private m_StringFilter As String = String.Empty
	''' <summary>
	''' While True, Tabla_RowChanged returns at once and the date setters do not reload, so bulk
	''' work does not recompute every figure once per row.
	''' </summary>
	Private _Popunjavam As Boolean
	''' <summary>
	''' The widest range loaded so far. The bounds only ever widen, so a narrower view reuses rows
	''' that are already in memory.
	''' </summary>
	Private _StariDatumOd, _StariDatumDo As DateTime
	''' <summary>
	''' A value of -1 means no operator condition is added to the filter.
	''' </summary>
	Private _IDOperater As Integer = -1
#End Region

#Region "Propertiji"
	''' <summary>
	''' Callers outside the class can raise the flag to batch their own edits, but the totals stay
	''' stale until Tabla_RowChanged runs again with the flag lowered.
	''' </summary>
	Public Property Popunjavam As Boolean
		Get
			Return _Popunjavam
		End Get
		Set(value As Boolean)
			_Popunjavam = value
		End Set
	End Property

	Property BindFilter As String	'iskoristit ćemo setter da bi dobio event novog filtera
		Set(value As String)

		End Set
		Get
			' Each read rebuilds the filter and recomputes all figures, so a binding that reads
			' this value always gets the current expression.
			Return FilterString()
		End Get
	End Property
	Public Property DatumOd As DateTime
		Get
			Return m_DatumOd
		End Get
		Set(value As DateTime)
			m_DatumOd = value
			' Only a start earlier than any loaded so far triggers a reload. For example, if rows
			' are loaded from the start of the year and DatumOd moves later, no query runs and
			' only the filter narrows.
			If _StariDatumOd > m_DatumOd Then
				_StariDatumOd = m_DatumOd
				' While _Popunjavam is set, the wider bound is still recorded, so the next Popuni
				' call covers it.
				If Not _Popunjavam Then Popuni()
			End If
			' Runs in every case, so the figures follow the new bound even when no reload
			' happened.
			FilterString()
		End Set
	End Property
	Public Property DatumDo As DateTime
		Get
			Return m_DatumDo
		End Get
		Set(value As DateTime)
			m_DatumDo = value
			' This mirrors DatumOd: the table reloads only when the end moves past the latest
			' loaded end.
			If _StariDatumDo < m_DatumDo Then
				_StariDatumDo = m_DatumDo
				If Not _Popunjavam Then Popuni()
			End If
			FilterString()
		End Set
	End Property
	Public Property Partner As Integer
		Get
			Return m_Partner
		End Get
		Set(value As Integer)
			m_Partner = value
			FilterString()
		End Set
	End Property
	Property IDOperater As Integer
		Get
			Return _IDOperater
		End Get
		Set(value As Integer)
			_IDOperater = value
			FilterString()
		End Set
	End Property
	Public Property Tablica As DataTable
		Get
			' This is the same table that Popuni fills and that the aggregates are computed on, so
			' rows added or removed through it change the totals.
			Return m_Tablica
		End Get
		Set(value As DataTable)

		End Set
	End Property
	Public Property IznosSUM As Decimal
		Get
			Return m_IznosSUM
		End Get
		Set(value As Decimal)
			m_IznosSUM = value
			' Each figure raises PropertyChanged under its own property name, so a bound view
			' updates each value separately.
			NotifyPropertyChanged("IznosSUM")
		End Set
	End Property
	Public Property IznosMAX As Decimal
		Get
			Return m_IznosMAX
		End Get
		Set(value As Decimal)
			m_IznosMAX = value
			NotifyPropertyChanged("IznosMAX")
		End Set
	End Property
	Public Property IznosMIN As Decimal
		Get
			Return m_IznosMIN
		End Get
		Set(value As Decimal)
			m_IznosMIN = value
			NotifyPropertyChanged("IznosMIN")
		End Set
	End Property
	Public Property IznosAVG As Decimal
		Get
			Return m_IznosAVG
		End Get
		Set(value As Decimal)
			m_IznosAVG = value
			NotifyPropertyChanged("IznosAVG")
		End Set
	End Property
	Public Property ProdajaSUM As Decimal
		Get
			Return m_ProdajaSUM
		End Get
		Set(value As Decimal)
			m_ProdajaSUM = value
			NotifyPropertyChanged("ProdajaSUM")
		End Set
	End Property
	Public Property ProdajaMAX As Decimal
		Get
			Return m_ProdajaMAX
		End Get
		Set(value As Decimal)
			m_ProdajaMAX = value
			NotifyPropertyChanged("ProdajaMAX")
		End Set
	End Property
	Public Property ProdajaMIN As Decimal
		Get
			Return m_ProdajaMIN
		End Get
		Set(value As Decimal)
			m_ProdajaMIN = value
			NotifyPropertyChanged("ProdajaMIN")
		End Set
	End Property
	Public Property ProdajaAVG As Decimal
		Get
			Return m_ProdajaAVG
		End Get
		Set(value As Decimal)
			m_ProdajaAVG = value
			NotifyPropertyChanged("ProdajaAVG")
		End Set
	End Property
	Public Property SveukupnoSUM As Decimal
		Get
			Return m_SveUkupnoSUM
		End Get
		Set(value As Decimal)
			m_SveUkupnoSUM = value
			' The notified name has to match the property name exactly, including the lowercase
			' "u", or the binding will not refresh.
			NotifyPropertyChanged("SveukupnoSUM")
		End Set
	End Property
	Public Property SveukupnoMAX As Decimal
		Get
			Return m_SveUkupnoMAX
		End Get
		Set(value As Decimal)
			m_SveUkupnoMAX = value
			NotifyPropertyChanged("SveukupnoMAX")
		End Set
	End Property
	Public Property SveukupnoMIN As Decimal
		Get
			Return m_SveUkupnoMIN
		End Get
		Set(value As Decimal)
			m_SveUkupnoMIN = value
			NotifyPropertyChanged("SveukupnoMIN")
		End Set
	End Property
	Public Property SveukupnoAVG As Decimal
		Get
			Return m_SveUkupnoAVG
		End Get
		Set(value As Decimal)
			m_SveUkupnoAVG = value
			NotifyPropertyChanged("SveukupnoAVG")
		End Set
	End Property
	Public Property PorezSUM As Decimal
		Get
			Return m_PorezSUM
		End Get
		Set(value As Decimal)
			m_PorezSUM = value
			NotifyPropertyChanged("PorezSUM")
		End Set
	End Property
	Public Property PorezMAX As Decimal
		Get
			Return m_PorezMAX
		End Get
		Set(value As Decimal)
			m_PorezMAX = value
			NotifyPropertyChanged("PorezMAX")
		End Set
	End Property
	Public Property PorezMIN As Decimal
		Get
			Return m_PorezMIN
		End Get
		Set(value As Decimal)
			m_PorezMIN = value
			NotifyPropertyChanged("PorezMIN")
		End Set
	End Property
	Public Property PorezAVG As Decimal
		Get
			Return m_PorezAVG
		End Get
		Set(value As Decimal)
			m_PorezAVG = value
			NotifyPropertyChanged("PorezAVG")
		End Set
	End Property
	Public Property UkupnoSUM As Decimal
		Get
			Return m_UkupnoSUM
		End Get
		Set(value As Decimal)
			m_UkupnoSUM = value
			NotifyPropertyChanged("UkupnoSUM")
		End Set
	End Property
	Public Property UkupnoMAX As Decimal
		Get
			Return m_UkupnoMAX
		End Get
		Set(value As Decimal)
			m_UkupnoMAX = value
			NotifyPropertyChanged("UkupnoMAX")
		End Set
	End Property
	Public Property UkupnoMIN As Decimal
		Get
			Return m_UkupnoMIN
		End Get
		Set(value As Decimal)
			m_UkupnoMIN = value
			NotifyPropertyChanged("UkupnoMIN")
		End Set
	End Property
	Public Property UkupnoAVG As Decimal
		Get
			Return m_UkupnoAVG
		End Get
		Set(value As Decimal)
			m_UkupnoAVG = value
			NotifyPropertyChanged("UkupnoAVG")
		End Set
	End Property
	Public Property OdobrenjeMAX As Decimal
		Get
			Return m_OdobrenjeMAX
		End Get
		Set(value As Decimal)
			m_OdobrenjeMAX = value
			NotifyPropertyChanged("OdobrenjeMAX")
		End Set
	End Property
	Public Property OdobrenjeMIN As Decimal
		Get
			Return m_OdobrenjeMIN
		End Get
		Set(value As Decimal)
			m_OdobrenjeMIN = value
			NotifyPropertyChanged("OdobrenjeMIN")
		End Set
	End Property
	Public Property OdobrenjeAVG As Decimal
		Get
			Return m_OdobrenjeAVG
		End Get
		Set(value As Decimal)
			m_OdobrenjeAVG = value
			NotifyPropertyChanged("OdobrenjeAVG")
		End Set
	End Property

#End Region

#Region "Funkcije"

	''' <summary>
	''' Builds an empty table whose first 16 columns are in the same order as the SELECT in Popuni,
	''' because Popuni copies the values by position. Faktura comes last because it is filled by
	''' code, not copied.
	''' </summary>
	Private Function InicijalizirajTablice() As Byte

		m_Tablica = New DataTable

		With m_Tablica.Columns

			.Add("ID", GetType(Integer))
			.Item(0).AutoIncrement = True
			.Item(0).AutoIncrementStep = 1
			.Add("Broj", GetType(String))
			.Add("Datum", GetType(DateTime))
			.Add("Partner", GetType(Integer))
			.Add("Nabava", GetType(Decimal))
			.Add("Prodaja", GetType(Decimal))
			.Add("storno", GetType(Integer))
			.Add("Posto", GetType(Decimal))
			.Add("Ukupno", GetType(Decimal))
			.Add("Porez", GetType(Decimal))
			.Add("Sveukupno", GetType(Decimal))
			.Add("ImaPrivitke", GetType(Integer))
			.Add("Temelj", GetType(Integer))
			.Add("FakturaID", GetType(Integer))
			.Add("IDPorez", GetType(Integer))
			.Add("IDOperater", GetType(Integer))
			.Add("Faktura", GetType(String))

		End With

		' Row edits and deletions made through a bound view recompute the figures, unless
		' _Popunjavam is set.
		AddHandler m_Tablica.RowChanged, AddressOf Tabla_RowChanged
		AddHandler m_Tablica.RowDeleted, AddressOf Tabla_RowChanged


	End Function
	''' <summary>
	''' Removes the row only from the local table; the database is not touched. The method returns
	''' True when exactly one row has the ID, and otherwise returns the default value False,
	''' including when an exception is swallowed.
	''' </summary>
	Public Function MrezaBrisiPovratnicuKupcu(_id_povrat As Integer) As Boolean
		Try
			' The flag stops the RowDeleted handler from running during the removal, and the
			' Finally block then recomputes the figures once, even after Return True.
			_Popunjavam = True

			If m_Tablica.Select("ID = " & _id_povrat.ToString).Length = 1 Then

				Dim r As DataRow = m_Tablica.Select("ID = " & _id_povrat.ToString)(0)

				m_Tablica.Rows.Remove(r)

				Return True
			End If

		Catch ex As Exception

		Finally
			_Popunjavam = False
			' The handler ignores its arguments, so passing Nothing is enough to trigger a
			' recalculation.
			Tabla_RowChanged(Nothing, Nothing)
		End Try
	End Function
	''' <summary>
	''' Returns the last row written, or Nothing when the query yields no rows. With an ID, that is
	''' the row for that return.
	''' </summary>
	Public Function Popuni(Optional ByVal _id_povrat As Integer = -1) As DataRow

		Dim r As DataRow = Nothing

		Using myConnection = New SQLiteConnection(bOpcijeLokalno.ConnectionString)

			Try
				_Popunjavam = True
				' With an ID, only that row is refreshed in place or added, and the table is not
				' cleared. Without one, the whole table is rebuilt for the widest range loaded so far.
				If _id_povrat = -1 Then
					m_Tablica.Rows.Clear()
				End If
				' The connection is opened after Rows.Clear, so a failure to open leaves the table
				' empty rather than stale; the SQLiteException catch shows the message.
				myConnection.Open()

				' IDOperater -1 is read back as -4, so those rows never match an operator filter
				' of zero or above. ImaPrivitke is the number of attachments for the return.
				Dim SQLQueryString As String = "SELECT ID, Broj, Datum, Partner, NabavaUkupno, ProdajaUkupno, storno, Posto, Ukupno, Porez, Sveukupno, " &
				"(SELECT COUNT(*) FROM PovratKupcimaPrivitci WHERE IDPovrat = PovratKupcima.ID) AS ImaPrivitke, Temelj, IDFaktura, IDPorez, " &
				 "CASE WHEN PovratKupcima.IDOperater <>-1 THEN PovratKupcima.IDOperater ELSE -4 END AS IDOperater, BrojFaktura " &
				" FROM PovratKupcima " &
				" WHERE "

				If _id_povrat = -1 Then
					' Queries run on the stored widest range, not on DatumOd/DatumDo, so the
					' in-memory rows always cover any narrower view.
					SQLQueryString = SQLQueryString & " Datum >= @DatumOd AND Datum <= @DatumDo ORDER BY Datum"
				Else
					SQLQueryString = SQLQueryString & " ID = " & _id_povrat.ToString
				End If

				Dim sqlCmd = New SQLiteCommand(SQLQueryString, myConnection)

				If _id_povrat = -1 Then
					' The bounds are widened to whole days: the start is set to 00:00:00 and the
					' end to 23:59:59, so a row stamped late on the last day is still included.
					sqlCmd.Parameters.AddWithValue("@DatumOd", New Date(_StariDatumOd.Year, _StariDatumOd.Month, _StariDatumOd.Day, 0, 0, 0))
					sqlCmd.Parameters.AddWithValue("@DatumDo", New Date(_StariDatumDo.Year, _StariDatumDo.Month, _StariDatumDo.Day, 23, 59, 59))
				End If
				' CloseConnection ties the connection to the reader. The Finally block closes it
				' again if an exception occurs before the reader is closed.
				Dim MyReader = sqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
				Dim Replace As Boolean

				While MyReader.Read()

					If _id_povrat = -1 Then
						r = m_Tablica.NewRow
					Else
						' When the ID is already loaded, that row is edited in place inside
						' BeginEdit/EndEdit, so the change lands as one edit; otherwise a new row
						' is added.
						If m_Tablica.Select("ID = " & _id_povrat.ToString).Length = 1 Then
							Replace = True
							r = m_Tablica.Select("ID = " & _id_povrat.ToString)(0)
							r.BeginEdit()
						Else
							Replace = False
							r = m_Tablica.NewRow
						End If
					End If

					' The copy stops before the last field, BrojFaktura, which has no matching
					' column; columns 0 to 15 match by position. The DB values also overwrite the
					' AutoIncrement ID.
					For looper = 0 To MyReader.FieldCount - 2
						r.Item(looper) = MyReader.Item(looper)
					Next

					' Temelj values 0 to 3 choose a document label. Any other value leaves Faktura
					' empty on a new row, and keeps the old text on a row that is edited in place.
					Select Case CInt(MyReader.Item("Temelj"))
						Case 0
							r.Item("Faktura") = "Račun br." & MyReader.Item("BrojFaktura").ToString
						Case 1
							r.Item("Faktura") = "Račun (maloprodaja) br." & MyReader.Item("BrojFaktura").ToString
						Case 2
							r.Item("Faktura") = "Otpremnica br." & MyReader.Item("BrojFaktura").ToString
						Case 3
							r.Item("Faktura") = "Otpremnica (maloprodaja) br." & MyReader.Item("BrojFaktura").ToString
					End Select

					If _id_povrat = -1 Then
						m_Tablica.Rows.Add(r)
					ElseIf Replace Then
						r.EndEdit()
						Replace = False
					Else
						m_Tablica.Rows.Add(r)
					End If

				End While
				MyReader.Close()
				MyReader = Nothing
			Catch ex As SQLiteException
				MsgBox(ex.Message)

			Finally
				myConnection.Close()
				_Popunjavam = False
			End Try

			' This call sits outside the Try, so _Popunjavam is already False and the figures are
			' computed once over everything loaded.
			Tabla_RowChanged(Nothing, New DataRowChangeEventArgs(Nothing, DataRowAction.Add))

		End Using

		Return r
	End Function
	''' <summary>
	''' Renumbers Broj from 1, in Datum order, for every return in the year of DatumOd. It changes
	''' the database and the loaded rows in one transaction.
	''' </summary>
	Public Function Renumeriraj() As Boolean
		Dim Ok As Boolean

		Dim SQLTransakcija As SQLiteTransaction = Nothing

		Using myConnection = New SQLiteConnection(bOpcijeLokalno.ConnectionString)

			Try
				_Popunjavam = True
				Dim ListaStavki As New Hashtable

				myConnection.Open()

				SQLTransakcija = myConnection.BeginTransaction

				' The year comes from m_DatumOd only, so the renumbering covers that whole
				' calendar year whatever DatumDo is.
				Dim sqlCmd As New SQLiteCommand("SELECT ID FROM PovratKupcima WHERE strftime('%Y',datum) = '" & m_DatumOd.Year.ToString & "' ORDER BY Datum", myConnection)

				sqlCmd.Transaction = SQLTransakcija

				Dim MyReader = sqlCmd.ExecuteReader
				Dim BrojStavke As Integer = 1

				With MyReader
					While .Read()
						' For example, three returns ordered by Datum get the numbers 1, 2 and 3,
						' stored against their IDs.
						ListaStavki.Add(.Item(0), BrojStavke)
						BrojStavke += 1
					End While
					.Close()
				End With

				MyReader = Nothing

				' Hashtable order is unspecified, but every ID already carries its final number,
				' so the order of the UPDATEs does not change the result.
				Dim e = ListaStavki.GetEnumerator

				Do While e.MoveNext 'ubacivanje novih brojeva u DB
					Dim c As DictionaryEntry = e.Current

					sqlCmd.CommandText = "UPDATE PovratKupcima SET Broj = " & c.Value.ToString & " WHERE ID = " & c.Key.ToString

					If sqlCmd.ExecuteNonQuery() > 0 Then

						Dim r() As DataRow = m_Tablica.Select("ID=" & c.Key.ToString)

						' Rows outside the loaded range are not in the table, so only the database
						' changes for them. _Popunjavam keeps these edits from triggering
						' recalculations.
						If r.Length = 1 Then ' ažuriranje tablice

							r(0)("Broj") = c.Value

						End If

					End If

				Loop

				Ok = True

				SQLTransakcija.Commit()

			Catch ex As Exception
				Ok = False
				If SQLTransakcija IsNot Nothing Then SQLTransakcija.Rollback()
				MsgBox(ex.Message)

			Finally

				myConnection.Close()

				_Popunjavam = False
			End Try

		End Using

		' The log is written only after a successful commit. Any logging failure is swallowed, so
		' it cannot change the result.
		If Ok AndAlso bLog IsNot Nothing Then
			Try
				bLog.Upis(LogK.ZapisTipoviLog.PromjenaRenumeriraJ, " godina " & m_DatumOd.Year.ToString, String.Empty, -1, -1)
			Catch ex As Exception

			End Try

		End If


		Return Ok

	End Function
	''' <summary>
	''' Builds the filter from whole days, DatumOd at 00:00:00 to DatumDo at 23:59:59, and adds
	''' Partner and IDOperater conditions only when they are above -1. It then recomputes the
	''' figures.
	''' </summary>
	Private Function FilterString() As String


		Dim d1 As New Date(m_DatumOd.Year, m_DatumOd.Month, m_DatumOd.Day, 0, 0, 0)
		Dim d2 As New Date(m_DatumDo.Year, m_DatumDo.Month, m_DatumDo.Day, 23, 59, 59)

		' Vratidatum turns each bound into text for the expression; its two flags differ for the
		' lower and the upper bound.
		m_StringFilter = "Datum >= " & Vratidatum(d1, False, True) & " AND Datum <= " & Vratidatum(d2, True, True)

		If m_Partner > -1 Then
			m_StringFilter = m_StringFilter & " AND Partner = " & m_Partner.ToString
		End If

		If _IDOperater > -1 Then m_StringFilter &= " AND IDOperater = " & _IDOperater.ToString

		' Before InicijalizirajTablice has run, the table is Nothing and this call returns at
		' once, which is why the constructor can call FilterString first.
		Tabla_RowChanged(Nothing, New DataRowChangeEventArgs(Nothing, DataRowAction.Nothing))

		Return m_StringFilter

	End Function
	''' <summary>
	''' Marks a return as cancelled (storno = 1). When stornirana is 0, it first subtracts the
	''' returned quantities from Artikli. The articles involved are then refreshed through kGlavna,
	''' and a log entry is written.
	''' </summary>
	Public Function Storno(m_IDFakture As Integer, stornirana As Integer) As Boolean 'Ok

		'sve radnje vezane uz izmjenu kolicine i cijene određenog artikla u fakturi FakturaArtikli obavi trigger
		Dim Ok As Boolean

		Dim SQLTransakcija As SQLiteTransaction = Nothing

		'ID artikala koji se koriste u fakturi. Treba ih poslat u update mreze. Ovako je mnogo brze nego cijeli query.
		Dim ID_Artikala() As Integer
		Dim UpdatedValues As Integer

		Using myConnection = New SQLiteConnection(bOpcijeLokalno.ConnectionString)

			Try

				myConnection.Open()

				SQLTransakcija = myConnection.BeginTransaction

				Dim sqlCmd As New SQLiteCommand(String.Empty, myConnection)

				sqlCmd.Transaction = SQLTransakcija


				' A non-zero stornirana skips the subtraction, so a return that is already
				' cancelled does not reduce stock a second time.
				If stornirana = 0 Then
					'SQL deduct
#Region "Makni iz skladišta"

					' ArtikalVrsta 1 lines reduce their own article by the summed quantity. The
					' WHERE ... IN clause limits the update to articles on this return, so other
					' rows do not get a NULL subtraction.
					sqlCmd.CommandText = "UPDATE Artikli SET Kolicina = Kolicina - (SELECT SUM(Kolicina) FROM PovratKupciArtikli WHERE IDPovrat = " & m_IDFakture.ToString & " and ArtikalVrsta = 1 AND IDArtikal = Artikli.ID) WHERE ID IN (SELECT IDArtikal FROM PovratKupciArtikli WHERE IDPovrat = " & m_IDFakture.ToString & " and ArtikalVrsta = 1)"

					sqlCmd.ExecuteNonQuery()

					' ArtikalVrsta 2 lines reduce their component articles, each by the line
					' quantity times the component quantity. For example, 2 units of a line whose
					' component list holds 3 of article X reduce X by 6.
					sqlCmd.CommandText = "UPDATE Artikli SET Kolicina = Kolicina - (SELECT SUM(pka.Kolicina * pkan.Kolicina) FROM PovratKupciArtikli pka JOIN PovratKupciArtikliNormativ pkan ON pka.ID = pkan.IDPovratArtikal WHERE IDPovrat = " & m_IDFakture.ToString & " and ArtikalVrsta = 2 AND pkan.IDArtikal = Artikli.ID) WHERE ID IN (SELECT pkan.IDArtikal FROM PovratKupciArtikli pka JOIN PovratKupciArtikliNormativ pkan ON pka.ID = pkan.IDPovratArtikal WHERE IDPovrat = " & m_IDFakture.ToString & " and ArtikalVrsta = 2)"

					sqlCmd.ExecuteNonQuery()

#End Region
				End If

				'update artikala potrebno prije update fakture
				sqlCmd.CommandText = "SELECT IDArtikal FROM PovratKupciArtikli WHERE IDPovrat = " & m_IDFakture.ToString & " and ArtikalVrsta = 1 
                                            union
                                            SELECT pkan.IDArtikal FROM PovratKupciArtikli pka JOIN PovratKupciArtikliNormativ pkan ON pka.ID = pkan.IDPovratArtikal WHERE IDPovrat = " & m_IDFakture.ToString & " and ArtikalVrsta = 2"

				Dim objRdr As SQLiteDataReader = sqlCmd.ExecuteReader

				Do While objRdr.Read
					' The array grows by one for each row. It stays Nothing when the return has no
					' articles, and then no refresh is requested.
					ReDim Preserve ID_Artikala(UpdatedValues)
					ID_Artikala.SetValue(CInt(objRdr.Item(0)), UpdatedValues)
					UpdatedValues += 1
				Loop
				objRdr.Close()
				objRdr = Nothing
				'update PovratKupca obavezan zadnji pošto se ažurira trigger-om
				sqlCmd.CommandText = "UPDATE PovratKupcima SET storno = 1 WHERE ID = " & m_IDFakture.ToString

				' Exactly one header row must change. If the ID is missing, the exception rolls
				' back the stock changes as well.
				If sqlCmd.ExecuteNonQuery = 1 Then
					Ok = True
					SQLTransakcija.Commit()
				Else
					Throw New Exception("Storniranje povratnice nije uspijelo !!!")

				End If

			Catch ex As Exception
				Ok = False
				If SQLTransakcija IsNot Nothing Then SQLTransakcija.Rollback()
				MsgBox(ex.Message)

			Finally
				myConnection.Close()
			End Try
		End Using

		'update artikala u skladištu
		If Ok AndAlso ID_Artikala IsNot Nothing Then kGlavna.MrezaPopuniArtikle(-1, DajIndexiSqlIn(ID_Artikala))

		If Ok AndAlso bLog IsNot Nothing Then

			Try

				' The log reads the row from the local table. If the return is not loaded,
				' indexing throws and the log entry is skipped.
				Dim r = Tablica.Select("ID = " & m_IDFakture.ToString)(0)

				Dim xml = bLog.SerijalizirajXML(r)

				bLog.Upis(LogK.ZapisTipoviLog.StorniranjePovratnicuKupca, r.Item("Broj").ToString & " - " & kGlavna.DajPartnerNaziv(r.Item("Partner")), xml, r.Item("ID"), -1)
			Catch ex As Exception

			End Try

		End If

		Return Ok
	End Function
	''' <summary>
	''' Deletes a return from the database together with its component rows, article lines and
	''' attachments. When stornirana is 0, it first subtracts the quantities from stock, as Storno
	''' does.
	''' </summary>
	Public Function BrisiFakturu(m_IDFakture As Integer, stornirana As Integer) As Boolean 'Ok

		'sve radnje vezane uz izmjenu kolicine i cijene određenog artikla u fakturi FakturaArtikli obavi trigger
		Dim Ok As Boolean

		Dim SQLTransakcija As SQLiteTransaction = Nothing

		'ID artikala koji se koriste u fakturi. Treba ih poslat u update mreze. Ovako je mnogo brze nego cijeli query.
		Dim ID_Artikala() As Integer
		Dim UpdatedValues As Integer

		Using myConnection = New SQLiteConnection(bOpcijeLokalno.ConnectionString)

			Try
				' This sets the shared kGlavna flag, not this class's _Popunjavam.
				kGlavna.Popunjavam = True
				myConnection.Open()

				SQLTransakcija = myConnection.BeginTransaction

				Dim sqlCmd As New SQLiteCommand(String.Empty, myConnection)

				sqlCmd.Transaction = SQLTransakcija


				If stornirana = 0 Then
					'SQL deduct
#Region "Makni iz skladišta"

					sqlCmd.CommandText = "UPDATE Artikli SET Kolicina = Kolicina - (SELECT SUM(Kolicina) FROM PovratKupciArtikli WHERE IDPovrat = " & m_IDFakture.ToString & " and ArtikalVrsta = 1 AND IDArtikal = Artikli.ID) WHERE ID IN (SELECT IDArtikal FROM PovratKupciArtikli WHERE IDPovrat = " & m_IDFakture.ToString & " and ArtikalVrsta = 1)"

					sqlCmd.ExecuteNonQuery()

					sqlCmd.CommandText = "UPDATE Artikli SET Kolicina = Kolicina - (SELECT SUM(pka.Kolicina * pkan.Kolicina) FROM PovratKupciArtikli pka JOIN PovratKupciArtikliNormativ pkan ON pka.ID = pkan.IDPovratArtikal WHERE IDPovrat = " & m_IDFakture.ToString & " and ArtikalVrsta = 2 AND pkan.IDArtikal = Artikli.ID) WHERE ID IN (SELECT pkan.IDArtikal FROM PovratKupciArtikli pka JOIN PovratKupciArtikliNormativ pkan ON pka.ID = pkan.IDPovratArtikal WHERE IDPovrat = " & m_IDFakture.ToString & " and ArtikalVrsta = 2)"

					sqlCmd.ExecuteNonQuery()

#End Region
				End If

				'update artikala potrebno prije update fakture
				sqlCmd.CommandText = "SELECT IDArtikal FROM PovratKupciArtikli WHERE IDPovrat = " & m_IDFakture.ToString & " and ArtikalVrsta = 1 
                                            union
                                            SELECT pkan.IDArtikal FROM PovratKupciArtikli pka JOIN PovratKupciArtikliNormativ pkan ON pka.ID = pkan.IDPovratArtikal WHERE IDPovrat = " & m_IDFakture.ToString & " and ArtikalVrsta = 2"

				' The affected article IDs are read before the deletes below, because once the
				' lines are gone this query would find nothing.
				Dim objRdr As SQLiteDataReader = sqlCmd.ExecuteReader

				Do While objRdr.Read
					ReDim Preserve ID_Artikala(UpdatedValues)
					ID_Artikala.SetValue(CInt(objRdr.Item(0)), UpdatedValues)
					UpdatedValues += 1
				Loop
				objRdr.Close()
				objRdr = Nothing

				' Component rows go first, since they are found through a subquery on
				' PovratKupciArtikli and that subquery would be empty once the lines are deleted.
				sqlCmd.CommandText = "DELETE FROM PovratKupciArtikliNormativ WHERE IDPovratArtikal IN ( SELECT ID FROM PovratKupciArtikli WHERE IDPovrat = " & m_IDFakture.ToString & ")"

				sqlCmd.ExecuteNonQuery()

				sqlCmd.CommandText = "DELETE FROM PovratKupciArtikli WHERE IDPovrat = " & m_IDFakture.ToString

				sqlCmd.ExecuteNonQuery()

				sqlCmd.CommandText = "DELETE FROM PovratKupcimaPrivitci WHERE IDPovrat = " & m_IDFakture.ToString

				sqlCmd.ExecuteNonQuery()

				sqlCmd.CommandText = "DELETE FROM PovratKupcima WHERE ID = " & m_IDFakture.ToString

				' The header is deleted last, and it must affect exactly one row; otherwise
				' everything above, the stock change included, is rolled back.
				If sqlCmd.ExecuteNonQuery = 1 Then
					Ok = True
					SQLTransakcija.Commit()
				Else
					Throw New Exception("Brisanje povratnice nije uspijelo !!!")

				End If

			Catch ex As Exception
				Ok = False
				If SQLTransakcija IsNot Nothing Then SQLTransakcija.Rollback()
				MsgBox(ex.Message)

			Finally
				myConnection.Close()
			End Try
		End Using

		'update artikala u skladištu
		If Ok AndAlso ID_Artikala IsNot Nothing Then kGlavna.MrezaPopuniArtikle(-1, DajIndexiSqlIn(ID_Artikala))

		If Ok AndAlso bLog IsNot Nothing Then

			Try

				' The local row is still needed here for the log. Any local removal, for example
				' through MrezaBrisiPovratnicuKupcu, has to happen after this call to keep the log
				' entry.
				Dim r = Tablica.Select("ID = " & m_IDFakture.ToString)(0)

				Dim xml = bLog.SerijalizirajXML(r)

				bLog.Upis(LogK.ZapisTipoviLog.BrisanjePovratnicuKupca, r.Item("Broj").ToString & " - " & kGlavna.DajPartnerNaziv(r.Item("Partner")), xml, r.Item("ID"), -1)
			Catch ex As Exception

			End Try

		End If

		Return Ok

	End Function
#End Region

#Region "Sub"

	''' <summary>
	''' Serves as both the RowChanged and RowDeleted handler and as a direct recalculation call.
	''' Each figure uses only rows where the column is not null, that match m_StringFilter, and that
	''' have storno = 0.
	''' </summary>
	Private Sub Tabla_RowChanged(sender As Object, e As DataRowChangeEventArgs)
		If _Popunjavam OrElse m_Tablica Is Nothing Then Exit Sub

		Dim UsloviFilteraSastavljen As String

		If m_StringFilter.Length = 0 Then
			UsloviFilteraSastavljen = String.Empty
		Else
			' The AND is needed only when a filter exists, because the base condition always comes
			' first.
			UsloviFilteraSastavljen = " AND  "
		End If

		With m_Tablica
			Try
				' For example, non-cancelled Nabava values of 100 and 200 plus a cancelled 50 give
				' SUM 300, MAX 200, MIN 100 and AVG 150. If Compute fails, including when no row
				' matches, the figure is set to 0.
				Me.IznosSUM = .Compute("SUM(Nabava)", "Nabava IS NOT NULL" & UsloviFilteraSastavljen & m_StringFilter & " AND storno = 0")
			Catch ex As Exception
				Me.IznosSUM = 0
			End Try
			Try
				Me.IznosMAX = .Compute("MAX(Nabava)", "Nabava IS NOT NULL" & UsloviFilteraSastavljen & m_StringFilter & " AND storno = 0")
			Catch ex As Exception
				Me.IznosMAX = 0
			End Try
			Try
				Me.IznosMIN = .Compute("MIN(Nabava)", "Nabava IS NOT NULL" & UsloviFilteraSastavljen & m_StringFilter & " AND storno = 0")
			Catch ex As Exception
				Me.IznosMIN = 0
			End Try
			Try
				Me.IznosAVG = .Compute("AVG(Nabava)", "Nabava IS NOT NULL" & UsloviFilteraSastavljen & m_StringFilter & " AND storno = 0")
			Catch ex As Exception
				Me.IznosAVG = 0
			End Try

			Try
				Me.ProdajaSUM = .Compute("SUM(Prodaja)", "Prodaja IS NOT NULL" & UsloviFilteraSastavljen & m_StringFilter & " AND storno = 0")
			Catch ex As Exception
				Me.ProdajaSUM = 0
			End Try
			Try
				Me.ProdajaMAX = .Compute("MAX(Prodaja)", "Prodaja IS NOT NULL" & UsloviFilteraSastavljen & m_StringFilter & " AND storno = 0")
			Catch ex As Exception
				Me.ProdajaMAX = 0
			End Try
			Try
				Me.ProdajaMIN = .Compute("MIN(Prodaja)", "Prodaja IS NOT NULL" & UsloviFilteraSastavljen & m_StringFilter & " AND storno = 0")
			Catch ex As Exception
				Me.ProdajaMIN = 0
			End Try
			Try
				Me.ProdajaAVG = .Compute("AVG(Prodaja)", "Prodaja IS NOT NULL" & UsloviFilteraSastavljen & m_StringFilter & " AND storno = 0")
			Catch ex As Exception
				Me.ProdajaAVG = 0
			End Try

			Try
				' Posto gets only MAX, MIN and AVG figures; no sum is computed for it here.
				Me.OdobrenjeMAX = .Compute("MAX(Posto)", "Posto IS NOT NULL" & UsloviFilteraSastavljen & m_StringFilter & " AND storno = 0")
			Catch ex As Exception
				Me.OdobrenjeMAX = 0
			End Try
			Try
				Me.OdobrenjeMIN = .Compute("MIN(Posto)", "Posto IS NOT NULL" & UsloviFilteraSastavljen & m_StringFilter & " AND storno = 0")
			Catch ex As Exception
				Me.OdobrenjeMIN = 0
			End Try
			Try
				Me.OdobrenjeAVG = .Compute("AVG(Posto)", "Posto IS NOT NULL" & UsloviFilteraSastavljen & m_StringFilter & " AND storno = 0")
			Catch ex As Exception
				Me.OdobrenjeAVG = 0
			End Try

			Try
				Me.SveukupnoSUM = .Compute("SUM(Sveukupno)", "Sveukupno IS NOT NULL" & UsloviFilteraSastavljen & m_StringFilter & " AND storno = 0")
			Catch ex As Exception
				Me.SveukupnoSUM = 0
			End Try
			Try
				Me.SveukupnoMAX = .Compute("MAX(Sveukupno)", "Sveukupno IS NOT NULL" & UsloviFilteraSastavljen & m_StringFilter & " AND storno = 0")
			Catch ex As Exception
				Me.SveukupnoMAX = 0
			End Try
			Try
				Me.SveukupnoMIN = .Compute("MIN(Sveukupno)", "Sveukupno IS NOT NULL" & UsloviFilteraSastavljen & m_StringFilter & " AND storno = 0")
			Catch ex As Exception
				Me.SveukupnoMIN = 0
			End Try
			Try
				Me.SveukupnoAVG = .Compute("AVG(Sveukupno)", "Sveukupno IS NOT NULL" & UsloviFilteraSastavljen & m_StringFilter & " AND storno = 0")
			Catch ex As Exception
				Me.SveukupnoAVG = 0
			End Try

			Try
				Me.PorezSUM = .Compute("SUM(Porez)", "Porez IS NOT NULL" & UsloviFilteraSastavljen & m_StringFilter & " AND storno = 0")
			Catch ex As Exception
				Me.PorezSUM = 0
			End Try
			Try
				Me.PorezMAX = .Compute("MAX(Porez)", "Porez IS NOT NULL" & UsloviFilteraSastavljen & m_StringFilter & " AND storno = 0")
			Catch ex As Exception
				Me.PorezMAX = 0
			End Try
			Try
				Me.PorezMIN = .Compute("MIN(Porez)", "Porez IS NOT NULL" & UsloviFilteraSastavljen & m_StringFilter & " AND storno = 0")
			Catch ex As Exception
				Me.PorezMIN = 0
			End Try
			Try
				Me.PorezAVG = .Compute("AVG(Porez)", "Porez IS NOT NULL" & UsloviFilteraSastavljen & m_StringFilter & " AND storno = 0")
			Catch ex As Exception
				Me.PorezAVG = 0
			End Try

			Try
				Me.UkupnoSUM = .Compute("SUM(Ukupno)", "Ukupno IS NOT NULL" & UsloviFilteraSastavljen & m_StringFilter & " AND storno = 0")
			Catch ex As Exception
				Me.UkupnoSUM = 0
			End Try
			Try
				Me.UkupnoMAX = .Compute("MAX(Ukupno)", "Ukupno IS NOT NULL" & UsloviFilteraSastavljen & m_StringFilter & " AND storno = 0")
			Catch ex As Exception
				Me.UkupnoMAX = 0
			End Try
			Try
				Me.UkupnoMIN = .Compute("MIN(Ukupno)", "Ukupno IS NOT NULL" & UsloviFilteraSastavljen & m_StringFilter & " AND storno = 0")
			Catch ex As Exception
				Me.UkupnoMIN = 0
			End Try
			Try
				Me.UkupnoAVG = .Compute("AVG(Ukupno)", "Ukupno IS NOT NULL" & UsloviFilteraSastavljen & m_StringFilter & " AND storno = 0")
			Catch ex As Exception
				Me.UkupnoAVG = 0
			End Try

		End With

	End Sub

#End Region

	''' <summary>
	''' The default view runs from the start of the current year up to the end of today. The table
	''' is built before Popuni, and FilterString can run before it because the handler checks for
	''' Nothing.
	''' </summary>
	Public Sub New()

		m_DatumOd = New DateTime(Now.Year, 1, 1, 0, 0, 1)
		_StariDatumOd = m_DatumOd

		m_DatumDo = New DateTime(Now.Year, Now.Month, Now.Day, 23, 59, 59)
		_StariDatumDo = m_DatumDo

		m_Partner = -1

		FilterString()

		InicijalizirajTablice()

		Popuni()



		' Registers this instance as the shared kPovratKupci, which Dispose clears.
		kPovratKupci = Me


	End Sub


#Region "IDisposable Support"
	Private disposedValue As Boolean = False ' To detect redundant calls

	' IDisposable
	Protected Overridable Sub Dispose(disposing As Boolean)
		' Disposal runs only once: the table is released and the shared reference is cleared
		' whatever the disposing argument is.
		If Not Me.disposedValue Then

			m_Tablica.Dispose()
			kPovratKupci = Nothing
		End If
		Me.disposedValue = True
	End Sub

	' This code added by Visual Basic to correctly implement the disposable pattern.
	Public Sub Dispose() Implements IDisposable.Dispose
		' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub
#End Region

#Region " Notifikacije Viewu"

	Private Sub NotifyPropertyChanged(ByVal info As String)

		RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(info))

	End Sub

	Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

#End Region

End Class
