' Builds picking lists of components for production programs, and handles the picking-progress
' flag, the MES programs that have no plant, and queued production orders.
' GeneraListaProdottiPerListaPrelievo adds up the outstanding quantity of each order across the
' requested programs. It then walks each order's bill-of-materials rows, converts and reduces the
' quantities, rounds them and merges them into nested hashtables. Most operations come as
' overloads: one opens its own connection (with a transaction where it writes), one takes a
' caller's connection and passes a Nothing transaction, and a third does the work. Errors are
' logged through Utility.LogRecord and come back as Nothing or False, never as exceptions.
Imports System.Math


Imports PWKernel.FunzioniTipologiche


Partial Public Class FunzioniOrdiniProduzione

#Region "Variabili Private"

#End Region

#Region "Liste di Prelievo"

#Region "Alimentazione"

	''' <summary>
	''' Opens a connection from Login.DBAziendaString, starts a transaction and calls the
	''' six-argument overload. It commits only when a list comes back, so any failure is rolled
	''' back.
	''' </summary>
	Public Function GeneraListaProdottiPerListaPrelievo(ChiaviProgrammi As String,
																											EscludiProdotti As String,
																											SuddividiPerOrdine As Boolean,
																											DisabilitaControlloListe As Boolean) As Generic.Dictionary(Of Integer, Hashtable)
		Dim Conn As New Odbc.OdbcConnection
		' Starts as Nothing so the Catch block rolls back only a transaction that was actually
		' begun.
		Dim trans As Odbc.OdbcTransaction = Nothing

		Try


			Conn.ConnectionString = Login.DBAziendaString
			Conn.Open()

			trans = Conn.BeginTransaction

			Dim Lista As Generic.Dictionary(Of Integer, Hashtable) = GeneraListaProdottiPerListaPrelievo(Conn,
																																																	trans,
																																																	ChiaviProgrammi,
																																																	EscludiProdotti,
																																																	SuddividiPerOrdine,
																																																	DisabilitaControlloListe)

			If Lista Is Nothing Then
				' Turning a Nothing result into an exception sends it down the rollback-and-log
				' path, so the caller gets Nothing and no partial commit.
				Throw New Exception("er_GeneraListaProdottiPerListaPrelievo_" & ChiaviProgrammi)
			End If

			trans.Commit()
			Conn.Close()

			Return Lista

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)

			If trans IsNot Nothing Then
				trans.Rollback()
			End If

			Return Nothing

		Finally
			' Closes the connection on the failure path as well; on success it was already closed
			' above.
			If Conn.State <> ConnectionState.Closed Then
				Conn.Close()
			End If
		End Try
	End Function

	''' <summary>
	''' Uses a connection the caller has already opened and owns; this overload neither opens nor
	''' closes it. Passing a Nothing transaction makes the worker create its commands without one.
	''' </summary>
	Public Function GeneraListaProdottiPerListaPrelievo(ByRef DBData As Odbc.OdbcConnection,
																											ChiaviProgrammi As String,
																											EscludiProdotti As String,
																											SuddividiPerOrdine As Boolean,
																											DisabilitaControlloListe As Boolean) As Generic.Dictionary(Of Integer, Hashtable)
		Try
			Dim tran As Odbc.OdbcTransaction = Nothing

			Dim Lista As Generic.Dictionary(Of Integer, Hashtable) = GeneraListaProdottiPerListaPrelievo(DBData,
																																																	tran,
																																																	ChiaviProgrammi,
																																																	EscludiProdotti,
																																																	SuddividiPerOrdine,
																																																	DisabilitaControlloListe)

			If Lista Is Nothing Then
				Throw New Exception("er_GeneraListaProdottiPerListaPrelievo_" & ChiaviProgrammi)
			End If

			Return Lista

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)

			Return Nothing

		End Try
	End Function

	''' <summary>
	''' Builds the result as a dictionary keyed by order key, or by 0 when SuddividiPerOrdine is
	''' False. Each value is a Hashtable from product code to a Hashtable from warehouse to
	''' ProdottoListaPrelievo. ChiaviProgrammi is a comma-separated list of integer program keys,
	''' and EscludiProdotti lists "order-product" keys to leave out.
	''' </summary>
	Public Function GeneraListaProdottiPerListaPrelievo(ByRef DBdata As Odbc.OdbcConnection,
																											ByRef DBdataTran As Odbc.OdbcTransaction,
																											ChiaviProgrammi As String,
																											EscludiProdotti As String,
																											SuddividiPerOrdine As Boolean,
																											DisabilitaControlloListe As Boolean) As Generic.Dictionary(Of Integer, Hashtable)
		Try
			Dim CommesseObj As New FunzioniCommessa(Login)
			Dim ProdottiObj As New FunzioniProdotti(Login)
			Dim AnaObj As New FunzioniAnagrafiche(Login)
			Dim Lista As New Generic.Dictionary(Of Integer, Hashtable)
			' Caches products and units of measure so that repeated bill-of-materials rows do not
			' read the database again; units are cached under the upper-cased code.
			Dim ProdottiTrovati As New Generic.Dictionary(Of String, FunzioniProdotti.Prodotto)
			Dim UMTrovate As New Generic.Dictionary(Of String, FunzioniAnagrafiche.UnitaMisura)

			' A product is added to the list only when its family is absent from Famiglie and its
			' subgroup is absent from Sottogruppi (see the test further down).
			Dim Famiglie As Hashtable = ProdottiObj.RecuperaListaFamiglie(DBdata, DBdataTran, TelnoVan.TelnoVan.BooleanFilter.BoolTrue)

			If Famiglie Is Nothing Then Throw New Exception("er_RecuperaListaFamiglie")

			Dim Sottogruppi As Hashtable = ProdottiObj.RecuperaListaSottogruppi(DBdata, DBdataTran, TelnoVan.TelnoVan.BooleanFilter.BoolTrue)

			If Sottogruppi Is Nothing Then Throw New Exception("er_RecuperaListaSottogruppi")

			Dim DettagliRigaCommessaValidi As New Generic.Dictionary(Of Integer, FunzioniCommessa.DettaglioRigaCommessa)
			Dim DettaglioRigaCommessa As FunzioniCommessa.DettaglioRigaCommessa = Nothing
			' Outstanding quantity per order, summed over all requested programs. For example, two
			' programs on order 7 with quantity/produced of 100/40 and 50/50 give 60 + 0 = 60.
			Dim ImportiOrdini As New Generic.Dictionary(Of Integer, Decimal)
			' Each element goes through CInt, so a non-numeric or empty key throws; that is logged
			' and the method returns Nothing.
			Dim Chiavi As String() = ChiaviProgrammi.Split(",")

			For Each Chiave In Chiavi
				Dim ProgrammaProd As ProgrammaProduzione = RecuperaProgrammaProduzione(DBdata, DBdataTran, CInt(Chiave))

				' A key of zero or less means the program was not found, which aborts the whole
				' list.
				If ProgrammaProd.Chiave <= 0 Then
					Throw New Exception("er_RecuperaProgrammaProduzione_" & CInt(Chiave))
				End If

				Dim ImportoNoPrelevata As Decimal = ProgrammaProd.Quantita - ProgrammaProd.QuantitaProdotta

				If ImportiOrdini.ContainsKey(ProgrammaProd.ChiaveOrdine) Then
					ImportiOrdini(ProgrammaProd.ChiaveOrdine) += ImportoNoPrelevata
				Else
					ImportiOrdini.Add(ProgrammaProd.ChiaveOrdine, ImportoNoPrelevata)
				End If
			Next

			For Each element In ImportiOrdini
				' Each distinct order is processed once, with the summed outstanding quantity from
				' the loop above.
				Dim ListaDistinteOrdine As ArrayList = RecuperaDistinteOrdine(DBdata, DBdataTran, element.Key)

				If ListaDistinteOrdine Is Nothing Then
					Throw New Exception("er_RecuperaDistinteOrdine_" & element.Key)
				End If

				Dim ListaAlim As New Hashtable

				' When orders are not split, every order adds to the single hashtable kept at key
				' 0. It is fetched back here so that quantities of the same product from different
				' orders are summed together.
				If Not SuddividiPerOrdine AndAlso Lista.Count > 0 Then
					ListaAlim = Lista(0)
				End If

				For Each obj In ListaDistinteOrdine
					Dim RigaDistOrdine As DistintaOrdine = obj

					'se trovo un recupero non devo mettere il prodotto della distinta in lista prelievo
					If RigaDistOrdine.Recupero Then
						Continue For
					End If

					' Matched exactly against the comma-split EscludiProdotti entries. For order
					' 12 and product ABC the key is "12-ABC" when splitting by order and "0-ABC"
					' otherwise.
					Dim ChiaveDistinta As String = (If(SuddividiPerOrdine, element.Key, "0") & "-" & RigaDistOrdine.CodiceProdotto)

					If EscludiProdotti <> "" AndAlso EscludiProdotti.Split(",").Contains(ChiaveDistinta) Then Continue For

					Dim Prodotto As FunzioniProdotti.Prodotto = Nothing

					If ProdottiTrovati.ContainsKey(RigaDistOrdine.CodiceProdotto) Then
						Prodotto = ProdottiTrovati(RigaDistOrdine.CodiceProdotto)
					Else
						' A product whose code comes back empty or Nothing counts as not found and
						' aborts the list.
						Prodotto = ProdottiObj.PrelevaProdotto(DBdata, DBdataTran, RigaDistOrdine.CodiceProdotto)

						If If(Prodotto.Codice, "").Trim = "" Then
							Throw New Exception("er_PrelevaProdotto_" & RigaDistOrdine.CodiceProdotto)
						End If

						ProdottiTrovati.Add(Prodotto.Codice, Prodotto)
					End If

					If Not Famiglie.ContainsKey(Prodotto.Famiglia) AndAlso Not Sottogruppi.ContainsKey(Prodotto.SottoGruppo) Then

						Dim UnitaMis As FunzioniAnagrafiche.UnitaMisura = Nothing

						' The lookup is on the upper-cased code, so units that differ only in
						' letter case share one cache entry.
						If UMTrovate.ContainsKey(RigaDistOrdine.UnitaMisura.ToUpper) Then
							UnitaMis = UMTrovate(RigaDistOrdine.UnitaMisura.ToUpper)
						Else
							UnitaMis = AnaObj.RecuperaUnitaMisura(DBdata, DBdataTran, RigaDistOrdine.UnitaMisura)

							If If(UnitaMis.Codice, "").Trim = "" Then
								Throw New Exception("er_RecuperaUnitaMisura_" & RigaDistOrdine.UnitaMisura)
							End If

							UMTrovate.Add(UnitaMis.Codice.ToUpper, UnitaMis)
						End If

						Dim ImportoPrelevare As Decimal = element.Value

						' Converts the order quantity when the product has a technical unit
						' separate from its base unit and the row is not expressed in the
						' technical unit. With 60 outstanding and a ratio of 2.5, the quantity
						' becomes 150.
						If Prodotto.UnitaMisuraTecnica <> Prodotto.UnitaMisura AndAlso RigaDistOrdine.UnitaMisura <> Prodotto.UnitaMisuraTecnica Then
							ImportoPrelevare *= Prodotto.RapportoUnitaMisura
						End If

						' Scales by the row's coefficient; for example, 150 × 0.4 = 60.
						Dim ImportoPrelevareDistinta As Decimal = ImportoPrelevare * RigaDistOrdine.Coefficiente

						If Not DisabilitaControlloListe Then
							'in base a come si prendono i prodotti per lista prelievo bisogna evitare di considerare prodotti che
							'pur non essendo impegnati rientrano in lista prelievo
							ImportoPrelevareDistinta -= (RigaDistOrdine.QuantitaPrelevata - RigaDistOrdine.QuantitaImpegnata)

						End If

						' Rows linked to a job-order detail are reduced further by whatever part
						' of that detail's quantity is still uncovered. Details are read once and
						' then reused from DettagliRigaCommessaValidi.
						If RigaDistOrdine.ChiaveDettaglioRigaCommessa > 0 Then
							If Not DettagliRigaCommessaValidi.ContainsKey(RigaDistOrdine.ChiaveDettaglioRigaCommessa) Then
								DettaglioRigaCommessa = CommesseObj.RecuperaDettaglioRigaCommessa(RigaDistOrdine.ChiaveDettaglioRigaCommessa)

								If DettaglioRigaCommessa.Chiave <= 0 Then
									Throw New Exception("er_RecuperaDettaglioRigaCommessa_" & RigaDistOrdine.ChiaveDettaglioRigaCommessa)
								End If

								DettagliRigaCommessaValidi.Add(RigaDistOrdine.ChiaveDettaglioRigaCommessa, DettaglioRigaCommessa)
							Else
								DettaglioRigaCommessa = DettagliRigaCommessaValidi(RigaDistOrdine.ChiaveDettaglioRigaCommessa)
							End If

							' The detail's quantity first has this row's own commitment removed;
							' only a positive remainder leads to the query below.
							DettaglioRigaCommessa.QuantitaInCommessa -= RigaDistOrdine.QuantitaImpegnata

							If DettaglioRigaCommessa.QuantitaInCommessa > 0 Then
								' Selects the other active bill-of-materials rows (any key except
								' this row's) tied to the same detail, for the current company or
								' for none, in orders whose state is not 'C'.
								Dim SQL As String = "SELECT * FROM dt_ordprz_dis AS DIS LEFT JOIN dt_ordprz AS PROD" & " ON DIS.CHIAVEORDINE = PROD.CHIAVE"
								SQL &= " WHERE (DIS.STATO IS NULL OR DIS.STATO='') AND (DIS.DITTA IS NULL OR DIS.DITTA='' OR DIS.DITTA=?)"
								SQL &= " AND DIS.CHIAVE <> " & RigaDistOrdine.Chiave & " AND DIS.CHIAVEDETTAGLIORIGACOMMESSA = " & DettaglioRigaCommessa.Chiave
								SQL &= " AND PROD.STATOORDINE NOT IN ('C')" 'esclusi ordini chiusi

								Dim Cmd As Odbc.OdbcCommand = Nothing

								If DBdataTran Is Nothing Then
									Cmd = New Odbc.OdbcCommand(SQL, DBdata)
								Else
									Cmd = New Odbc.OdbcCommand(SQL, DBdata, DBdataTran)
								End If

								' One positional ODBC parameter for DITTA; a Nothing company
								' becomes an empty string.
								Cmd.Parameters.AddWithValue("?", If(Login.Azienda, ""))

								Dim Adapter As New Odbc.OdbcDataAdapter(Cmd)
								Dim Dati As New DataTable

								Adapter.Fill(Dati)

								For Each Riga As DataRow In Dati.Rows
									' Uses up the remainder with the other rows' commitments and
									' stops as soon as nothing is left. Example: detail 100, this
									' row commits 30, leaving 70; other rows commit 20 and 10,
									' leaving 40.
									DettaglioRigaCommessa.QuantitaInCommessa -= Riga("QUANTITAIMPEGNATA")

									If DettaglioRigaCommessa.QuantitaInCommessa <= 0 Then
										Exit For
									End If
								Next

								If DettaglioRigaCommessa.QuantitaInCommessa > 0 Then
									' Whatever stays uncovered is taken off the quantity to pick;
									' in the example, 45 − 40 = 5.
									ImportoPrelevareDistinta -= DettaglioRigaCommessa.QuantitaInCommessa
								End If
							End If
						End If

						' With zero decimals the quantity is raised to the next integer (4.2
						' becomes 5, −4.2 becomes −4). Otherwise it is rounded half away from
						' zero, so with 2 decimals 1.005 becomes 1.01.
						If UnitaMis.DecimaliArrotondamento = 0 Then
							ImportoPrelevareDistinta = Ceiling(ImportoPrelevareDistinta)
						Else
							ImportoPrelevareDistinta = Round(ImportoPrelevareDistinta,
																							 UnitaMis.DecimaliArrotondamento,
																							 MidpointRounding.AwayFromZero)
						End If

						' Zero or negative quantities are dropped only while list checks are
						' enabled; with DisabilitaControlloListe they are still added.
						If Not DisabilitaControlloListe AndAlso ImportoPrelevareDistinta <= 0 Then Continue For

						' Merges into the existing product and warehouse entry when there is one;
						' otherwise it creates the warehouse level or the product level.
						If ListaAlim.ContainsKey(RigaDistOrdine.CodiceProdotto) Then
							Dim ListaMagazzini As Hashtable = ListaAlim(RigaDistOrdine.CodiceProdotto)

							If ListaMagazzini.ContainsKey(RigaDistOrdine.Magazzino) Then
								Dim ProdottoPrelievo As ProdottoListaPrelievo = ListaMagazzini(RigaDistOrdine.Magazzino)

								' Adds to the quantity and appends this row's key to the
								' comma-separated key lists of the merged entry.
								ProdottoPrelievo.Quantita += ImportoPrelevareDistinta
								ProdottoPrelievo.ListaChiaviDistinte &= "," & RigaDistOrdine.Chiave

								If RigaDistOrdine.ChiaveDettaglioRigaCommessa > 0 Then
									ProdottoPrelievo.ListaChiaviDettagliCommessa &= "," & RigaDistOrdine.ChiaveDettaglioRigaCommessa
									' Strips the leading comma left when the earlier list was
									' empty; for example, ",15" becomes "15".
									ProdottoPrelievo.ListaChiaviDettagliCommessa = ProdottoPrelievo.ListaChiaviDettagliCommessa.TrimStart(",")
								End If

								ProdottoPrelievo.ListaChiaviDistinte = ProdottoPrelievo.ListaChiaviDistinte.TrimStart(",")
								' The changed entry is written back into the warehouse table, and
								' that table is written back under the product code below.
								ListaMagazzini(RigaDistOrdine.Magazzino) = ProdottoPrelievo
							Else
								Dim NewProdottoPrelievo As New ProdottoListaPrelievo

								NewProdottoPrelievo.CodiceProdotto = RigaDistOrdine.CodiceProdotto
								NewProdottoPrelievo.ListaChiaviDistinte = RigaDistOrdine.Chiave
								' Availability comes only from the row that creates the entry;
								' later rows merged into it do not change it.
								NewProdottoPrelievo.Disponibile = Not RigaDistOrdine.SaldaRigaDistinta
								NewProdottoPrelievo.Quantita = ImportoPrelevareDistinta
								NewProdottoPrelievo.MagazzinoPrelievo = RigaDistOrdine.Magazzino
								NewProdottoPrelievo.UM = RigaDistOrdine.UnitaMisura
								If RigaDistOrdine.ChiaveDettaglioRigaCommessa > 0 Then
									NewProdottoPrelievo.ListaChiaviDettagliCommessa = RigaDistOrdine.ChiaveDettaglioRigaCommessa
								End If

								ListaMagazzini.Add(RigaDistOrdine.Magazzino, NewProdottoPrelievo)
							End If

							ListaAlim(RigaDistOrdine.CodiceProdotto) = ListaMagazzini
						Else
							Dim ProdottoPrelievo As New ProdottoListaPrelievo

							ProdottoPrelievo.CodiceProdotto = RigaDistOrdine.CodiceProdotto
							ProdottoPrelievo.ListaChiaviDistinte = RigaDistOrdine.Chiave
							ProdottoPrelievo.Disponibile = Not RigaDistOrdine.SaldaRigaDistinta
							ProdottoPrelievo.Quantita = ImportoPrelevareDistinta
							ProdottoPrelievo.MagazzinoPrelievo = RigaDistOrdine.Magazzino
							ProdottoPrelievo.UM = RigaDistOrdine.UnitaMisura
							If RigaDistOrdine.ChiaveDettaglioRigaCommessa > 0 Then
								ProdottoPrelievo.ListaChiaviDettagliCommessa = RigaDistOrdine.ChiaveDettaglioRigaCommessa
							End If

							Dim ListaMagazzini As New Hashtable

							ListaMagazzini.Add(RigaDistOrdine.Magazzino, ProdottoPrelievo)
							ListaAlim.Add(RigaDistOrdine.CodiceProdotto, ListaMagazzini)

						End If
					End If

				Next

				' Per-order lists are stored only when they hold at least one product. In the
				' single-list mode, key 0 is written after every order, even when it is empty.
				If SuddividiPerOrdine Then
					If ListaAlim.Count > 0 Then
						Lista.Add(element.Key, ListaAlim)
					End If
				Else
					If Lista.Count > 0 Then
						Lista(0) = ListaAlim
					Else
						Lista.Add(0, ListaAlim)
					End If
				End If
			Next

			Return Lista

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)

			Return Nothing

		End Try
	End Function

	''' <summary>
	''' Runs the flag update inside its own transaction and connection. It commits on success and
	''' rolls back on any failure, including a False result from the inner overload.
	''' </summary>
	Public Function SettaAvanzamentoPrelievoProgrammaProduzione(ChiaveProgramma As Integer,
																															AvanzPrelievo As FunzioniMagazzino.AvanzPrelievo) As Boolean
		Dim Conn As New Odbc.OdbcConnection
		Dim trans As Odbc.OdbcTransaction = Nothing

		Try
			Conn.ConnectionString = Login.DBAziendaString
			Conn.Open()

			trans = Conn.BeginTransaction

			If Not SettaAvanzamentoPrelievoProgrammaProduzione(Conn, trans, ChiaveProgramma, AvanzPrelievo) Then
				Throw New Exception("er_SettaAvanzamentoPrelievoProgrammaProduzione" & ChiaveProgramma)
			End If

			trans.Commit()
			Conn.Close()

			Return True

		Catch ex As Exception
			If trans IsNot Nothing Then
				trans.Rollback()
			End If

			Utility.LogRecord(ex, Login.Utente)

			Return False

		Finally
			If Conn.State <> ConnectionState.Closed Then
				Conn.Close()
			End If
		End Try
	End Function

	''' <summary>
	''' Writes the integer value of AvanzPrelievo into the AVANZPRELIEVO column of dt_ordprz_prog
	''' for the row whose CHIAVE equals ChiaveProgramma. A negative result from Utility.SetFlag
	''' counts as failure.
	''' </summary>
	Public Function SettaAvanzamentoPrelievoProgrammaProduzione(ByRef DBdata As Odbc.OdbcConnection,
																															ByRef DBdataTran As Odbc.OdbcTransaction,
																															ChiaveProgramma As Integer,
																															AvanzPrelievo As FunzioniMagazzino.AvanzPrelievo) As Boolean
		Try
			Dim CampiChiave As New Specialized.StringCollection

			CampiChiave.Add("CHIAVE=" & ChiaveProgramma)

			If Utility.SetFlag(DBdata,
												 DBdataTran,
												 "dt_ordprz_prog",
												 CType(AvanzPrelievo, Integer),
												 "AVANZPRELIEVO",
												 CampiChiave) < 0 Then
				Throw New Exception("er_SettaAvanzamentoPrelievoProgrammaProduzione" & ChiaveProgramma)
			End If

			Return True

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)

			Return False

		End Try
	End Function

#End Region

#Region "Gestione Ordini MES Senza Impianto"

	''' <summary>
	''' Runs the check on a new connection without a transaction. False means either that no program
	''' matches or that an error occurred, and only the log tells the two apart.
	''' </summary>
	Public Function ControllaPresenzaOrdiniMESSenzaImpianto() As Boolean
		Dim Conn As New Odbc.OdbcConnection

		Try
			Conn.ConnectionString = Login.DBAziendaString
			Conn.Open()

			Dim DBDataTran As Odbc.OdbcTransaction = Nothing
			Dim result As Boolean = ControllaPresenzaOrdiniMESSenzaImpianto(Conn, DBDataTran)

			Conn.Close()

			Return result

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)

			Return False

		Finally
			If Conn.State <> ConnectionState.Closed Then
				Conn.Close()
			End If
		End Try
	End Function
	''' <summary>
	''' Passes a Nothing transaction so the command is created on the caller's connection alone.
	''' </summary>
	Public Function ControllaPresenzaOrdiniMESSenzaImpianto(ByRef DBData As Odbc.OdbcConnection) As Boolean
		Try

			Dim DBDataTran As Odbc.OdbcTransaction = Nothing
			Dim ris As Boolean = ControllaPresenzaOrdiniMESSenzaImpianto(DBData, DBDataTran)
			Return ris

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)

			Return False

		End Try
	End Function
	''' <summary>
	''' Counts active programs for the company that have an empty IMPIANTO and whose production line
	''' is one of the items in the comma-separated LINEAPRODUZIONE of an active, MES-enabled plant.
	''' </summary>
	Public Function ControllaPresenzaOrdiniMESSenzaImpianto(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction) As Boolean
		Try

			Dim SQL As String = "SELECT COUNT(*) FROM dt_ordprz_prog AS PRGPRZ"
			SQL &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"

			SQL &= " AND IMPIANTO = ''"
			SQL &= " AND EXISTS ("
			SQL &= " SELECT 1"
			SQL &= " FROM an_prz_impianti AS IMPIANTI"
			SQL &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
			SQL &= " AND ABILITAMES = 1"
			' Wrapping both sides in commas makes LIKE match whole items only. Line L2 matches the
			' list "L1,L2" (",L1,L2," LIKE "%,L2,%") but does not match "L21".
			SQL &= " AND CONCAT(',', IMPIANTI.LINEAPRODUZIONE, ',') LIKE CONCAT('%,', PRGPRZ.LINEAPRODUZIONE, ',%')"
			SQL &= " )"

			Dim Cmd As Odbc.OdbcCommand = Nothing

			If DBDataTran Is Nothing Then
				Cmd = New Odbc.OdbcCommand(SQL, DBData)
			Else
				Cmd = New Odbc.OdbcCommand(SQL, DBData, DBDataTran)
			End If

			' Two positional parameters with the same company value, one for the outer DITTA test
			' and one for the inner; ODBC binds them by position.
			Cmd.Parameters.AddWithValue("?", If(Login.Azienda, ""))
			Cmd.Parameters.AddWithValue("?", If(Login.Azienda, ""))

			Dim res As Object = Cmd.ExecuteScalar

			' Any count above zero counts as a match.
			If res > 0 Then Return True Else Return False

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False

		End Try
	End Function

	''' <summary>
	''' Opens its own connection and turns a Nothing list into an exception, so the error is logged
	''' and Nothing is returned.
	''' </summary>
	Public Function RecuperaListaProgrammiOrdiniMESSenzaImpianto() As ArrayList
		Dim Conn As New Odbc.OdbcConnection

		Try

			Conn.ConnectionString = Login.DBAziendaString
			Conn.Open()

			Dim ris As ArrayList = RecuperaListaProgrammiOrdiniMESSenzaImpianto(Conn)
			If ris Is Nothing Then Throw New Exception("er_RecuperaListaOrdiniMESSenzaImpianto")

			Conn.Close()

			Return ris

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing

		Finally
			If Conn.State <> ConnectionState.Closed Then
				Conn.Close()
			End If
		End Try
	End Function
	Public Function RecuperaListaProgrammiOrdiniMESSenzaImpianto(ByRef DBData As Odbc.OdbcConnection) As ArrayList
		Try
			Dim DBDataTran As Odbc.OdbcTransaction = Nothing
			Dim ris As ArrayList = RecuperaListaProgrammiOrdiniMESSenzaImpianto(DBData, DBDataTran)
			Return ris

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing

		End Try
	End Function
	''' <summary>
	''' Uses the same filter as the count query, but the company is written into the SQL as a
	''' literal with its single quotes doubled instead of being passed as a parameter.
	''' </summary>
	Public Function RecuperaListaProgrammiOrdiniMESSenzaImpianto(ByRef DBData As Odbc.OdbcConnection,
																															 ByRef DBDataTran As Odbc.OdbcTransaction) As ArrayList
		Try
			Dim SQL As String = "SELECT * FROM dt_ordprz_prog AS PRGPRZ"
			SQL &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Replace(Login.Azienda, "'", "''") & "') AND (STATO IS NULL OR STATO = '')"

			SQL &= " AND IMPIANTO = ''"
			SQL &= " AND EXISTS ("
			SQL &= " SELECT 1"
			SQL &= " FROM an_prz_impianti AS IMPIANTI"
			SQL &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Replace(Login.Azienda, "'", "''") & "') AND (STATO IS NULL OR STATO = '')"
			SQL &= " AND ABILITAMES = 1"
			SQL &= " AND CONCAT(',', IMPIANTI.LINEAPRODUZIONE, ',') LIKE CONCAT('%,', PRGPRZ.LINEAPRODUZIONE, ',%')"
			SQL &= " )"

			' A Nothing enumerator aborts the method; the SQL text goes into the exception
			' message.
			Dim Righe As IEnumerator = Utility.GetIEnumerator(DBData, DBDataTran, SQL)
			If Righe Is Nothing Then Throw New Exception("er_GetIEnumerator_" & SQL)

			Dim Programmi As New ArrayList
			While Righe.MoveNext
				' Each row is converted by RiempiStrutturaProgrammaProduzione while the enumerator
				' is positioned on it.
				Programmi.Add(RiempiStrutturaProgrammaProduzione(Righe))
			End While

			Return Programmi

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing

		End Try
	End Function

#End Region

	''' <summary>
	''' Copies the current row's columns into an OrdPrzInCoda. The caller must already have called
	''' MoveNext, and any failure while reading or converting a column is logged and gives Nothing.
	''' </summary>
	Private Function RiempiStrutturaOrdPrzInCoda(ByVal RigheDati As IEnumerator(Of DataRow)) As OrdPrzInCoda
		Try
			Dim Struttura As New OrdPrzInCoda

			With Struttura
				.ChiaveOrdine = RigheDati.Current("CHIAVE")
				.NumInvii = RigheDati.Current("NUMINVII")
				.DataIns = RigheDati.Current("DATAINS")
				.DataPresa = RigheDati.Current("DATAPRESA")
				.Inviato = RigheDati.Current("INVIATO")
			End With

			Return Struttura

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing

		End Try
	End Function
	''' <summary>
	''' Opens a connection just for this read, with no transaction; the Finally block closes it
	''' whether the read succeeds or fails.
	''' </summary>
	Public Function RecuperaOrdPrzCoda(ByVal KOrdine As Integer) As OrdPrzInCoda
		Dim Conn As New Odbc.OdbcConnection

		Try
			Conn.ConnectionString = Login.DBAziendaString
			Conn.Open()

			Dim Ris As OrdPrzInCoda = RecuperaOrdPrzCoda(Conn, KOrdine)

			Return Ris

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing


		Finally
			If Conn.State <> ConnectionState.Closed Then Conn.Close()
		End Try
	End Function
	''' <summary>
	''' Passes a Nothing transaction to the three-argument overload, so the read runs on the
	''' caller's connection alone.
	''' </summary>
	Public Function RecuperaOrdPrzCoda(ByRef DBData As Odbc.OdbcConnection,
																		 ByVal KOrdine As Integer) As OrdPrzInCoda
		Try
			Dim DBDataTran As Odbc.OdbcTransaction = Nothing
			Dim Ris As OrdPrzInCoda = RecuperaOrdPrzCoda(DBData, DBDataTran, KOrdine)
			Return Ris

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing

		End Try
	End Function



#End Region

End Class
