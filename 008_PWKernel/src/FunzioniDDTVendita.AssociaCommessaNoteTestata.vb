' Works out discounted prices for sales DDT rows, totals the package count of a row, rewrites
' customer references and job codes on DDT rows, and reads and inserts DDT header notes. Most
' operations come in layers: an outer overload opens its own connection from
' Login.DBAziendaString, usually begins a transaction, delegates to the overload that takes a
' connection and transaction, then commits or rolls back. Callers that already hold a connection
' and transaction call the inner overload directly, so several steps can share one commit.
' Failures are logged through Utility.LogRecord and reported as False, Nothing or a zero price
' instead of being rethrown.
Imports System.Data.Odbc


Partial Public Class FunzioniDDTVendita

#Region "Gestione Prezzi"
	''' <summary>
	''' Opens a connection just for this read, with no transaction. If anything fails, the exception
	''' is logged and control falls off the end of the function, so the caller gets the Decimal
	''' default 0.
	''' </summary>
	Function CalcolaPrezzoScontatoRigaDDT(ByVal ChiaveRigaDDT As Integer) As Decimal
		Dim cn As New OdbcConnection
		Try
			' Apro la connessione col database Aziendale
			cn.ConnectionString = Login.DBAziendaString
			cn.Open()

			' Calcolo il prezzo scontato della riga
			Dim PrezzoScontato As Decimal = CalcolaPrezzoScontatoRigaDDT(cn, Nothing, ChiaveRigaDDT)

			' Chiudo la connessione col database
			cn.Close()

			Return PrezzoScontato

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
		Finally
			' Runs on both the success and the failure path, so the connection is never left open.
			If cn.State <> ConnectionState.Closed Then cn.Close()
		End Try

	End Function
	''' <summary>
	''' Uses the caller's connection without a transaction. Unlike the next overload, it does not
	''' check the row key before computing, so a row that was not found goes straight into the price
	''' calculation.
	''' </summary>
	Function CalcolaPrezzoScontatoRigaDDT(ByRef DBdata As OdbcConnection, ByVal ChiaveRigaDDT As Integer) As Decimal
		Dim RigaDDT As RigaDDT
		Try
			' Recupero la riga del DDT
			RigaDDT = RecuperaRigaDDTVendita(DBdata, Nothing, ChiaveRigaDDT, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
			' E poi calcolo il prezzo scontato
			Return CalcolaPrezzoScontatoRigaDDT(RigaDDT)

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
		End Try
	End Function
	''' <summary>
	''' Reads the row inside the caller's transaction, so it sees that transaction's uncommitted
	''' changes. A failed lookup is logged and yields 0, not an error.
	''' </summary>
	Function CalcolaPrezzoScontatoRigaDDT(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaDDT As Integer) As Decimal
		Dim RigaDDT As RigaDDT
		Try
			' Recupero la riga del DDT
			RigaDDT = RecuperaRigaDDTVendita(DBdata, DBdataTran, ChiaveRigaDDT, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
			' A key of zero or less is taken as "row not found" and raised as an error. The price
			' is therefore not computed from an empty row.
			If RigaDDT.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaDDTVendita")
			' E poi calcolo il prezzo scontato
			Return CalcolaPrezzoScontatoRigaDDT(RigaDDT)

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
		End Try
	End Function
	''' <summary>
	''' Pulls the list price, the nine discount percentages and the free-item flag off the row and
	''' hands them to the arithmetic overload.
	''' </summary>
	Function CalcolaPrezzoScontatoRigaDDT(ByVal RigaDDT As RigaDDT) As Decimal
		Try
			' Calcolo il prezzo scontato richiamando la funzione che calcola scontando uno a uno
			' ottenendo così il prezzo scontato della riga
			Return CalcolaPrezzoScontatoRigaDDT(RigaDDT.PrezzoVendita, RigaDDT.Sconto1, RigaDDT.Sconto2, RigaDDT.Sconto3, RigaDDT.Sconto4, RigaDDT.Sconto5, RigaDDT.Sconto6, RigaDDT.Sconto7, RigaDDT.Sconto8, RigaDDT.Sconto9, RigaDDT.Omaggio)

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		End Try
	End Function
	''' <summary>
	''' Applies the nine percentages one after another, each on the already discounted price, so
	''' they compound rather than add. Example: price 100 with Sconto1 = 10 and Sconto2 = 5 gives
	''' 100 − 10 = 90, then 90 − 4.5 = 85.5, not 85. A negative percentage raises the price, e.g.
	''' −10 on 100 gives 110. No rounding is done here.
	''' </summary>
	Function CalcolaPrezzoScontatoRigaDDT(ByVal Prezzo As Decimal, ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, ByVal omaggio As Boolean) As Decimal
		Try
			' Starts at 0 so that a free item (omaggio = True) returns 0 whatever the price and
			' discounts are.
			Dim PrezzoScontato As Decimal = 0
			' Se l'articolo è in omaggio, il prezzo è zero
			If Not omaggio Then
				' Se l'articolo non è in omaggio calcolo il prezzo
				PrezzoScontato = Prezzo
				' Se il prezzo è zero è inutile calcolare gli sconti
				If PrezzoScontato <> 0 Then
					' Calcolo il prezzo scontato
					If Sconto1 <> 0 Then PrezzoScontato = PrezzoScontato - ((PrezzoScontato * Sconto1) / 100)
					If Sconto2 <> 0 Then PrezzoScontato = PrezzoScontato - ((PrezzoScontato * Sconto2) / 100)
					If Sconto3 <> 0 Then PrezzoScontato = PrezzoScontato - ((PrezzoScontato * Sconto3) / 100)
					If Sconto4 <> 0 Then PrezzoScontato = PrezzoScontato - ((PrezzoScontato * Sconto4) / 100)
					If Sconto5 <> 0 Then PrezzoScontato = PrezzoScontato - ((PrezzoScontato * Sconto5) / 100)
					If Sconto6 <> 0 Then PrezzoScontato = PrezzoScontato - ((PrezzoScontato * Sconto6) / 100)
					If Sconto7 <> 0 Then PrezzoScontato = PrezzoScontato - ((PrezzoScontato * Sconto7) / 100)
					If Sconto8 <> 0 Then PrezzoScontato = PrezzoScontato - ((PrezzoScontato * Sconto8) / 100)
					If Sconto9 <> 0 Then PrezzoScontato = PrezzoScontato - ((PrezzoScontato * Sconto9) / 100)
				End If
			End If
			' Ritorno il prezzo scontato
			Return PrezzoScontato

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		End Try

	End Function
#End Region

#Region "Accorpo imballi per stampa di riga"

	''' <summary>
	''' Recounts the packages of one row in its own transaction. The commit happens only when the
	''' inner overload returns True; otherwise the change is rolled back and False is returned.
	''' </summary>
	Public Function AggiornaColliRigaDDTVendita(ByVal ChiaveRigaDDT As Integer) As Boolean
		Dim cn As New OdbcConnection
		Dim Transazione As OdbcTransaction = Nothing

		Try
			' Apro la connessione col database Aziendali
			cn.ConnectionString = Login.DBAziendaString
			cn.Open()

			' Apro la transazione
			Transazione = cn.BeginTransaction

			If Not AggiornaColliRigaDDTVendita(cn, Transazione, ChiaveRigaDDT) Then Throw New Exception("er_AggiornaColliRigaDDTVendita")

			' Committo la transazione
			Transazione.Commit()

			' Chiudo la connessione col database
			cn.Close()

			' Tutto OK
			Return True

		Catch ex As Exception
			' Rollback Transazione
			If Not Transazione Is Nothing Then Transazione.Rollback()
			Utility.LogRecord(ex, Login.Utente)
			Return False
		Finally
			If cn.State <> ConnectionState.Closed Then cn.Close()
		End Try

	End Function
	''' <summary>
	''' Sums the package quantities of the row's packaging records and writes the total into the
	''' row's COLLI column, using the caller's connection and transaction.
	''' </summary>
	Public Function AggiornaColliRigaDDTVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaDDT As Integer) As Boolean
		Try
			Dim ColliRiga As Integer = 0

			' Recupero gli imballi della riga del DDT
			Dim Imballi As ArrayList = RecuperaImballiRigaDDT(DBdata, DBdataTran, ChiaveRigaDDT)
			' Only records with an empty component code are counted. Example: packaging records of
			' quantity 2 (no component), 3 (component set) and 1 (no component) give ColliRiga =
			' 3. No records give 0.
			For Each Imballo As ImballoRigaDDT In Imballi
				' Se è una riga di articolo, incremento i colli della riga
				If (Imballo.CodiceComponente & "").Trim = "" Then ColliRiga += Imballo.QuantitaImballi
			Next

			' Setto l'ammontare dei colli contati nella riga del DDT
			Dim swhere As New Collections.Specialized.StringCollection From {"CHIAVE=" & ChiaveRigaDDT}
			' The row is selected by its CHIAVE. Any result from SetFlag other than 1 is treated
			' as an error, so the outer overload rolls back.
			If Not Utility.SetFlag(DBdata, DBdataTran, "dt_ddtven_rows", ColliRiga, "COLLI", swhere) = 1 Then Throw New Exception("er_COLLI")

			Return True

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try

	End Function

#End Region

#Region "Modifica Riferimenti in righe DDT"
	''' <summary>
	''' Replaces the customer reference text and reference date on the rows of one DDT, in a
	''' dedicated transaction.
	''' </summary>
	Public Function ModificaRiferimentiRigheDDT(ByVal ChiaveOrdine As Integer, ByVal OldRiferimenti As String, ByVal OldDataRiferimenti As Integer, ByVal NewRiferimenti As String, ByVal NewDataRiferimenti As Integer) As Boolean
		Dim cn As New OdbcConnection
		Dim Transazione As OdbcTransaction = Nothing

		Try
			' Apro la connessione col database Aziendale
			cn.ConnectionString = Login.DBAziendaString
			cn.Open()

			' Apro la transazione
			Transazione = cn.BeginTransaction
			If Not ModificaRiferimentiRigheDDT(cn, Transazione, ChiaveOrdine, OldRiferimenti, OldDataRiferimenti, NewRiferimenti, NewDataRiferimenti) Then Throw New Exception("er_ModificaRiferimentiRigheDDT")
			' Committo la transazione
			Transazione.Commit()

			' Chiudo la connessione col database
			cn.Close()

			Return True

		Catch ex As Exception
			' Rollback Transazione
			If Not Transazione Is Nothing Then Transazione.Rollback()
			Utility.LogRecord(ex, Login.Utente)
			Return False
		Finally
			If cn.State <> ConnectionState.Closed Then cn.Close()
		End Try
	End Function
	''' <summary>
	''' Only rows of the given DDT whose current reference text and date both equal the old values
	''' are changed. The audit columns PWDATA, PWUTENTE and PWPROGRAMMA are stamped at the same
	''' time.
	''' </summary>
	Public Function ModificaRiferimentiRigheDDT(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal OldRiferimenti As String, ByVal OldDataRiferimenti As Integer, ByVal NewRiferimenti As String, ByVal NewDataRiferimenti As Integer) As Boolean
		Try
			Dim querystring As String
			Dim oCmd As OdbcCommand

			' Preparo la query di modifica delle righe del DDT
			querystring = "UPDATE dt_ddtven_rows"
			querystring = querystring & " SET PWDATA=CURRENT_TIMESTAMP,"
			querystring = querystring & " PWUTENTE='" & Login.Utente & "',"
			querystring = querystring & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
			' The text values go through Utility.ValidateString before being put inside the
			' quotes. The dates are integers and are concatenated as they are.
			querystring = querystring & " RIFERIMENTICLIENTE='" & Utility.ValidateString(NewRiferimenti & "", TelnoVan.TelnoVan.MatchType.Tutto) & "',"
			querystring = querystring & " DATARIFERIMENTICLIENTE=" & NewDataRiferimenti
			' The parameter is named ChiaveOrdine, but it is matched against CHIAVEDDT of the DDT
			' rows.
			querystring = querystring & " WHERE CHIAVEDDT=" & ChiaveOrdine
			querystring = querystring & " AND RIFERIMENTICLIENTE='" & Utility.ValidateString(OldRiferimenti & "", TelnoVan.TelnoVan.MatchType.Tutto) & "'"
			querystring = querystring & " AND DATARIFERIMENTICLIENTE=" & OldDataRiferimenti

			oCmd = New OdbcCommand(querystring, DBdata, DBdataTran)
			' Only a negative count is treated as failure. If no row matches the old reference,
			' the method still returns True.
			If oCmd.ExecuteNonQuery < 0 Then Throw New Exception("er_ModificaRiferimentiRigheDDT")

			Return True

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try
	End Function
#End Region

#Region "Associazione/dissociazione commessa a riga DDT"
	''' <summary>
	''' Sets the same job code on several DDT rows in one transaction. The rows are given as a
	''' comma-separated string of keys.
	''' </summary>
	Public Function AssociaCommessaARigheDDT(ByVal ChiaviRigheDDT As String, ByVal Commessa As String) As Boolean
		Dim cn As New OdbcConnection
		Dim Transazione As OdbcTransaction = Nothing
		Try
			' Apro la connessione col database Aziendale
			cn.ConnectionString = Login.DBAziendaString
			cn.Open()

			' Apro la transazione
			Transazione = cn.BeginTransaction
			If Not AssociaCommessaARigheDDT(cn, Transazione, ChiaviRigheDDT, Commessa) Then Throw New Exception("er_AssociaCommessaARigheDDT")
			' Se sono arrivato qui, ho finito e committo
			Transazione.Commit()

			' Chiudo la connessione col database
			cn.Close()

			Return True

		Catch ex As Exception
			' Rollback Transazione
			If Not Transazione Is Nothing Then Transazione.Rollback()
			Utility.LogRecord(ex, Login.Utente)
			Return False
		Finally
			If cn.State <> ConnectionState.Closed Then cn.Close()
		End Try
	End Function
	''' <summary>
	''' Builds a single UPDATE with one placeholder for the job code followed by one per key.
	''' Example: "12,15,20" gives "WHERE CHIAVE IN (?,?,?)" with four parameters in total.
	''' </summary>
	Public Function AssociaCommessaARigheDDT(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaviRigheOrdine As String, ByVal Commessa As String) As Boolean
		Try
			' Preparo la query di modifica delle righe del DDT
			Dim querystring = "UPDATE dt_ddtven_rows"
			querystring = querystring & " SET PWDATA=CURRENT_TIMESTAMP,"
			querystring = querystring & " PWUTENTE='" & Login.Utente & "',"
			querystring = querystring & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
			querystring = querystring & " COMMESSA=?"
			' Split on an empty string still yields one empty element, so the query always has at
			' least one key placeholder.
			Dim Chiavi() As String = ChiaviRigheOrdine.Split(","c)
			querystring = querystring & " WHERE CHIAVE IN (" & String.Join(",", Enumerable.Repeat("?", Chiavi.Length)) & ")"
			Dim oCmd As New OdbcCommand(querystring, DBdata, DBdataTran)
			' ODBC binds "?" markers by position, not by name. The job code must therefore be
			' added before the keys, matching its place in the SET clause; the "@" names have no
			' effect on binding.
			oCmd.Parameters.AddWithValue("@COMMESSA", Commessa & "")
			For Each Chiave As String In Chiavi
				oCmd.Parameters.AddWithValue("@CHIAVE", Chiave)
			Next
			' As with the other updates, zero affected rows still counts as success.
			If oCmd.ExecuteNonQuery < 0 Then Throw New Exception("er_AssociaCommessaARigheDDT")

			Return True

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try
	End Function
	''' <summary>
	''' Clears the job code on a comma-separated list of DDT row keys, in its own transaction.
	''' </summary>
	Public Function DissociaCommessaDaRigheDDT(ByVal ChiaviRigheDDT As String) As Boolean
		Dim cn As New OdbcConnection
		Dim Transazione As OdbcTransaction = Nothing
		Try
			' Apro la connessione col database Aziendale
			cn.ConnectionString = Login.DBAziendaString
			cn.Open()

			' Apro la transazione
			Transazione = cn.BeginTransaction
			' Modifico la riga
			If Not DissociaCommessaDaRigheDDT(cn, Transazione, ChiaviRigheDDT) Then Throw New Exception("er_DissociaCommessaARigaDDT")
			' Se sono arrivato qui, ho finito e committo
			Transazione.Commit()

			' Chiudo la connessione col database
			cn.Close()

			Return True

		Catch ex As Exception
			' Rollback Transazione
			If Not Transazione Is Nothing Then Transazione.Rollback()
			Utility.LogRecord(ex, Login.Utente)
			Return False
		Finally
			If cn.State <> ConnectionState.Closed Then cn.Close()
		End Try
	End Function
	''' <summary>
	''' Uses the same keyed IN clause as the association method, but writes an empty string to
	''' COMMESSA. Only the key parameters are bound, so their order equals the order of the keys in
	''' the input string.
	''' </summary>
	Public Function DissociaCommessaDaRigheDDT(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaviRigheDDT As String) As Boolean
		Try
			' Preparo la query di modifica delle righe del DDT
			Dim querystring = "UPDATE dt_ddtven_rows"
			querystring = querystring & " SET PWDATA=CURRENT_TIMESTAMP,"
			querystring = querystring & " PWUTENTE='" & Login.Utente & "',"
			querystring = querystring & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
			querystring = querystring & " COMMESSA=''"
			Dim Chiavi() As String = ChiaviRigheDDT.Split(","c)
			querystring = querystring & " WHERE CHIAVE IN (" & String.Join(",", Enumerable.Repeat("?", Chiavi.Length)) & ")"
			Dim oCmd As New OdbcCommand(querystring, DBdata, DBdataTran)
			For Each Chiave As String In Chiavi
				oCmd.Parameters.AddWithValue("@CHIAVE", Chiave)
			Next
			If oCmd.ExecuteNonQuery < 0 Then Throw New Exception("er_DissociaCommessaARigaDDT")

			Return True

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try
	End Function
#End Region

#Region "Gestione Note"
	''' <summary>
	''' Reads the header notes of one DDT over a temporary connection with no transaction. On
	''' failure it returns Nothing, not an empty list.
	''' </summary>
	Public Function RecuperaNoteTestataDDTVendita(ByVal ChiaveDDT As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html, Optional ByVal NoteDaRecuperare As FunzioniCommenti.NoteDaRecuperare = FunzioniCommenti.NoteDaRecuperare.Tutte) As ArrayList
		Dim cn As New OdbcConnection

		Try
			' Apro la connessione col database Aziendali
			cn.ConnectionString = Login.DBAziendaString
			cn.Open()

			' Chiamo la funzione
			Dim Note As ArrayList = RecuperaNoteTestataDDTVendita(cn, Nothing, ChiaveDDT, ModalitaRestituzione, NoteDaRecuperare)

			' Chiudo la connessione col database
			cn.Close()

			Return Note

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		Finally
			If cn.State <> ConnectionState.Closed Then cn.Close()
		End Try

	End Function
	''' <summary>
	''' Convenience overload for callers that have a connection but no transaction. It forwards
	''' Nothing as the transaction.
	''' </summary>
	Public Function RecuperaNoteTestataDDTVendita(ByRef DBdata As OdbcConnection, ByVal ChiaveDDT As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html, Optional ByVal NoteDaRecuperare As FunzioniCommenti.NoteDaRecuperare = FunzioniCommenti.NoteDaRecuperare.Tutte) As ArrayList
		Try
			Return RecuperaNoteTestataDDTVendita(DBdata, Nothing, ChiaveDDT, ModalitaRestituzione, NoteDaRecuperare)

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		End Try
	End Function
	''' <summary>
	''' Reads the notes of the DDT identified by CHIAVEDDT from dt_ddtven_head_note through
	''' FunzioniCommenti.PrelevaNote, with the text returned in the requested mode.
	''' </summary>
	Public Function RecuperaNoteTestataDDTVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveDDT As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html, Optional ByVal NoteDaRecuperare As FunzioniCommenti.NoteDaRecuperare = FunzioniCommenti.NoteDaRecuperare.Tutte) As ArrayList
		Try
			' Recupero le note della testata
			Dim FunzioniCommenti As New FunzioniCommenti(Login)
			Dim WhereStatement As New Collections.Specialized.StringCollection
			WhereStatement.Add("CHIAVEDDT=" & ChiaveDDT)
			' Normali keeps every note type except 4, and Commerciali keeps only type 4. Any other
			' choice, including the default Tutte, adds no type filter.
			Select Case NoteDaRecuperare
				Case FunzioniCommenti.NoteDaRecuperare.Normali
					WhereStatement.Add("TIPONOTA<>" & 4)
				Case FunzioniCommenti.NoteDaRecuperare.Commerciali
					WhereStatement.Add("TIPONOTA=" & 4)
			End Select
			' Same column list as the single-note reader below, so both return notes carrying the
			' same fields.
			Dim SelectStatement As New Collections.Specialized.StringCollection From {"CHIAVEDDT", "POSIZIONE", "DDT", "TIPONOTA", "ARGOMENTONOTA", "DATACREAZIONE", "UTENTECREAZIONE", "DATASCADENZA", "KNOTAORIGINE", "RIPORTAPKLIST", "RIPORTAFATVEN", "RIPORTADOCTRA"}
			Dim OrderStatement As ArrayList = Nothing
			Return FunzioniCommenti.PrelevaNote(DBdata, DBdataTran, "dt_ddtven_head_note", ModalitaRestituzione, WhereStatement, SelectStatement, True, "", "")

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Reads one header note by its own key over a temporary connection. On error it returns
	''' Nothing.
	''' </summary>
	Public Function RecuperaNotaTestataDDTVendita(ByVal ChiaveNota As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
		Dim cn As New OdbcConnection

		Try
			' Apro la connessione col database Aziendali
			cn.ConnectionString = Login.DBAziendaString
			cn.Open()

			' Chiamo la funzione
			Dim NotaRecuperata As FunzioniCommenti.Nota = RecuperaNotaTestataDDTVendita(cn, Nothing, ChiaveNota, ModalitaRestituzione)

			' Chiudo la connessione col database
			cn.Close()

			Return NotaRecuperata

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		Finally
			If cn.State <> ConnectionState.Closed Then cn.Close()
		End Try

	End Function
	''' <summary>
	''' Forwards to the transactional overload with Nothing as the transaction.
	''' </summary>
	Public Function RecuperaNotaTestataDDTVendita(ByRef DBdata As OdbcConnection, ByVal ChiaveNota As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
		Try
			Return RecuperaNotaTestataDDTVendita(DBdata, Nothing, ChiaveNota, ModalitaRestituzione)

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		End Try
	End Function
	''' <summary>
	''' Looks the note up by its CHIAVE, not by the DDT key, and hands back the result of
	''' FunzioniCommenti.PrelevaNota.
	''' </summary>
	Public Function RecuperaNotaTestataDDTVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
		Try
			' Recupero la nota in ingresso
			Dim FunzioniCommenti As New FunzioniCommenti(Login)
			Dim WhereStatement As New Collections.Specialized.StringCollection
			WhereStatement.Add("CHIAVE=" & ChiaveNota)
			Dim SelectStatement As New Collections.Specialized.StringCollection
			SelectStatement.Add("CHIAVEDDT")
			SelectStatement.Add("POSIZIONE")
			SelectStatement.Add("DDT")
			SelectStatement.Add("TIPONOTA")
			SelectStatement.Add("ARGOMENTONOTA")
			SelectStatement.Add("DATACREAZIONE")
			SelectStatement.Add("UTENTECREAZIONE")
			SelectStatement.Add("DATASCADENZA")
			SelectStatement.Add("KNOTAORIGINE")
			SelectStatement.Add("RIPORTAPKLIST")
			SelectStatement.Add("RIPORTAFATVEN")
			SelectStatement.Add("RIPORTADOCTRA")
			Return FunzioniCommenti.PrelevaNota(DBdata, DBdataTran, "dt_ddtven_head_note", ModalitaRestituzione, WhereStatement, SelectStatement, True, Nothing)

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Inserts a header note in its own transaction. RiportaNotaSuOrdine is passed by position into
	''' the inner parameter RiportaNotaSuDDT, so it controls the DDT flag and the reprint reset.
	''' </summary>
	Public Function InserisciNotaTestataDDTVendita(ByVal ChiaveTestata As Integer, ByVal Nota As String, ByVal Posizione As String, ByVal RiportaNotaSuOrdine As Boolean, ByVal ArgomentoNota As String, ByVal DataScadenza As Integer, ByVal TipoNota As FunzioniCommenti.TipoNota, ByVal kNotaOrigine As Integer, ByVal RiportaPkList As Boolean, ByVal RiportaFatVen As Boolean, ByVal RiportaDocTra As Boolean) As Boolean
		Dim cn As New OdbcConnection
		Dim Transazione As OdbcTransaction = Nothing
		Try
			' Apro la connessione col database Aziendale
			cn.ConnectionString = Login.DBAziendaString
			cn.Open()

			' Apro la transazione
			Transazione = cn.BeginTransaction
			' Inserisco la nota
			If Not InserisciNotaTestataDDTVendita(cn, Transazione, ChiaveTestata, Nota, Posizione, RiportaNotaSuOrdine, ArgomentoNota, DataScadenza, TipoNota, kNotaOrigine, RiportaPkList, RiportaFatVen, RiportaDocTra) Then Throw New Exception("er_InserisciNotaTestataDDTVendita")
			' Se sono arrivato qui, ho finito e committo
			Transazione.Commit()

			' Chiudo la connessione col database
			cn.Close()

			Return True

		Catch ex As Exception
			' Rollback Transazione
			If Not Transazione Is Nothing Then Transazione.Rollback()
			Utility.LogRecord(ex, Login.Utente)
			Return False
		Finally
			If cn.State <> ConnectionState.Closed Then cn.Close()
		End Try
	End Function
	''' <summary>
	''' Builds a column-to-value map for the new note row, inserts it through
	''' FunzioniCommenti.InserisciNuovoCommento, and then may reset the DDT's printed flag. Both
	''' writes use the caller's transaction, so a rollback undoes them together.
	''' </summary>
	Public Function InserisciNotaTestataDDTVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveTestata As Integer, ByVal Nota As String, ByVal Posizione As String, ByVal RiportaNotaSuDDT As Boolean, ByVal ArgomentoNota As String, ByVal DataScadenza As Integer, ByVal TipoNota As FunzioniCommenti.TipoNota, ByVal kNotaOrigine As Integer, ByVal RiportaPkList As Boolean, ByVal RiportaFatVen As Boolean, ByVal RiportaDocTra As Boolean) As Boolean
		Try
			Dim FunzioniCommenti As New FunzioniCommenti(Login)

			' Creo la nota perchè possa essere passata alla funzione che la inserisce
			Dim Dati As New Hashtable
			Dati.Add("CHIAVEDDT", ChiaveTestata)
			' The DDT column gets the text "true" or "false" in lowercase. The three RIPORTA flags
			' below are instead converted with Utility.Convert_BooleanToInt.
			Dati.Add("DDT", RiportaNotaSuDDT.ToString.ToLower)
			Dati.Add("POSIZIONE", Posizione)
			Dati.Add("TIPONOTA", Integer.Parse(TipoNota))
			Dati.Add("ARGOMENTONOTA", ArgomentoNota)
			Dati.Add("UTENTECREAZIONE", Login.Utente)
			Dati.Add("DATASCADENZA", DataScadenza)
			' The creation time is formatted with the invariant culture, so the text layout does
			' not depend on the machine's regional settings.
			Dati.Add("DATACREAZIONE", Date.Now.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
			Dati.Add("KNOTAORIGINE", kNotaOrigine)
			Dati.Add("RIPORTAPKLIST", Utility.Convert_BooleanToInt(RiportaPkList))
			Dati.Add("RIPORTAFATVEN", Utility.Convert_BooleanToInt(RiportaFatVen))
			Dati.Add("RIPORTADOCTRA", Utility.Convert_BooleanToInt(RiportaDocTra))

			' E poi la inserisco tramite la funzione
			If Not FunzioniCommenti.InserisciNuovoCommento(DBdata, DBdataTran, "dt_ddtven_head_note", Dati, Nota, True, "", False, "", False) > 0 Then Throw New Exception("er_InserisciNuovoCommento")

			' Se la nota deve esser stampata, setto il flag di stampa su no nel DDT
			If RiportaNotaSuDDT Then
				' When the note is to appear on the DDT, the header is marked as not printed in
				' the same transaction. If that fails, the error message carries the DDT key.
				If Not SettaFlagStampatoTestataDDTVendita(DBdata, DBdataTran, ChiaveTestata, False) Then Throw New Exception("er_SettaFlagStampatoTestataDDTVendita_" & ChiaveTestata)
			End If

			Return True

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try
	End Function

	''' <summary>
	''' Updates an existing header note in its own transaction, using the same commit, rollback and
	''' logging pattern as the insert. The note is identified by its own key, not by the DDT key.
	''' </summary>
	Public Function ModificaNotaTestataDDTVendita(ByVal ChiaveNota As Integer, ByVal Nota As String, ByVal Posizione As String, ByVal RiportaNotaSuDDT As Boolean, ByVal ArgomentoNota As String, ByVal DataScadenza As Integer, ByVal kNotaOrigine As Integer, ByVal RiportaPkList As Boolean, ByVal RiportaFatVen As Boolean, ByVal RiportaDocTra As Boolean) As Boolean
		Dim cn As New OdbcConnection
		Dim Transazione As OdbcTransaction = Nothing

		Try
			' Apro la connessione col database Aziendali
			cn.ConnectionString = Login.DBAziendaString
			cn.Open()

			' Apro la transazione
			Transazione = cn.BeginTransaction

			If Not ModificaNotaTestataDDTVendita(cn, Transazione, ChiaveNota, Nota, Posizione, RiportaNotaSuDDT, ArgomentoNota, DataScadenza, kNotaOrigine, RiportaPkList, RiportaFatVen, RiportaDocTra) Then Throw New Exception("er_ModificaNotaTestataDDTVendita")

			' Se sono arrivato qui, ho finito e committo
			Transazione.Commit()

			' Chiudo la connessione col database
			cn.Close()

			Return True

		Catch ex As Exception
			' Rollback Transazione
			If Not Transazione Is Nothing Then Transazione.Rollback()
			Utility.LogRecord(ex, Login.Utente)
			Return False
		Finally
			If cn.State <> ConnectionState.Closed Then cn.Close()
		End Try
	End Function

#End Region

End Class
