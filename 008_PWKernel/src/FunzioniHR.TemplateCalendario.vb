' Reads and writes three company-scoped tables through ODBC: holidays in dt_turni_calend_fest,
' weekly shift templates per team in an_turni_calend_tpl, and clock records in dt_timbr. Most
' operations come as a public entry point plus overloads. The entry point opens its own connection
' from Login.DBAziendaString, and write entry points also start a transaction. The overloads take
' an existing connection and transaction, so a caller can group several steps into one unit of
' work. Errors are logged with Utility.LogRecord and become False or Nothing instead of
' propagating, so every caller must test the return value.
Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports System.Data
Imports System.Data.Odbc
Imports TelnoVan
Imports System.Web
Imports Ionic.Zip
Imports FileManager
Imports System.IO
Imports System.Web.UI.WebControls

Partial Public Class FunzioniHR

	'Metodi di gestione delle festività
	Public Function InserisciFestivita(ByVal Tipo As FunzioniHR.TipoFestivita, ByVal Data As Integer, ByVal Giorno As Integer, ByVal Mese As Integer, ByVal Descrizione As String,
												  ByVal CodGiustAlt As String) As Boolean
		' Standalone entry point that owns the connection and transaction and commits only when
		' the inner overload reports success.
		Dim DBData As New OdbcConnection
		Dim DBDataTran As OdbcTransaction = Nothing
		Try
			DBData.ConnectionString = Login.DBAziendaString
			DBData.Open()

			'Begin Transaction
			DBDataTran = DBData.BeginTransaction

			' The inner overload has already logged its own exception and returned False, so the
			' exception thrown here sends control to the Catch block, which rolls back and logs a
			' second entry.
			If Not InserisciFestivita(DBData, DBDataTran, Tipo, Data, Giorno, Mese, Descrizione, CodGiustAlt) Then Throw New Exception("er_InserisciFestivita_" & Data)

			DBDataTran.Commit()
			DBData.Close()

			Return True
		Catch ex As Exception
			' DBDataTran is still Nothing if Open or BeginTransaction failed, and then there is
			' nothing to roll back.
			If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
			Utility.LogRecord(ex, Login.Utente)
			Return False
		Finally
			' On the error path the connection is still open, so Finally closes it. On success it
			' was already closed and this check skips the call.
			If Not DBData.State = ConnectionState.Closed Then DBData.Close()
		End Try
	End Function
	''' <summary>
	''' Builds and runs the INSERT on the caller's connection and transaction. The row is stamped
	''' with Login.Utente, Login.ApplicazioneDelTab and Login.Azienda, and STATO is left empty so
	''' that filtered reads return it.
	''' </summary>
	Public Function InserisciFestivita(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Tipo As FunzioniHR.TipoFestivita, ByVal Data As Integer, ByVal Giorno As Integer, ByVal Mese As Integer, ByVal Descrizione As String,
												  ByVal CodGiustAlt As String) As Boolean
		Try
			Dim strSql As String

			strSql = "INSERT INTO dt_turni_calend_fest(INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, TIPO, DATA, GIORNO, MESE, DESCRIZIONE, CODGIUSTALT) VALUES"
			' CHIAVE is computed in SQL as MAX(CHIAVE)+1, falling back to 1 on an empty table. For
			' example, existing keys 1, 2 and 5 give 6. Tipo is an enum, so its integer value is
			' concatenated into the statement.
			strSql &= " (0, '', '', CURRENT_TIMESTAMP, '" & Login.Utente & "', '" & Login.ApplicazioneDelTab & "', '" & Login.Azienda & "', ''," &
						 " (SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_turni_calend_fest AS NEWK)," &
						 Tipo & "," &
						 Data & "," &
						 Giorno & "," &
						 Mese & "," &
						 "'" & Utility.ValidateString((Descrizione & "").Trim, TelnoVan.TelnoVan.MatchType.AsText) & "'," &
						 "'" & Utility.ValidateString((CodGiustAlt & "").Trim, TelnoVan.TelnoVan.MatchType.AsText) & "'" &
						 ");"

			Dim cmdInsert As New OdbcCommand(strSql, DBData, DBDataTran)
			' Any affected-row count other than exactly one is treated as a failure, so the
			' caller's transaction can be rolled back.
			If Not cmdInsert.ExecuteNonQuery() = 1 Then Throw New Exception("er_InserisciFestivita")

			Return True
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try
	End Function
	''' <summary>
	''' Deletes one holiday by key in its own transaction. The return value follows the inner
	''' overload.
	''' </summary>
	Public Function EliminaFestivita(ByVal Chiave As Integer) As Boolean
		Dim DBData As New OdbcConnection
		Dim DBDataTran As OdbcTransaction = Nothing
		Try
			DBData.ConnectionString = Login.DBAziendaString
			DBData.Open()

			'Begin Transaction
			DBDataTran = DBData.BeginTransaction

			If Not EliminaFestivita(DBData, DBDataTran, Chiave) Then Throw New Exception("er_EliminaFestivita_" & Chiave)

			DBDataTran.Commit()
			DBData.Close()

			Return True
		Catch ex As Exception
			If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
			Utility.LogRecord(ex, Login.Utente)
			Return False
		Finally
			If Not DBData.State = Data.ConnectionState.Closed Then DBData.Close()
		End Try
	End Function
	''' <summary>
	''' Requires DeleteRecord to report exactly one deleted row. A key that matches nothing returns
	''' 0, so the call fails with False rather than silently succeeding.
	''' </summary>
	Public Function EliminaFestivita(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
		Try
			Dim arrCampiWHERE As New StringCollection()
			arrCampiWHERE.Add("CHIAVE = " & Chiave)

			'Chiamata della DeleteRecord
			If Not Utility.DeleteRecord(DBData, DBDataTran, "dt_turni_calend_fest", arrCampiWHERE, True) = 1 Then Throw New Exception("er_EliminaFestivita_" & Chiave)

			Return True
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try
	End Function
	Public Function EliminaFestivitaDaA(ByVal DataInizio As Integer, ByVal DataFine As Integer) As Boolean
		Dim DBData As New OdbcConnection
		Dim DBDataTran As OdbcTransaction = Nothing
		Try
			DBData.ConnectionString = Login.DBAziendaString
			DBData.Open()

			'Begin Transaction
			DBDataTran = DBData.BeginTransaction

			If Not EliminaFestivitaDaA(DBData, DBDataTran, DataInizio, DataFine) Then Throw New Exception("er_EliminaFestivitaDaA_" & DataInizio & "_" & DataFine)

			DBDataTran.Commit()
			DBData.Close()

			Return True
		Catch ex As Exception
			If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
			Utility.LogRecord(ex, Login.Utente)
			Return False
		Finally
			If Not DBData.State = Data.ConnectionState.Closed Then DBData.Close()
		End Try
	End Function
	''' <summary>
	''' Deletes every holiday whose DATA lies in the closed range from DataInizio to DataFine. For
	''' example, 100 and 200 remove rows with DATA 100 through 200, both ends included.
	''' </summary>
	Public Function EliminaFestivitaDaA(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal DataInizio As Integer, ByVal DataFine As Integer) As Boolean
		Try
			Dim arrCampiWHERE As New StringCollection()
			arrCampiWHERE.Add("DATA >= " & DataInizio)
			arrCampiWHERE.Add("DATA <= " & DataFine)

			'Chiamata della DeleteRecord
			If Utility.DeleteRecord(DBData, DBDataTran, "dt_turni_calend_fest", arrCampiWHERE, True) < 0 Then Throw New Exception("er_EliminaFestivitaDaA_" & DataInizio & "_" & DataFine)

			Return True
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try
	End Function

	' Templates di calendario per squadra
	Private Function RiempiStrutturaTemplateCalendario(ByVal RigheDati As IEnumerator) As TemplateCalendarioSQUAD
		' Copies the columns of the row the enumerator currently points at, so the caller must
		' already have called MoveNext. A missing column or a failed conversion is logged and
		' yields Nothing.
		Try
			Return New TemplateCalendarioSQUAD With {.Squadra = RigheDati.Current("SQUADRA"),
													 .Alternanza = RigheDati.Current("ALTERNANZA"),
													 .TurnoLun = RigheDati.Current("TURNOLUN"),
													 .TurnoMar = RigheDati.Current("TURNOMAR"),
													 .TurnoMer = RigheDati.Current("TURNOMER"),
													 .TurnoGio = RigheDati.Current("TURNOGIO"),
													 .TurnoVen = RigheDati.Current("TURNOVEN"),
													 .TurnoSab = RigheDati.Current("TURNOSAB"),
													 .TurnoDom = RigheDati.Current("TURNODOM")}
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		End Try
	End Function
	''' <summary>
	''' Read-only entry point: it opens a connection but starts no transaction, and passes Nothing
	''' as the transaction to the full overload.
	''' </summary>
	Public Function RecuperaTemplateCalendario(Optional ByVal Squadra As String = "") As Hashtable
		'Gestione della connessione al database
		Dim DBData As New OdbcConnection
		Try
			DBData.ConnectionString = Login.DBAziendaString
			DBData.Open()

			Dim DBDataTran As OdbcTransaction = Nothing

			Dim Risultato = RecuperaTemplateCalendario(DBData, DBDataTran, Squadra)

			DBData.Close()
			Return Risultato

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		Finally
			If Not DBData.State = Data.ConnectionState.Closed Then DBData.Close()
		End Try
	End Function
	''' <summary>
	''' Convenience overload for callers that hold a connection but no transaction.
	''' </summary>
	Public Function RecuperaTemplateCalendario(ByRef DBData As OdbcConnection, Optional ByVal Squadra As String = "") As Hashtable
		Try
			Return RecuperaTemplateCalendario(DBData, Nothing, Squadra)
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		End Try
	End Function
	Public Function RecuperaTemplateCalendario(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Optional ByVal Squadra As String = "") As Hashtable
		Try
			' Only active rows are returned, meaning STATO is null or empty. A row matches when
			' its DITTA is either blank or equal to the current company.
			Dim strSQL = String.Format("SELECT * FROM an_turni_calend_tpl WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '{0}') AND (STATO IS NULL OR STATO = '')", Login.Azienda)
			' A blank or Nothing Squadra adds no team filter, so templates for all teams are
			' loaded.
			If (Squadra & "").Trim <> "" Then strSQL &= String.Format(" AND SQUADRA = '{0}'", Utility.ValidateString((Squadra & "").Trim, TelnoVan.TelnoVan.MatchType.AsText))
			Dim DataEnumerator As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, strSQL, Nothing)
			If DataEnumerator Is Nothing Then Throw New Exception(String.Format("er_GetIEnumerator_{0}", strSQL))

			' The result is a two-level table. The outer key is ALTERNANZA as an Integer; the
			' inner key is the trimmed SQUADRA, mapped to its template. For example, rows (A,1),
			' (B,1) and (A,2) give {1: {A, B}, 2: {A}}.
			Dim Risultato As New Hashtable
			Dim IntAlternanza As Integer = 0
			While DataEnumerator.MoveNext
				IntAlternanza = DataEnumerator.Current("ALTERNANZA")
				If Not Risultato.ContainsKey(IntAlternanza) Then Risultato.Add(IntAlternanza, New Hashtable)
				' When several rows share the same alternation and team, the first row read is
				' kept and later ones are ignored. The inner Hashtable is reached through late
				' binding, because Risultato(IntAlternanza) is typed Object.
				If Not Risultato(IntAlternanza).ContainsKey((DataEnumerator.Current("SQUADRA") & "").Trim()) Then Risultato(IntAlternanza).Add((DataEnumerator.Current("SQUADRA") & "").Trim(), RiempiStrutturaTemplateCalendario(DataEnumerator))
			End While

			Return Risultato
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		End Try
	End Function
	''' <summary>
	''' DictAlt maps team to alternation number to weekday to shift code. For each team in it, all
	''' existing template rows are deleted first and then one row is inserted per alternation, so
	''' the team's template is replaced rather than merged. Teams absent from DictAlt are left
	''' untouched. The method neither commits nor rolls back, so the caller's transaction must undo
	''' a partial replacement.
	''' </summary>
	Public Function InserisciTemplateCalendario(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal DictAlt As Dictionary(Of String, Dictionary(Of Integer, Dictionary(Of DayOfWeek, String)))) As Boolean
		Try
			For Each itemSQ In DictAlt
				' The delete must run before the inserts. Otherwise the old rows for the team
				' would remain next to the new ones, and reads would keep the first row found for
				' each alternation and team.
				If Not EliminaTemplateCalendarioSquadra(DBData, DBDataTran, (itemSQ.Key & "").Trim()) Then Throw New Exception("er_EliminaTemplateCalendarioSquadra_" & (itemSQ.Key & "").Trim())

				For Each itemAlt In itemSQ.Value
					' Every inner dictionary must contain all seven weekdays. A missing day makes
					' Item throw, which is caught and turned into False. Nothing values become
					' empty strings through the & "" concatenation.
					If Not InserisciRigaTemplateCalendario(DBData, DBDataTran, itemSQ.Key, itemAlt.Key, (itemAlt.Value.Item(DayOfWeek.Monday) & "").Trim(), (itemAlt.Value.Item(DayOfWeek.Tuesday) & "").Trim(), (itemAlt.Value.Item(DayOfWeek.Wednesday) & "").Trim(), (itemAlt.Value.Item(DayOfWeek.Thursday) & "").Trim(), (itemAlt.Value.Item(DayOfWeek.Friday) & "").Trim(), (itemAlt.Value.Item(DayOfWeek.Saturday) & "").Trim(), (itemAlt.Value.Item(DayOfWeek.Sunday) & "").Trim()) Then Throw New Exception("er_InserisciRigaTemplateCalendario_" & itemSQ.Key & "_" & itemAlt.Key)
				Next itemAlt
			Next itemSQ

			Return True

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try
	End Function
	''' <summary>
	''' Inserts one template row, holding one shift code per weekday for a given team and
	''' alternation, stamped with the current user, program and company.
	''' </summary>
	Public Function InserisciRigaTemplateCalendario(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Squadra As String, ByVal Alternanza As Integer,
																  ByVal TurnoLun As String, ByVal TurnoMar As String, ByVal TurnoMer As String, ByVal TurnoGio As String,
																  ByVal TurnoVen As String, ByVal TurnoSab As String, ByVal TurnoDom As String) As Boolean
		Try
			Dim strSql As String
			strSql = "INSERT INTO an_turni_calend_tpl(INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, SQUADRA, ALTERNANZA, TURNOLUN, TURNOMAR, TURNOMER, TURNOGIO, TURNOVEN, TURNOSAB, TURNODOM) VALUES"
			strSql &= " (0, '', '', CURRENT_TIMESTAMP, '" & Login.Utente & "', '" & Login.ApplicazioneDelTab & "', '" & Login.Azienda & "', '', "
			strSql &= "'" & Utility.ValidateString((Squadra & "").Trim, TelnoVan.TelnoVan.MatchType.AsText) & "',"
			strSql &= "" & Alternanza & ","
			strSql &= "'" & Utility.ValidateString((TurnoLun & "").Trim, TelnoVan.TelnoVan.MatchType.AsText) & "',"
			strSql &= "'" & Utility.ValidateString((TurnoMar & "").Trim, TelnoVan.TelnoVan.MatchType.AsText) & "',"
			strSql &= "'" & Utility.ValidateString((TurnoMer & "").Trim, TelnoVan.TelnoVan.MatchType.AsText) & "',"
			strSql &= "'" & Utility.ValidateString((TurnoGio & "").Trim, TelnoVan.TelnoVan.MatchType.AsText) & "',"
			strSql &= "'" & Utility.ValidateString((TurnoVen & "").Trim, TelnoVan.TelnoVan.MatchType.AsText) & "',"
			strSql &= "'" & Utility.ValidateString((TurnoSab & "").Trim, TelnoVan.TelnoVan.MatchType.AsText) & "',"
			strSql &= "'" & Utility.ValidateString((TurnoDom & "").Trim, TelnoVan.TelnoVan.MatchType.AsText) & "'"
			strSql &= ")"

			Dim cmdInsert As New OdbcCommand(strSql, DBData, DBDataTran)
			' Success requires at least one affected row.
			If Not cmdInsert.ExecuteNonQuery() > 0 Then Throw New Exception("er_InserisciRigaTemplateCalendario_" & Squadra & "_" & Alternanza)

			Return True

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try
	End Function
	''' <summary>
	''' The condition passed to DeleteRecord is on SQUADRA alone. Deleting zero rows counts as
	''' success, so replacing the template of a team that has none yet still works.
	''' </summary>
	Public Function EliminaTemplateCalendarioSquadra(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Squadra As String) As Boolean
		Try
			Dim arrCampiWHERE As New StringCollection()
			arrCampiWHERE.Add("SQUADRA = '" & Utility.ValidateString((Squadra & "").Trim, TelnoVan.TelnoVan.MatchType.AsText) & "'")

			'Chiamata della DeleteRecord
			If Utility.DeleteRecord(DBData, DBDataTran, "an_turni_calend_tpl", arrCampiWHERE, True) < 0 Then Throw New Exception("er_EliminaTemplateCalendarioSquadra_" & Squadra)

			Return True
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try
	End Function

	' Timbrature
	Private Function RiempiStrutturaTimbratura(ByVal RigheDati As IEnumerator) As FunzioniHR.Timbratura
		Try
			' Maps one dt_timbr row onto a Timbratura. The assignments are late-bound conversions
			' from the row's column values, so a DBNull in a column that cannot take it throws
			' here and the method returns Nothing.
			Return New FunzioniHR.Timbratura With {.Chiave = RigheDati.Current("CHIAVE"),
													 .Dipendente = RigheDati.Current("DIPENDENTE"),
													 .DataOra = RigheDati.Current("DATAORA"),
													 .DataOraTimbr = RigheDati.Current("DATAORATIMBR"),
													 .TipoTimbr = RigheDati.Current("TIPOTIMBR"),
													 .Manuale = RigheDati.Current("MANUALE"),
													 .Badge = RigheDati.Current("BADGE"),
													 .Osservazioni = RigheDati.Current("OSSERVAZIONI"),
													 .GiornoLav = RigheDati.Current("GIORNOLAV")}
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		End Try
	End Function
	''' <summary>
	''' Opens its own connection without a transaction and delegates to the full overload.
	''' </summary>
	Public Function RecuperaTimbratura(ByVal Chiave As Integer, ByVal FiltraStato As Boolean) As Timbratura
		'Gestione della connessione al database
		Dim DBData As New OdbcConnection
		Try
			DBData.ConnectionString = Login.DBAziendaString
			DBData.Open()

			Dim DBDataTran As OdbcTransaction = Nothing
			Dim Risultato = RecuperaTimbratura(DBData, DBDataTran, Chiave, FiltraStato)
			DBData.Close()

			Return Risultato
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		Finally
			If Not DBData.State = Data.ConnectionState.Closed Then DBData.Close()
		End Try
	End Function
	Public Function RecuperaTimbratura(ByRef DBData As OdbcConnection, ByVal Chiave As Integer, ByVal FiltraStato As Boolean) As Timbratura
		Try
			Return RecuperaTimbratura(DBData, Nothing, Chiave, FiltraStato)
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		End Try
	End Function
	''' <summary>
	''' When FiltraStato is False, rows with a non-empty STATO are also returned. This allows a
	''' clock record to be read whatever its state, still limited to blank or current-company DITTA.
	''' </summary>
	Public Function RecuperaTimbratura(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal FiltraStato As Boolean) As Timbratura
		Try
			Dim strSQL As String
			strSQL = String.Format("SELECT * FROM dt_timbr WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '{0}') ", Login.Azienda)
			If FiltraStato = True Then strSQL += " AND (STATO IS NULL OR STATO = '') "
			strSQL += String.Format(" AND CHIAVE = {0}", Chiave)

			Dim DataEnumerator As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, strSQL, Nothing)
			If DataEnumerator Is Nothing Then Throw New Exception(String.Format("er_GetIEnumerator_{0}", strSQL))
			Dim Risultato As Timbratura = Nothing
			' If several rows match, the last one read wins. If none match, Risultato stays
			' Nothing, which the caller cannot tell apart from a logged error.
			While DataEnumerator.MoveNext
				Risultato = RiempiStrutturaTimbratura(DataEnumerator)
			End While

			Return Risultato

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		End Try
	End Function
	''' <summary>
	''' Same connection-owning wrapper pattern as RecuperaTimbratura, without a state filter
	''' parameter.
	''' </summary>
	Public Function RecuperaTimbraturaORI(ByVal Chiave As Integer) As Timbratura
		'Gestione della connessione al database
		Dim DBData As New OdbcConnection
		Try
			DBData.ConnectionString = Login.DBAziendaString
			DBData.Open()

			Dim DBDataTran As OdbcTransaction = Nothing

			Dim Risultato = RecuperaTimbraturaORI(DBData, DBDataTran, Chiave)

			DBData.Close()
			Return Risultato

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		Finally
			If Not DBData.State = Data.ConnectionState.Closed Then DBData.Close()
		End Try
	End Function
	''' <summary>
	''' Delegates with Nothing as the transaction, for callers that hold only a connection.
	''' </summary>
	Public Function RecuperaTimbraturaORI(ByRef DBData As OdbcConnection, ByVal Chiave As Integer) As Timbratura
		Try
			Return RecuperaTimbraturaORI(DBData, Nothing, Chiave)
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		End Try
	End Function

End Class
