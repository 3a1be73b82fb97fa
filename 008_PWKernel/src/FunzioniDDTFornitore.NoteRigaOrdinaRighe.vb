' Maintains rows of dt_ddtfor_rows in five ways: it recomputes a row's invoicing progress from
' linked quantities, sets its SALDARIGAORDINE flag and closes or reopens the linked order row,
' swaps its NUMERORIGA with the neighbouring row, and manages its notes in dt_ddtfor_rows_note
' through FunzioniCommenti. Each write operation has a pair of overloads. The overload taking only
' keys opens a connection from Login.DBAziendaString, begins a transaction and calls the overload
' taking a connection and transaction, then commits on True or rolls back on False or an
' exception. The inner overloads never commit or roll back; they log the error and return False,
' so several of them can share one caller's transaction. Read operations chain from a
' connection-opening overload down to a transaction-taking one without ever starting a
' transaction.
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions

Partial Public Class FunzioniDDTFornitore

#Region " Proprieta' "
#End Region

#Region " Aggiorna Avanzamento Fatturazione "
	''' <summary>
	''' Self-contained entry point: the whole update, including the header refresh when
	''' aggAvanzFattDDT is True, runs in one transaction that is committed only when the inner
	''' overload returns True. Any False result is turned into an exception, so the catch block
	''' rolls back, logs and returns False.
	''' </summary>
	Public Function aggAvanzFattRigaDDT(ByVal kRigaDDT As Int32, ByVal aggAvanzFattDDT As Boolean) As Boolean

		Dim DBData As New Odbc.OdbcConnection()
		Dim DBDataTran As Odbc.OdbcTransaction = Nothing

		Try

			' Apro la connessione
			DBData.ConnectionString = Login.DBAziendaString
			DBData.Open()

			' Inizio la transazione
			DBDataTran = DBData.BeginTransaction

			' Salvo
			If Not (Me.aggAvanzFattRigaDDT(DBData, DBDataTran, kRigaDDT, aggAvanzFattDDT)) Then
				Throw New Exception("er_aggAvanzFattRigaDDT_" & kRigaDDT)
			End If

			' Rendo effettive le modifiche
			DBDataTran.Commit()
			DBData.Close()

			Return True

		Catch ex As Exception

			' DBDataTran is still Nothing when opening the connection or beginning the transaction
			' failed, so in that case there is nothing to roll back.
			If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
			Utility.LogRecord(ex, Login.Utente)
			Return False

		Finally

			' Closes the connection on every exit path, including when the inner call or the
			' commit threw before the explicit Close was reached.
			If DBData.State <> ConnectionState.Closed Then DBData.Close()

		End Try

	End Function
	''' <summary>
	''' Recomputes AVANZAMETOFATTURAZIONE, QUANTITAEVASA and VALOREFATTURATO of one row inside the
	''' caller's transaction. It loads the row and looks up its CausaleAcquisto to decide where the
	''' evaded quantity is counted. It then sums that quantity, writes the three columns and, on
	''' request, refreshes the DDT header. On any failure it logs, returns False and leaves the
	''' rollback to the caller.
	''' </summary>
	Public Function aggAvanzFattRigaDDT(ByRef dbData As Odbc.OdbcConnection, ByRef dbDataTran As Odbc.OdbcTransaction, ByVal kRigaDDT As Int32, ByVal aggAvanzFattDDT As Boolean) As Boolean

		' Second connection, outside the caller's transaction, used only for the CausaleAcquisto
		' lookup; it is closed in the Finally block whatever the outcome.
		Dim dbAziendaData As New Odbc.OdbcConnection(Login.DBAziendaString())

		Try
			dbAziendaData.Open()

			Dim objFunzioniAnagrafiche As New FunzioniAnagrafiche(Login)

			'recupero la riga ddt fornitore
			Dim objDDTFornitoreRiga As RigaDDT = RecuperaRigaDDTFornitore(dbData, dbDataTran, kRigaDDT, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
			' A Chiave of zero or less is taken to mean the row was not found, and nothing is
			' written.
			If objDDTFornitoreRiga.Chiave <= 0 Then Throw New Exception("er_objRigaDDT_Ori_" & kRigaDDT)

			'recupero la casuale della riga ddt fornitore
			Dim QtaEvasa As Decimal = 0
			Dim ValoreFatturato As Decimal = 0
			Dim objCausaleAcquisto As FunzioniAnagrafiche.CausaleAcquisto = objFunzioniAnagrafiche.RecuperaCausaleAcquisto(dbAziendaData, objDDTFornitoreRiga.Causale)
			' An empty Codice means the causale was not found; the method stops before any update.
			If objCausaleAcquisto.Codice.IsEmpty() Then Throw New Exception("er_RecuperaCausaleAcquisto_" & objDDTFornitoreRiga.Causale)
			
			Dim SQLString As String = ""
			'se la riga ddt fornitore è gestita da prebolla allora cerco anche lì altrimenti cerco nella riga ddt fornitore
			If objCausaleAcquisto.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.Prebolla Then
				' For a Prebolla causale, the evaded quantity is the total QUANTITA of the
				' dt_ddtfor_rows rows whose CHIAVERIGAPREBOLLA points at this row, and no invoiced
				' value is computed (VATOT is fixed at 0).
				SQLString = "SELECT SUM(QUANTITA) AS QTATOT,0 AS VATOT FROM dt_ddtfor_rows where CHIAVERIGAPREBOLLA=" & objDDTFornitoreRiga.Chiave
				SQLString = SQLString & " GROUP BY CHIAVERIGAPREBOLLA"
			Else
				' Otherwise quantity and value come from dt_fatfor_rows rows linked by
				' CHIAVERIGADDT, with the value summed as QUANTITA*PREZZOINVALUTAFATTURA. For
				' example, 4 units at 2.5 plus 6 units at 3 give QTATOT 10 and VATOT 28.
				SQLString = "SELECT SUM(QUANTITA) AS QTATOT,SUM(QUANTITA*PREZZOINVALUTAFATTURA) AS VATOT FROM dt_fatfor_rows where CHIAVERIGADDT=" & objDDTFornitoreRiga.Chiave
				SQLString = SQLString & " GROUP BY CHIAVERIGADDT"
			End If
			Dim objCMD As Odbc.OdbcCommand = New Odbc.OdbcCommand(SQLString, dbData, dbDataTran)
			' Grouping on a single key value yields at most one row. With no linked rows, no row
			' comes back, the loop body never runs and both totals stay 0, which later sets the
			' state to 'N'.
			Using objDR As Odbc.OdbcDataReader = objCMD.ExecuteReader
			While objDR.Read
				QtaEvasa = objDR("QTATOT")
				ValoreFatturato = objDR("VATOT")
			End While
			End Using

			Dim StrSQL As String = "UPDATE dt_ddtfor_rows"
			StrSQL = StrSQL & " SET"
			' The state compares the evaded quantity with the row's Quantita. With Quantita 10, a
			' QtaEvasa of 12 or 10 gives 'C', 4 gives 'P' and 0 gives 'N'.
			If QtaEvasa >= objDDTFornitoreRiga.Quantita Then
				StrSQL = StrSQL & " AVANZAMETOFATTURAZIONE='C',"
			ElseIf QtaEvasa > 0 Then
				StrSQL = StrSQL & " AVANZAMETOFATTURAZIONE='P',"
			ElseIf QtaEvasa = 0 Then
				StrSQL = StrSQL & " AVANZAMETOFATTURAZIONE='N',"
			End If
			' The quantity is rounded to 6 decimals and the value to 4, and any comma is replaced
			' with a dot. A number formatted by a culture with a comma separator, such as 3,5, is
			' therefore written into the SQL text as 3.5.
			StrSQL = StrSQL & " QUANTITAEVASA=" & Math.Round(QtaEvasa, 6).ToString().Replace(",", ".") & ","
			StrSQL = StrSQL & " VALOREFATTURATO=" & Math.Round(ValoreFatturato, 4).ToString().Replace(",", ".")
			StrSQL = StrSQL & " WHERE CHIAVE=" & objDDTFornitoreRiga.Chiave
			objCMD = New Odbc.OdbcCommand(StrSQL, dbData, dbDataTran)
			' Exactly one row must be reported by the update, otherwise the method fails and the
			' header is not touched.
			If objCMD.ExecuteNonQuery <> 1 Then Throw New Exception("er_aggAvanzFattRigaDDT_" & objDDTFornitoreRiga.Chiave)

			If aggAvanzFattDDT Then
				' The header is refreshed on the same connection and transaction, so it sees the
				' row values just written and shares their commit or rollback.
				If Not Me.AggiornaAvanzamentoFatturazioneTestataDDTFornitore(dbData, dbDataTran, objDDTFornitoreRiga.ChiaveDDT) Then Throw New Exception("er_AggiornaAvanzamentoFatturazioneTestataDDTFornitore_" & objDDTFornitoreRiga.ChiaveDDT)
			End If

			Return True

		Catch ex As Exception

			Utility.LogRecord(ex, Login.Utente)
			Return False

		Finally

			If dbAziendaData.State <> ConnectionState.Closed Then dbAziendaData.Close()

		End Try

	End Function
#End Region

#Region " Salda Riga Ddt collegato a riga odl "
	''' <summary>
	''' Transactional wrapper: setting the flag and closing or reopening the linked order row either
	''' commit together or are all rolled back.
	''' </summary>
	Public Function SettaFlagSaldaRigaOrdineSuRigaDDTFornitore(ByVal Chiave As Integer, ByVal SaldaRigaOridne As Boolean) As Boolean

		Dim DBData As New Odbc.OdbcConnection()
		Dim DBDataTran As Odbc.OdbcTransaction = Nothing

		Try

			' Apro la connessione
			DBData.ConnectionString = Login.DBAziendaString
			DBData.Open()

			' Inizio la transazione
			DBDataTran = DBData.BeginTransaction

			' Salvo
			If Not (SettaFlagSaldaRigaOrdineSuRigaDDTFornitore(DBData, DBDataTran, Chiave, SaldaRigaOridne)) Then
				Throw New Exception("er_SettaFlagSaldaRigaOrdineSuRigaDDTFornitore")
			End If

			' Rendo effettive le modifiche
			DBDataTran.Commit()
			DBData.Close()

			Return True

		Catch ex As Exception

			If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
			Utility.LogRecord(ex, Login.Utente)
			Return False

		Finally

			If DBData.State <> ConnectionState.Closed Then DBData.Close()

		End Try

	End Function
	''' <summary>
	''' Writes SaldaRigaOridne into SALDARIGAORDINE of the row. When the row is linked to an order
	''' row, it then closes that order row (True) or reopens it (False) through the order functions
	''' matching TipoOrdine. Rows with ChiaveRigaOrdine zero or less, or with another TipoOrdine,
	''' only get the flag. Works in the caller's transaction and returns False after logging on
	''' failure.
	''' </summary>
	Public Function SettaFlagSaldaRigaOrdineSuRigaDDTFornitore(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer, ByVal SaldaRigaOridne As Boolean) As Boolean
		Dim objFunzioniMagazzino As FunzioniMagazzino
		Dim objFunzioniOrdiniAcquisto As FunzioniOrdiniAcquisto
		Dim objFunzioniOrdiniContoLavoro As FunzioniOrdiniContoLavoro
		Try

			'recupero riga ddt fornitore
			Dim objRigaDDTFornitore As RigaDDT = RecuperaRigaDDTFornitore(DBdata, DBdataTran, Chiave, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
			If objRigaDDTFornitore.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaDDTFornitore")
			'Modifico le colonne del database
			Dim KeyValue As New Collections.Specialized.StringCollection
			KeyValue.Add("CHIAVE=" & Chiave)
			' The Boolean is written as lower-case text, 'true' or 'false'. SetFlag must return 1,
			' or the method fails before touching any order.
			If Utility.SetFlag(DBdata, DBdataTran, "dt_ddtfor_rows", SaldaRigaOridne.ToString.ToLower, "SALDARIGAORDINE", KeyValue) <> 1 Then Throw New Exception("er_SettaFlagSaldaRigaOrdineSuRigaDDTFornitore")
			objFunzioniMagazzino = New FunzioniMagazzino(Login)

			'Aggiorno lo stato della riga ordine: evaso oppure parzialmente evaso
			If objRigaDDTFornitore.ChiaveRigaOrdine > 0 AndAlso objRigaDDTFornitore.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.ordineAcquisto Then
				objFunzioniOrdiniAcquisto = New FunzioniOrdiniAcquisto(Login)
				If SaldaRigaOridne Then
					If Not objFunzioniOrdiniAcquisto.SaldaRigaOrdineAcquisto(DBdata, DBdataTran, objRigaDDTFornitore.ChiaveRigaOrdine, True) Then Throw New Exception("er_SaldaRigaOrdineAcquisto_" & objRigaDDTFornitore.ChiaveRigaOrdine)
				Else
					If Not objFunzioniOrdiniAcquisto.RiapriRigaOrdineAcquisto(DBdata, DBdataTran, objRigaDDTFornitore.ChiaveRigaOrdine, True) Then Throw New Exception("er_RiapriRigaOrdineAcquisto_" & objRigaDDTFornitore.ChiaveRigaOrdine)
				End If
			ElseIf objRigaDDTFornitore.ChiaveRigaOrdine > 0 AndAlso objRigaDDTFornitore.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.ordineContoLavorazione Then
				objFunzioniOrdiniContoLavoro = New FunzioniOrdiniContoLavoro(Login)
				If SaldaRigaOridne Then
					If Not objFunzioniOrdiniContoLavoro.SaldaRigaOrdineContoLavoro(DBdata, DBdataTran, objRigaDDTFornitore.ChiaveRigaOrdine, True) Then Throw New Exception("er_SaldaRigaOrdineContoLavoro_" & objRigaDDTFornitore.ChiaveRigaOrdine)
				Else
					If Not objFunzioniOrdiniContoLavoro.RiapriRigaOrdineContoLavoro(DBdata, DBdataTran, objRigaDDTFornitore.ChiaveRigaOrdine, True) Then Throw New Exception("er_RiapriRigaOrdineContoLavoro_" & objRigaDDTFornitore.ChiaveRigaOrdine)
				End If
			End If
			' Also reached when no order row is linked; success then means only the flag was
			' written.
			Return True

		Catch ex As Exception

			Utility.LogRecord(ex, Login.Utente)
			Return False

		End Try

	End Function
#End Region

#Region " Ordina righe Ddt Fornitore "
	''' <summary>
	''' Transactional wrapper for moving a row one position up; it returns True after committing,
	''' otherwise False after rollback and logging.
	''' </summary>
	Public Function OrdinaRigheSpostaInAlto(ByVal ChiaveRiga As Int32)

		Dim DBData As New Odbc.OdbcConnection()
		Dim DBDataTran As Odbc.OdbcTransaction = Nothing

		Try
			DBData.ConnectionString = Login.DBAziendaString
			DBData.Open()

			DBDataTran = DBData.BeginTransaction

			' Check is always True if the commit is reached, because a False result is thrown
			' before it.
			Dim Check As Boolean = OrdinaRigheSpostaInAlto(DBData, DBDataTran, ChiaveRiga)
			If Not Check Then Throw New Exception("er_OrdinaRigheSpostaInAlto")

			DBDataTran.Commit()
			DBData.Close()
			Return Check

		Catch ex As Exception

			If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
			Utility.LogRecord(ex, Login.Utente)
			Return False

		Finally

			If DBData.State <> ConnectionState.Closed Then DBData.Close()

		End Try

	End Function
	''' <summary>
	''' Swaps NUMERORIGA between the row and the row just above it in the same DDT (same CHIAVEDDT).
	''' For example, the row numbered 3 gets 2, and the row that was numbered 2 gets 3. Works in the
	''' caller's transaction: both updates must report 1, or the method returns False and leaves the
	''' rollback to the caller.
	''' </summary>
	Public Function OrdinaRigheSpostaInAlto(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRiga As Int32)
		Try
			Dim objRigaDDTFornitore As RigaDDT = RecuperaRigaDDTFornitore(DBdata, DBdataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
			If objRigaDDTFornitore.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaDDTFornitore")

			Dim ChiaveOld As Integer = 0
			' The neighbour is found by its number rather than by sorting, so the swap relies on
			' row numbers within a DDT being consecutive.
			Dim SQLString As String = "SELECT CHIAVE FROM dt_ddtfor_rows WHERE CHIAVEDDT=" & objRigaDDTFornitore.ChiaveDDT & " AND NUMERORIGA=" & objRigaDDTFornitore.NumeroRiga - 1
			Dim SQLCommand As New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
			Dim ris As Object = SQLCommand.ExecuteScalar()
			' When no row has that number, ris is Nothing or DBNull and ChiaveOld stays 0. The
			' second update then targets CHIAVE=0 and succeeds only if SetFlag returns 1 for it.
			If ris Is Nothing = False AndAlso ris Is DBNull.Value = False Then
				ChiaveOld = Integer.Parse(ris)
			End If

			'aggiorno la riga padre.
			Const NOMECAMPO As String = "NUMERORIGA"
			' The moved row is renumbered first; its old number is still held in
			' objRigaDDTFornitore.NumeroRiga and is given to the neighbour afterwards.
			Dim Numeroriga As Integer = objRigaDDTFornitore.NumeroRiga - 1
			Dim KeyValue As New Collections.Specialized.StringCollection
			KeyValue.Add("CHIAVE=" & objRigaDDTFornitore.Chiave)
			Dim rit As Integer = Utility.SetFlag(DBdata, DBdataTran, "dt_ddtfor_rows", Numeroriga, NOMECAMPO, KeyValue)
			If Not rit = 1 Then Throw New Exception("er_OrdinaRigheSpostaInAlto")
			'aggiorno la riga figlio.
			KeyValue = New Collections.Specialized.StringCollection
			KeyValue.Add("CHIAVE=" & ChiaveOld)
			rit = Utility.SetFlag(DBdata, DBdataTran, "dt_ddtfor_rows", objRigaDDTFornitore.NumeroRiga, NOMECAMPO, KeyValue)
			If Not rit = 1 Then Throw New Exception("er_OrdinaRigheSpostaInAlto")

			Return True
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try
	End Function
	''' <summary>
	''' Transactional wrapper for moving a row one position down, built the same way as the upward
	''' move.
	''' </summary>
	Public Function OrdinaRigheSpostaInBasso(ByVal ChiaveRiga As Int32)

		Dim DBData As New Odbc.OdbcConnection()
		Dim DBDataTran As Odbc.OdbcTransaction = Nothing

		Try
			DBData.ConnectionString = Login.DBAziendaString
			DBData.Open()

			DBDataTran = DBData.BeginTransaction

			Dim Check As Boolean = OrdinaRigheSpostaInBasso(DBData, DBDataTran, ChiaveRiga)
			If Not Check Then Throw New Exception("er_OrdinaRigheSpostaInBasso")

			DBDataTran.Commit()

			DBData.Close()

			Return Check

		Catch ex As Exception
			If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
			Utility.LogRecord(ex, Login.Utente)
			Return False

		Finally

			If DBData.State <> ConnectionState.Closed Then DBData.Close()

		End Try

	End Function
	''' <summary>
	''' Mirror of the upward move: the row numbered n gets n+1, and the row that had n+1 in the same
	''' CHIAVEDDT gets n. For example, row 3 becomes 4 and the old row 4 becomes 3, with the same
	''' requirement that both SetFlag calls return 1.
	''' </summary>
	Public Function OrdinaRigheSpostaInBasso(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRiga As Int32)
		Try
			Dim objRigaDDTFornitore As RigaDDT = RecuperaRigaDDTFornitore(DBdata, DBdataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
			If objRigaDDTFornitore.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaDDTFornitore")

			Dim ChiaveOld As Integer = 0
			' Same lookup as the upward move but with +1; a missing neighbour leaves ChiaveOld at
			' 0.
			Dim SQLString As String = "SELECT CHIAVE FROM dt_ddtfor_rows WHERE CHIAVEDDT=" & objRigaDDTFornitore.ChiaveDDT & " AND NUMERORIGA=" & objRigaDDTFornitore.NumeroRiga + 1
			Dim SQLCommand As New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
			Dim ris As Object = SQLCommand.ExecuteScalar()
			If Not ris Is Nothing AndAlso Not ris Is DBNull.Value Then
				ChiaveOld = Integer.Parse(ris)
			End If
			'aggiorno la riga padre.
			Const NOMECAMPO As String = "NUMERORIGA"
			Dim Numeroriga As Integer = objRigaDDTFornitore.NumeroRiga + 1
			Dim KeyValue As New Collections.Specialized.StringCollection
			KeyValue.Add("CHIAVE=" & objRigaDDTFornitore.Chiave)
			Dim rit As Integer = Utility.SetFlag(DBdata, DBdataTran, "dt_ddtfor_rows", Numeroriga, NOMECAMPO, KeyValue)
			If Not rit = 1 Then Throw New Exception("er_OrdinaRigheSpostaInBasso")
			'aggiorno la riga figlio.
			KeyValue = New Collections.Specialized.StringCollection
			KeyValue.Add("CHIAVE=" & ChiaveOld)
			rit = Utility.SetFlag(DBdata, DBdataTran, "dt_ddtfor_rows", objRigaDDTFornitore.NumeroRiga, NOMECAMPO, KeyValue)
			If Not rit = 1 Then Throw New Exception("er_OrdinaRigheSpostaInBasso")


			Return True
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try
	End Function
#End Region

#Region " Note "

#Region " Inserimento "
	''' <summary>
	''' Transactional wrapper that adds a note to a DDT row and commits only if the insert succeeds.
	''' </summary>
	Public Function InserisciNotaRigaDDT(ByVal ChiaveRiga As Int32, ByVal Nota As String) As Boolean
		Dim DBData As New Odbc.OdbcConnection()
		Dim DBDataTran As Odbc.OdbcTransaction = Nothing
		Try

			' Apro la connessione
			DBData.ConnectionString = Login.DBAziendaString
			DBData.Open()

			' Inizio la transazione
			DBDataTran = DBData.BeginTransaction

			Dim Check As Boolean = InserisciNotaRigaDDT(DBData, DBDataTran, ChiaveRiga, Nota)
			If Not Check Then Throw New Exception("er_InserisciNotaRigaDDT")

			' Rendo effettive le modifiche
			DBDataTran.Commit()
			DBData.Close()

			Return True

		Catch ex As Exception
			If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
			Utility.LogRecord(ex, Login.Utente)
			Return False

		Finally

			If DBData.State <> ConnectionState.Closed Then DBData.Close()

		End Try

	End Function
	''' <summary>
	''' Adds a note to dt_ddtfor_rows_note, linked through CHIAVERIGA to the given row, using the
	''' caller's connection and transaction.
	''' </summary>
	Public Function InserisciNotaRigaDDT(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRiga As Int32, ByVal Nota As String) As Boolean

		Try

			Dim objFunzioniCommenti As New FunzioniCommenti(Login)


			Dim cmpnChiaveData As New Hashtable

			cmpnChiaveData.Add("CHIAVERIGA", ChiaveRiga)

			' A result of zero or less is treated as a failed insert; the remaining arguments are
			' fixed values passed to FunzioniCommenti.
			Dim Ris As Integer = objFunzioniCommenti.InserisciNuovoCommento(DBdata, DBdataTran, "dt_ddtfor_rows_note", cmpnChiaveData, Nota, True, "", False, "", False)
			If Ris <= 0 Then Throw New Exception("er_InserisciNuovoCommento")

			Return True

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False

		End Try


	End Function
#End Region

#Region " Modifica "
	''' <summary>
	''' Transactional wrapper around the note update below.
	''' </summary>
	Public Function ModificaNotaRigaDDT(ByVal ChiaveNota As Int32, ByVal Nota As String) As Boolean
		Dim DBData As New Odbc.OdbcConnection()
		Dim DBDataTran As Odbc.OdbcTransaction = Nothing
		Try

			' Apro la connessione
			DBData.ConnectionString = Login.DBAziendaString
			DBData.Open()

			' Inizio la transazione
			DBDataTran = DBData.BeginTransaction

			Dim Check As Boolean = ModificaNotaRigaDDT(DBData, DBDataTran, ChiaveNota, Nota)
			If Not Check Then Throw New Exception("er_ModificaNotaRigaDDT")

			' Rendo effettive le modifiche
			DBDataTran.Commit()
			DBData.Close()

			Return True

		Catch ex As Exception
			If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
			Utility.LogRecord(ex, Login.Utente)
			Return False

		Finally

			If DBData.State <> ConnectionState.Closed Then DBData.Close()

		End Try

	End Function
	Public Function ModificaNotaRigaDDT(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveNota As Int32, ByVal Nota As String) As Boolean

		Try

			Dim objFunzioniCommenti As New FunzioniCommenti(Login)

			' The note is addressed by its own key in dt_ddtfor_rows_note, not by the row key. A
			' False result becomes an exception, so the method logs it and returns False.
			Dim check As Boolean = objFunzioniCommenti.ModificaCommento(DBdata, DBdataTran, "dt_ddtfor_rows_note", ChiaveNota, Nota, Nothing, False, True)
			If Not check Then Throw New Exception("er_ModificaCommento")

			Return True

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False

		End Try


	End Function
#End Region

#Region " Elimina "
	''' <summary>
	''' Transactional wrapper around the note deletion below.
	''' </summary>
	Public Function EliminaNotaRigaDDT(ByVal ChiaveNota As Int32) As Boolean
		Dim DBData As New Odbc.OdbcConnection()
		Dim DBDataTran As Odbc.OdbcTransaction = Nothing
		Try

			' Apro la connessione
			DBData.ConnectionString = Login.DBAziendaString
			DBData.Open()

			' Inizio la transazione
			DBDataTran = DBData.BeginTransaction

			Dim Check As Boolean = EliminaNotaRigaDDT(DBData, DBDataTran, ChiaveNota)
			If Not Check Then Throw New Exception("er_EliminaNotaRigaDDT")

			' Rendo effettive le modifiche
			DBDataTran.Commit()
			DBData.Close()

			Return True

		Catch ex As Exception
			If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
			Utility.LogRecord(ex, Login.Utente)
			Return False

		Finally

			If DBData.State <> ConnectionState.Closed Then DBData.Close()

		End Try

	End Function
	Public Function EliminaNotaRigaDDT(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveNota As Int32) As Boolean

		Try

			Dim objFunzioniCommenti As New FunzioniCommenti(Login)

			Dim KeyValue As New Collections.Specialized.StringCollection
			KeyValue.Add("CHIAVE=" & ChiaveNota)

			' Deletion is filtered only by CHIAVE=ChiaveNota, so the call targets the note with
			' that key.
			Dim check As Boolean = objFunzioniCommenti.EliminaCommento(DBdata, DBdataTran, "dt_ddtfor_rows_note", KeyValue)
			If Not check Then Throw New Exception("er_EliminaCommento")

			Return True

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False

		End Try


	End Function
#End Region

#Region " Preleva "
	''' <summary>
	''' Restituisce la lista delle note della riga
	''' </summary>
	''' <param name="ChiaveRiga">Chiave della riga</param>
	''' <returns>L’istanza della classe con le informazioni richieste su null in caso di errore</returns>
	Public Function PrelevaNoteRigaDDT(ByVal ChiaveRiga As Int32, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As ArrayList
		' Opens its own connection and reads without a transaction; returns Nothing on failure.
		Dim DBData As New Odbc.OdbcConnection()

		Try

			DBData.ConnectionString = Login.DBAziendaString
			DBData.Open()

			Dim ItemRow As ArrayList = PrelevaNoteRigaDDT(DBData, Nothing, ChiaveRiga, ModalitaRestituzione)
			DBData.Close()

			Return ItemRow

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		Finally
			If DBData.State <> ConnectionState.Closed Then DBData.Close()

		End Try
	End Function
	''' <summary>
	''' Restituisce la lista delle note della riga
	''' </summary>
	''' <param name="DBData">Oggetto per la gestione della connessione</param>
	''' <param name="ChiaveRiga">Chiave della riga</param>
	''' <returns>L’istanza della classe con le informazioni richieste su null in caso di errore</returns>
	Public Function PrelevaNoteRigaDDT(ByRef DBData As Odbc.OdbcConnection, ByVal ChiaveRiga As Int32, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As ArrayList
		' For callers that already hold an open connection: forwards the call with Nothing as the
		' transaction.
		Try

			Dim ItemRow As ArrayList = PrelevaNoteRigaDDT(DBData, Nothing, ChiaveRiga, ModalitaRestituzione)
			Return ItemRow
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Restituisce la lista delle note della riga
	''' </summary>
	''' <param name="DBData">Oggetto per la gestione della connessione</param>
	''' <param name="DBDataTran">Eventuale gestione della transazione</param>
	''' <param name="ChiaveRiga">Chiave della riga</param>
	''' <returns>L’istanza della classe con le informazioni richieste su null in caso di errore</returns>
	Public Function PrelevaNoteRigaDDT(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveRiga As Int32, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As ArrayList
		' All three PrelevaNoteRigaDDT overloads end here. The row's notes are read from
		' dt_ddtfor_rows_note, filtered by CHIAVERIGA=ChiaveRiga, in the requested
		' ModalitaRestituzione (Html by default).
		Try
			Dim ItemRow As New ArrayList

			Dim objFunzioniCommenti As New FunzioniCommenti(Login)
			Dim WhereInClause As New Collections.Specialized.StringCollection
			WhereInClause.Add("CHIAVERIGA=" & ChiaveRiga)
			' Elenco delle note della riga
			ItemRow = objFunzioniCommenti.PrelevaNote(DBData, DBDataTran, "dt_ddtfor_rows_note", ModalitaRestituzione, WhereInClause, Nothing, True, "", "")
			Return ItemRow
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		End Try
	End Function
	''' <summary>
	''' Preleva la nota dalla tabella riga
	''' </summary>
	''' <param name="ChiaveNota">Chiave della nota</param>
	''' <returns>L’istanza della classe con le informazioni richieste oppure il valore nullo in caso di errore</returns>
	Public Function RecuperaNotaRigaDDT(ByVal ChiaveNota As Int32, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
		' Same chain as PrelevaNoteRigaDDT but for a single note: it opens its own connection,
		' then calls the connection-only overload, which calls the one taking a transaction.
		Dim DBData As New Odbc.OdbcConnection()

		Try

			DBData.ConnectionString = Login.DBAziendaString
			DBData.Open()
			Dim objNota As FunzioniCommenti.Nota = RecuperaNotaRigaDDT(DBData, ChiaveNota, ModalitaRestituzione)

			DBData.Close()

			Return objNota

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing

		Finally

			If DBData.State <> ConnectionState.Closed Then DBData.Close()

		End Try
	End Function
	''' <summary>
	''' Preleva la nota dalla tabella riga
	''' </summary>
	''' <param name="DBData">Oggetto per la gestione della connessione</param>
	''' <param name="ChiaveNota">Chiave della nota</param>
	''' <returns>L’istanza della classe con le informazioni richieste oppure il valore nullo in caso di errore</returns>
	Public Function RecuperaNotaRigaDDT(ByRef DBData As Odbc.OdbcConnection, ByVal ChiaveNota As Int32, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
		Try

			Dim objNota As FunzioniCommenti.Nota = RecuperaNotaRigaDDT(DBData, Nothing, ChiaveNota, ModalitaRestituzione)
			Return objNota

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing

		End Try
	End Function

	''' <summary>
	''' Preleva la nota dalla tabella riga
	''' </summary>
	''' <param name="DBData">Oggetto per la gestione della connessione</param>
	''' <param name="DBDataTran">Eventuale gestione della transazione</param>
	''' <param name="ChiaveNota">Chiave della nota</param>
	''' <returns>L’istanza della classe con le informazioni richieste oppure il valore nullo in caso di errore</returns>
	Public Function RecuperaNotaRigaDDT(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveNota As Int32, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
		' Reads one note filtered by CHIAVE=ChiaveNota, passing the empty campiDatabase collection
		' as it stands to FunzioniCommenti.PrelevaNota. Returns Nothing after logging if the read
		' throws.
		Try

			Dim objFunzioniCommenti As New FunzioniCommenti(Login)
			Dim WhereClause As New Collections.Specialized.StringCollection
			WhereClause.Add("CHIAVE=" & ChiaveNota)
			Dim campiDatabase As New Collections.Specialized.StringCollection

			Dim objNota As FunzioniCommenti.Nota = objFunzioniCommenti.PrelevaNota(DBData, DBDataTran, "dt_ddtfor_rows_note", ModalitaRestituzione, WhereClause, campiDatabase, True, Nothing)
			Return objNota
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing

		End Try
	End Function
#End Region

#End Region

End Class
