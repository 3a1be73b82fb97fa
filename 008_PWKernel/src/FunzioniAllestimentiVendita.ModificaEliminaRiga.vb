' Keeps rows of the dt_allven_rows table. It can insert a row inside a caller's transaction, stamp
' a row with delivery-note references, recount its packages from its packaging components, and
' delete a row with its dependent records while reversing its effect on stock, the linked sales
' order line and, optionally, the header. Most public operations come as overloads: the one taking
' only keys opens a connection on Login.DBAziendaString, begins a transaction, delegates to the
' overload that takes that connection and transaction, and commits only when it returns True,
' rolling back otherwise. Inner overloads catch their own errors, log them and return False (or
' -1), leaving commit or rollback to whoever owns the transaction. Deletion also needs a second
' open connection, which is handed through to pick removal.
Imports System.Data.Odbc

Partial Public Class FunzioniAllestimentiVendita


#Region "GESTIONE RECORD: dt_allven_rows"

	''' <summary>
	''' Builds one INSERT whose CHIAVE and ORDINAMENTO are computed inside the statement as MAX+1
	''' subqueries, with COALESCE giving 1 when nothing exists yet. For example, if the table's
	''' highest CHIAVE is 41 the row gets 42, and the first row of a new ChiaveAllestimento gets
	''' ORDINAMENTO 1. The new key is then read back by session rather than returned by the INSERT.
	''' The caller must supply an open connection, and the transaction it passes is the one both
	''' statements run in.
	''' </summary>
	Private Function InserisciRigaAllestimento_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveAllestimento As String, ByVal NumeroAllestimento As String, ByVal DataAllestimento As Integer, ByVal CausaleVendita As String, ByVal Magazzino As String, ByVal Intestatario As String, ByVal ClienteFatturazione As String, ByVal Valuta As String, ByVal DataConsegnaRichiesta As Integer, ByVal TipoProdotto As String, ByVal TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo, _
		ByVal Prodotto As String, ByVal UnitaMisura As String, ByVal Quantita As Double, ByVal Prezzo As Double, ByVal Sconto1 As Double, ByVal Sconto2 As Double, ByVal Sconto3 As Double, ByVal Sconto4 As Double, ByVal Sconto5 As Double, ByVal Sconto6 As Double, ByVal Sconto7 As Double, ByVal Sconto8 As Double, ByVal Sconto9 As Decimal, ByVal ScontoNC As Decimal, ByVal Riferimenti As String, ByVal DataRiferimenti As Integer, ByVal ChiavePadre As String,
		ByVal ChiaveOrdineVendita As Integer, ByVal ChiaveRigaOrdineVendita As Integer, ByVal CodiceIva As String, ByVal PesoInKG As Decimal, ByVal Colli As Decimal, ByVal Capozona As String, ByVal ProvvigioneCapozona As Decimal, ByVal Agente As String, ByVal ProvvigioneAgente As Decimal, ByVal Negozio As String, ByVal ProvvigioneNegozio As Decimal, ByVal Promozione As Integer, ByVal DistintaBase As String, ByVal Coupon As Integer, ByVal Omaggio As Boolean, ByVal DescProdotto As String, ByVal TipoConfezione As TipoConfezione, ByVal KKit As Integer, ByVal Commessa As String, ByVal UMVendita As String, ByVal QuantitaVendita As Decimal, ByVal PrezzoVendita As Decimal, ByVal VaTot As Decimal, ByVal VaTotVa As Decimal) As Integer
		' ritorna = -1 se ci sono stati errori bloccanti
		' ritorna = 0 se tutto ok, ma record non trovato
		' altrimenti ritorna il numero di chiave inserito
		Dim Ritorna As Integer
		' Declared outside the Try so the Catch block can log the exact SQL that failed.
		Dim StrSQL As String = ""

		Try


			' Opening-receipt and descriptive rows are always stored with quantity 1, overriding
			' whatever the caller passed.
			If TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.AprimentoScontrino OrElse TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Descrittiva Then
				Quantita = 1
			End If

			' The column list and the VALUES list below are matched purely by position, so adding
			' or moving a column means editing both in the same place.
			StrSQL = "INSERT INTO dt_allven_rows (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,"
			StrSQL &= "CHIAVEALLESTIMENTO,NUMEROALLESTIMENTO,DATAALLESTIMENTO,TIPOPRODOTTO,ELEMENTO,CLIENTEFATTURAZIONE,VALUTA,"
			StrSQL &= "DATACREAZIONERIGA,CAUSALE,MAGAZZINO,DATACONSEGNARICHIESTA,CODICEARTICOLO,DESCRIZIONEARTICOLO,TIPORIGA,"
			StrSQL &= "UM,QUANTITA,PREZZO,SCONTO1,SCONTO2,SCONTO3,SCONTO4,SCONTO5,SCONTO6,SCONTO7,SCONTO8,SCONTO9,SCONTONC,"
			StrSQL &= "RIFERIMENTICLIENTE,DATARIFERIMENTICLIENTE,CHIAVEPADRE,ORDINAMENTO,CODICEIVA,CHIAVEORDINE,CHIAVERIGAORDINE,PESO,COLLI,"
			StrSQL &= "CAPOZONA,PROVVIGIONECAPOZONA,AGENTE,PROVVIGIONEAGENTE,NEGOZIO,PROVVIGIONENEGOZIO,PROMOZIONE,DISTINTABASE,COUPON,OMAGGIO,TIPOCONFEZIONE,KKIT,COMMESSA,"
			StrSQL &= "UMVEN,QTAVEN,PRZVEN,VATOT,VATOTVA)"

			' USERINUSE is set to the current SessionID; the key lookup after the insert depends
			' on it. Numbers are rounded to 6 decimals and any comma is swapped for a dot, so a
			' comma-separator culture turning 12.5 into "12,5" still yields the literal 12.5.
			' PesoInKG and Colli are not rounded. DATACREAZIONERIGA is today's date as a yyyyMMdd
			' integer. Commessa and UMVendita are joined with "" and trimmed, so Nothing becomes
			' an empty string. Six values are left as ? markers for binding.
			StrSQL = StrSQL & " VALUES(" & _
			"0" & "," & _
			"'" & Login.SessionID & "'" & "," & _
			"''" & "," & _
			"CURRENT_TIMESTAMP" & "," & _
			"'" & Login.Utente & "'" & "," & _
			"'" & Login.ApplicazioneDelTab & "'" & "," & _
			"'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.ApoN) & "'" & "," & _
			"''" & "," & _
			"(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_allven_rows AS NEWK)" & "," & _
			"?" & "," & _
			"?" & "," & _
			DataAllestimento & "," & _
			"'" & Utility.ValidateString(TipoProdotto, TelnoVan.TelnoVan.MatchType.ApoN) & "'" & "," & _
			"'" & Utility.ValidateString(Intestatario, TelnoVan.TelnoVan.MatchType.ApoN) & "'" & "," & _
			"'" & Utility.ValidateString(ClienteFatturazione, TelnoVan.TelnoVan.MatchType.ApoN) & "'" & "," & _
			"'" & Utility.ValidateString(Valuta, TelnoVan.TelnoVan.MatchType.ApoN) & "'" & "," & _
			DateTime.Now.ToString("yyyyMMdd") & "," & _
			"'" & Utility.ValidateString(CausaleVendita, TelnoVan.TelnoVan.MatchType.ApoN) & "'" & "," & _
			"'" & Utility.ValidateString(Magazzino, TelnoVan.TelnoVan.MatchType.ApoN) & "'" & "," & _
			DataConsegnaRichiesta & "," & _
			"'" & Utility.ValidateString(Prodotto, TelnoVan.TelnoVan.MatchType.ApoN) & "'" & "," & _
			"'" & Utility.ValidateString(DescProdotto, TelnoVan.TelnoVan.MatchType.ApoN) & "'" & "," & _
			"'" & CStr(TipoRiga) & "'" & "," & _
			"'" & Utility.ValidateString(UnitaMisura, TelnoVan.TelnoVan.MatchType.ApoN) & "'" & "," & _
			Math.Round(Quantita, 6).ToString.Replace(",", ".") & "," & _
			Math.Round(Prezzo, 6).ToString.Replace(",", ".") & "," & _
			Math.Round(Sconto1, 6).ToString.Replace(",", ".") & "," & _
			Math.Round(Sconto2, 6).ToString.Replace(",", ".") & "," & _
			Math.Round(Sconto3, 6).ToString.Replace(",", ".") & "," & _
			Math.Round(Sconto4, 6).ToString.Replace(",", ".") & "," & _
			Math.Round(Sconto5, 6).ToString.Replace(",", ".") & "," & _
			Math.Round(Sconto6, 6).ToString.Replace(",", ".") & "," & _
			Math.Round(Sconto7, 6).ToString.Replace(",", ".") & "," & _
			Math.Round(Sconto8, 6).ToString.Replace(",", ".") & "," & _
			Math.Round(Sconto9, 6).ToString.Replace(",", ".") & "," & _
			Math.Round(ScontoNC, 6).ToString.Replace(",", ".") & "," & _
			"'" & Utility.ValidateString(Riferimenti, TelnoVan.TelnoVan.MatchType.ApoN) & "'" & "," & _
			DataRiferimenti & "," & _
			"?" & "," & _
			"(SELECT COALESCE(MAX(ORDINAMENTO)+1,1) FROM dt_allven_rows AS NEWORD WHERE CHIAVEALLESTIMENTO=?)" & "," & _
			"?" & "," & _
			ChiaveOrdineVendita & "," & _
			ChiaveRigaOrdineVendita & "," & _
				PesoInKG.ToString.Replace(",", ".") & "," & _
			Colli.ToString.Replace(",", ".") & "," & _
			"'" & Utility.ValidateString(Capozona, TelnoVan.TelnoVan.MatchType.ApoN) & "'" & "," & _
			Math.Round(ProvvigioneCapozona, 6).ToString.Replace(",", ".") & "," & _
			"'" & Utility.ValidateString(Agente, TelnoVan.TelnoVan.MatchType.ApoN) & "'" & "," & _
			Math.Round(ProvvigioneAgente, 6).ToString.Replace(",", ".") & "," & _
			"'" & Utility.ValidateString(Negozio, TelnoVan.TelnoVan.MatchType.ApoN) & "'" & "," & _
			Math.Round(ProvvigioneNegozio, 6).ToString.Replace(",", ".") & "," & _
			Promozione & "," & _
					  "?" & "," & _
			  Coupon & "," & _
				Utility.Convert_BooleanToInt(Omaggio) & "," & _
			CStr(TipoConfezione) & "," & _
			KKit & "," & _
			"'" & Utility.ValidateString((Commessa & "").Trim, TelnoVan.TelnoVan.MatchType.ApoN) & "'" & "," & _
			"'" & Utility.ValidateString((UMVendita & "").Trim, TelnoVan.TelnoVan.MatchType.ApoN) & "'" & "," & _
			Math.Round(QuantitaVendita, 6).ToString.Replace(",", ".") & "," & _
			Math.Round(PrezzoVendita, 6).ToString.Replace(",", ".") & "," & _
			Math.Round(VaTot, 6).ToString.Replace(",", ".") & "," & _
			Math.Round(VaTotVa, 6).ToString.Replace(",", ".") & ")"

			' ODBC binds ? markers by position, not by name, so these six calls must stay in the
			' order the markers appear. That order is CHIAVEALLESTIMENTO, NUMEROALLESTIMENTO,
			' CHIAVEPADRE, the ORDINAMENTO subquery's filter, CODICEIVA, then DISTINTABASE. This
			' is why ChiaveAllestimento is bound twice. Appending "" turns Nothing into an empty
			' string.
			Dim cmdCom As New OdbcCommand(StrSQL, DBdata, DBdataTran)
			cmdCom.Parameters.AddWithValue("CHIAVEALLESTIMENTO", ChiaveAllestimento & "")
			cmdCom.Parameters.AddWithValue("NUMEROALLESTIMENTO", NumeroAllestimento & "")
			cmdCom.Parameters.AddWithValue("CHIAVEPADRE", ChiavePadre & "")
			cmdCom.Parameters.AddWithValue("NEWORD_CHIAVEALLESTIMENTO", ChiaveAllestimento & "")
			cmdCom.Parameters.AddWithValue("CODICEIVA", CodiceIva & "")
			cmdCom.Parameters.AddWithValue("DISTINTABASE", DistintaBase & "")

			' Anything other than exactly one inserted row is treated as a failure and reported
			' through the Catch as -1.
			If cmdCom.ExecuteNonQuery <> 1 Then
				Throw New Exception("er_InserisciRigaAllestimento_Dati")
			Else
				Dim NuovaChiave As Integer = 0
				' Takes the highest CHIAVE carrying this session's USERINUSE. It runs on the same
				' connection and transaction, so it sees the uncommitted row just inserted.
				StrSQL = "SELECT MAX(CHIAVE) FROM dt_allven_rows WHERE USERINUSE='" & Login.SessionID & "'"
				Dim cmView As New OdbcCommand(StrSQL, DBdata, DBdataTran)
				Dim ris As String = cmView.ExecuteScalar & ""
				' An empty scalar leaves the result at 0, which matches the "not found" return
				' code.
				If ris <> "" Then NuovaChiave = Integer.Parse(ris)
				Ritorna = NuovaChiave

			End If

		Catch ex As Exception
			' Logs both the exception and the SQL text, then returns -1. There is no rollback
			' here; the transaction belongs to the caller.
			Utility.LogRecord(ex, Login.Utente)
			Utility.LogRecord("strsql", StrSQL, TelnoVan.TelnoVan.LogLevel.ErroreGrave, "PWNET")
			Ritorna = -1
		End Try

		Return Ritorna
	End Function

	''' <summary>
	''' Standalone entry point: runs the transactional overload in its own transaction, committing
	''' on True and rolling back on any failure.
	''' </summary>
	Public Function ModificaRigaAllestimentoRiferimentiDDT(ByVal Chiave As Integer, ByVal ChiaveDDT As Integer, ByVal ChiaveRigaDDT As Integer) As Boolean

		Dim DBdata As New OdbcConnection
		Dim DBdataTran As OdbcTransaction = Nothing
		Try
			DBdata.ConnectionString = Login.DBAziendaString
			DBdata.Open()
			DBdataTran = DBdata.BeginTransaction

			If Not ModificaRigaAllestimentoRiferimentiDDT(DBdata, DBdataTran, Chiave, ChiaveDDT, ChiaveRigaDDT) Then
				Throw New Exception("er_ModificaRigaAllestimentoRiferimentiDDT")
			Else
				DBdataTran.Commit()
				DBdata.Close()
				Return True
			End If

		Catch ex As Exception
			If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
			Utility.LogRecord(ex, Login.Utente)
			Return False
		Finally
			' Runs on every path; after a successful commit the connection is already closed, so
			' the state check avoids a second Close.
			If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
		End Try

	End Function

	''' <summary>
	''' Overload for callers with an open connection but no transaction. It passes Nothing, so the
	''' update runs outside any transaction.
	''' </summary>
	Public Function ModificaRigaAllestimentoRiferimentiDDT(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer, ByVal ChiaveDDT As Integer, ByVal ChiaveRigaDDT As Integer) As Boolean
		Try
			Return ModificaRigaAllestimentoRiferimentiDDT(DBdata, Nothing, Chiave, ChiaveDDT, ChiaveRigaDDT)
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try
	End Function

	''' <summary>
	''' Writes CHIAVEDDT and CHIAVERIGADDT on the row whose CHIAVE matches. The keys are integers
	''' concatenated straight into the statement.
	''' </summary>
	Public Function ModificaRigaAllestimentoRiferimentiDDT(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal ChiaveDDT As Integer, ByVal ChiaveRigaDDT As Integer) As Boolean
		Try

			Dim StrSQL As String = "UPDATE dt_allven_rows SET CHIAVEDDT=" & ChiaveDDT & ", " & _
			"CHIAVERIGADDT=" & ChiaveRigaDDT & _
			" WHERE CHIAVE=" & Chiave

			' The command is first built without a transaction and rebuilt enlisted in DBdataTran
			' only when one is supplied, which lets the Nothing overload share this code.
			Dim ImpCom As New OdbcCommand(StrSQL, DBdata)

			If Not DBdataTran Is Nothing Then
				ImpCom = New OdbcCommand(StrSQL, DBdata, DBdataTran)
			End If

			' An update touching zero rows (such as an unknown Chiave) or more than one row counts
			' as failure, and the key goes into the error text.
			If ImpCom.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaRigaAllestimentoRiferimentiDDT_" & Chiave)

			Return True

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try

	End Function


	''' <summary>
	''' Opens two connections: DBdata carries the transaction for all writes, while dbDataRead stays
	''' outside it and is passed down for pick deletion. Both are closed on success and again in
	''' Finally if still open.
	''' </summary>
	Public Function EliminaRigaAllestimento(ByVal Chiave As Integer, ByVal AggiornaTestataAllestimento As Boolean, ByVal AggiornaAvanzamentoTestataOrdine As Boolean) As Boolean

		Dim DBdata As New OdbcConnection
		Dim DBdataTran As OdbcTransaction = Nothing
		Dim dbDataRead As New OdbcConnection

		Try
			DBdata.ConnectionString = Login.DBAziendaString
			DBdata.Open()
			DBdataTran = DBdata.BeginTransaction

			dbDataRead.ConnectionString = Login.DBAziendaString
			dbDataRead.Open()

			If Not EliminaRigaAllestimento(dbDataRead, DBdata, DBdataTran, Chiave, AggiornaTestataAllestimento,
				AggiornaAvanzamentoTestataOrdine) Then
				Throw New Exception("er_EliminaRigaAllestimento_" & Chiave)
			Else
				DBdataTran.Commit()
				DBdata.Close()
				dbDataRead.Close()
				Return True
			End If

		Catch ex As Exception
			If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
			Utility.LogRecord(ex, Login.Utente)
			Return False
		Finally
			If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
			If Not dbDataRead.State = ConnectionState.Closed Then dbDataRead.Close()
		End Try
	End Function

	''' <summary>
	''' Loads the full row first, because the deletion overload needs its notes, type, warehouse,
	''' product, quantity and order links. A returned Chiave that is not above 0 is treated as the
	''' row not existing.
	''' </summary>
	Public Function EliminaRigaAllestimento(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal AggiornaTestataAllestimento As Boolean, ByVal AggiornaAvanzamentoTestataOrdine As Boolean) As Boolean

		Try

			Dim RigaAllestimentoOrigine As RigaAllestimento = RecuperaRigaAllestimentoVendita(DBdata, DBdataTran, Chiave, True, FunzioniCommenti.ModalitaRestituzioneNota.Html)

			If Not RigaAllestimentoOrigine.Chiave > 0 Then Throw New Exception("er_RecuperaRigaAllestimentoVendita_" & Chiave)

			If Not EliminaRigaAllestimento(dbDataRead, DBdata, DBdataTran, RigaAllestimentoOrigine,
				AggiornaTestataAllestimento, AggiornaAvanzamentoTestataOrdine) Then
				Throw New Exception("er_EliminaRigaAllestimento_" & RigaAllestimentoOrigine.Chiave)
			End If

			Return True

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try
	End Function

	''' <summary>
	''' Deletes in a fixed order: notes, then the row itself, then the stock adjustment, picks,
	''' packaging components, labels, order-line progress and finally the header. Any step that
	''' fails throws, so the method returns False with earlier steps already applied inside the
	''' caller's transaction, which must then be rolled back.
	''' </summary>
	Public Function EliminaRigaAllestimento(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal RigaOrigine As RigaAllestimento, ByVal AggiornaTestataAllestimento As Boolean,
											ByVal AggiornaAvanzamentoTestataOrdine As Boolean) As Boolean

		Try

			Dim Magazzini As New FunzioniMagazzino(Login)
			Dim FunzioniOrdini As New FunzioniOrdiniVendita(Login)

			If Not RigaOrigine.ListaNote Is Nothing Then
				For Each N As FunzioniCommenti.Nota In RigaOrigine.ListaNote
					If Not EliminaNotaRigaAllestimento(DBdata, DBdataTran, CInt(N.Chiave)) Then
						Throw New Exception("er_EliminaNotaRigaAllestimento_" & N.Chiave)
					End If
				Next
			End If


			' cancelllo riga allestimento
			Dim FiltraturaRecord As New Collections.Specialized.StringCollection From {
				"CHIAVE=" & RigaOrigine.Chiave
			}
			' The delete must report exactly one row; zero means the row was already gone and
			' aborts the whole sequence.
			If Utility.DeleteRecord(DBdata, DBdataTran, "dt_allven_rows", FiltraturaRecord, True) <> 1 Then
				Throw New Exception("er_EliminaRigaAllestimento")
			End If

			' Only Normale rows moved stock, so only they are reversed. The row's quantity is
			' subtracted from the in-allestimento stock of its warehouse and product; a row of 5
			' posts -5.
			If RigaOrigine.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Normale Then
				If Not Magazzini.AggiornaGiacenzaProdotto(DBdata, DBdataTran, RigaOrigine.Magazzino, RigaOrigine.Prodotto,
					-RigaOrigine.Quantita, FunzioniMagazzino.TipologiaGiacenza.InAllestimento, False, 0) Then
					Throw New Exception("impossibile aggiornare quantita in allestimento sul magazzino")
				End If
			End If

			Dim Prelievi As New FunzioniControlloQualita(Login)
			' Finds picks pointing at this row in its warehouse. Each one is removed with both the
			' read connection and the transactional connection.
			Dim ListaPrelievi As ArrayList = Prelievi.RecuperaPrelievi(DBdata, DBdataTran,
				FunzioniControlloQualita.TipoDestinazionePrelievo.RigaAllestimento, RigaOrigine.Chiave, RigaOrigine.Magazzino, 0)
			For Each pre As FunzioniControlloQualita.Prelievo In ListaPrelievi
				If Not Prelievi.EliminaPrelievo(dbDataRead, DBdata, DBdataTran, pre.Chiave, True) Then
					Throw New Exception("er_EliminaPrelievo")
				End If
			Next

			' Each packaging component recorded for the row is removed one by one. Any failure
			' aborts the deletion.
			Dim ListaImballi As ArrayList = RecuperaImballiRigaAllestimento(DBdata, DBdataTran, RigaOrigine.Chiave)
			For Each im As ImballoRigaAllestimento In ListaImballi
				If Not EliminaComponenteImballoRigaAllestimento(DBdata, DBdataTran, im.Chiave) Then
					Throw New Exception("er_EliminaComponenteImballoRigaAllestimento")
				End If
			Next

			' gestione etichette collegate
			Dim Etichette As New FunzioniEtichette(Login)
			' Labels are looked up by reference type AllestimentiVendita and this row's key, then
			' deleted individually.
			Dim ListaEtichette As ArrayList = Etichette.RecuperaEtichette_DaRiferimento(DBdata, DBdataTran, FunzioniEtichette.TipoRiferimento.AllestimentiVendita, RigaOrigine.Chiave)
			For Each eti As FunzioniEtichette.Etichetta In ListaEtichette
				If Not Etichette.EliminaEtichetta(DBdata, DBdataTran, eti.Chiave) Then
					Throw New Exception("er_EliminaEtichetta")
				End If
			Next

			' verifico legami ordine collegato
			If RigaOrigine.ChiaveRigaOrdine > 0 Then
				If Not FunzioniOrdini.aggAvanzAllestRigaOrdVen(DBdata, DBdataTran, RigaOrigine.ChiaveRigaOrdine,
					AggiornaAvanzamentoTestataOrdine) Then
					Throw New Exception("er_aggAvanzAllestRigaOrdVen_" & RigaOrigine.ChiaveRigaOrdine)
				End If
			End If

			' The header is refreshed last, after every dependent record is gone, and only when
			' the caller asks for it.
			If AggiornaTestataAllestimento Then
				If Not AggiornaTestataAllestimentoVendita(DBdata, DBdataTran, RigaOrigine.ChiaveAllestimento,
					True, True, True) Then
					Throw New Exception("er_AggiornaTestataAllestimentoVendita")
				End If
			End If

			Return True

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try
	End Function

	''' <summary>
	''' Standalone entry point that recounts packages for one row in its own transaction.
	''' </summary>
	Public Function AggiornaColliRigaAllestimento(ByVal ChiaveRigaAllestimento As Integer) As Boolean
		Dim DBdata As New OdbcConnection
		Dim DBdataTran As OdbcTransaction = Nothing
		Try
			DBdata.ConnectionString = Login.DBAziendaString
			DBdata.Open()
			DBdataTran = DBdata.BeginTransaction

			If Not AggiornaColliRigaAllestimento(DBdata, DBdataTran, ChiaveRigaAllestimento) Then
				Throw New Exception("er_AggiornaColliRigaAllestimento")
			Else
				DBdataTran.Commit()
				DBdata.Close()
				Return True
			End If

		Catch ex As Exception
			If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
			Utility.LogRecord(ex, Login.Utente)
			Return False
		Finally
			If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
		End Try
	End Function


	''' <summary>
	''' Sets COLLI to the sum of QuantitaImballi over the row's components that have a non-blank
	''' code and are of type Esterno. For example, external components of 3 and 2 plus an internal
	''' one of 10 give 5. A row with no qualifying components gets 0.
	''' </summary>
	Public Function AggiornaColliRigaAllestimento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaAllestimento As Integer) As Boolean
		Try

			Dim ColliAggregati As Integer = 0
			Dim ImballiDellaRiga As ArrayList = RecuperaImballiRigaAllestimento(DBdata, DBdataTran, ChiaveRigaAllestimento)
			For Each im As ImballoRigaAllestimento In ImballiDellaRiga
				If (im.CodiceComponente & "").Trim <> "" Then


					If im.TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.Esterno Then
						ColliAggregati += im.QuantitaImballi
					End If

				End If
			Next

			Dim FiltraturaRecord As New Collections.Specialized.StringCollection From {
				"CHIAVE=" & ChiaveRigaAllestimento
			}
			' SetFlag must report exactly one updated row; otherwise the recount fails and nothing
			' is committed by the wrapper.
			If Utility.SetFlag(DBdata, DBdataTran, "dt_allven_rows", ColliAggregati, "COLLI", FiltraturaRecord) <> 1 Then
				Throw New Exception("er_COLLI")
			End If

			Return True

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try
	End Function

	''' <summary>
	''' Standalone entry point that changes quantity, sale quantity and prices in its own
	''' transaction, committing only when the transactional overload returns True.
	''' AggiornaTestataAllestimento and aggFlagStampato are passed through unchanged.
	''' </summary>
	Public Function ModificaQuantitaRigaAllestimento(ByVal ChiaveRigaAllestimento As Integer, ByVal Quantita As Decimal, ByVal AggiornaTestataAllestimento As Boolean, ByVal aggFlagStampato As Boolean, ByVal QuantitaVendita As Decimal, ByVal Prezzo As Decimal, ByVal PrezzoVendita As Decimal) As Boolean
		Dim DBdata As New OdbcConnection
		Dim DBdataTran As OdbcTransaction = Nothing
		Try
			DBdata.ConnectionString = Login.DBAziendaString
			DBdata.Open()
			DBdataTran = DBdata.BeginTransaction

			If Not ModificaQuantitaRigaAllestimento(DBdata, DBdataTran, ChiaveRigaAllestimento, Quantita, AggiornaTestataAllestimento, aggFlagStampato, QuantitaVendita, Prezzo, PrezzoVendita) Then
				Throw New Exception("er_ModificaQuantitaRigaAllestimento")
			Else
				DBdataTran.Commit()
				DBdata.Close()
				Return True
			End If


		Catch ex As Exception
			If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
			Utility.LogRecord(ex, Login.Utente)
			Return False
		Finally
			If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
		End Try
	End Function


#End Region

End Class
