' Records each attempt to send a document for archiving in dt_arch_archsost, checks whether any
' attempt succeeded, and builds the SQL text for document searches. The data-access methods come
' in pairs. The public overload opens a connection on Login.DBAziendaString, begins a transaction,
' calls the overload that takes a connection and transaction, and then commits or rolls back. The
' inner overload never commits, so a caller that passes its own transaction decides the outcome.
' Failures are logged with Utility.LogRecord and become False or stResult.Errore, except in the
' search builder, which rethrows them.
Imports PWKernel
#Region "Imports"

Imports System.Data.Odbc
Imports System.Web
Imports TelnoVan
Imports TelnoVan.Extensions
Imports Siberix.ReportWriter
Imports System.IO
Imports System.Collections.Generic
Imports System.Xml.Serialization
Imports Siberix.ReportWriter.Engine
Imports TelnoVan.TelnoVan
Imports System.Windows.Forms
Imports GarnoTec.PWOffice
Imports System.Net
Imports FileManager
Imports FileManager.FileManager
Imports System.Runtime.Remoting.Lifetime
Imports TelnoVan.Lingue.Lingua
Imports System.Text.RegularExpressions

#End Region

#Region "Namespace"

Namespace Global.PWKernel
Partial Public Class FunzioniDocumentale


#Region "Archiviazione Sostitutiva"
	''' <summary>
	''' Returns OK as soon as any attempt is marked archived or carries HTTP 200 or 202, so the
	''' descending send-time order does not change the result. A row with status 202 and Archiviato
	''' false still counts.
	''' </summary>
	Public Function CheckDocumentoInArchiviazioneSostitutiva(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodiceDocumento As Integer) As TelnoVan.TelnoVan.stResult
		Try
			Dim ListaArchiviazioniSostitutive As List(Of ArchiviazioneSostitutiva) = RecuperaListaArchiviazioniSostitutiveDaDocumento(DBData, DBDataTran, CodiceDocumento, OrdinamentoSQL.DataOraInvioDESC)
			' Nothing means the lookup failed and leads to Errore; an empty list instead falls
			' through to Doc_Non_Trovato.
			If ListaArchiviazioniSostitutive Is Nothing Then Throw New Exception("er_RecuperaListaArchiviazioniSostitutiveDaDocumento_" & CodiceDocumento)
			For Each ArchiviazioneSostitutiva As ArchiviazioneSostitutiva In ListaArchiviazioniSostitutive
				If ArchiviazioneSostitutiva.Archiviato OrElse ArchiviazioneSostitutiva.HTTPStatus = HttpStatusCode.OK OrElse ArchiviazioneSostitutiva.HTTPStatus = HttpStatusCode.Accepted Then
					Return TelnoVan.TelnoVan.stResult.OK
				End If
			Next
			Return TelnoVan.TelnoVan.stResult.Doc_Non_Trovato
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return TelnoVan.TelnoVan.stResult.Errore
		End Try
	End Function

	Public Function InserisciArchiviazioneSostitutivaDocumento(ByVal CodiceDocumento As Integer, ByVal Token As String, ByVal ErrorCode As String, ByVal ErrorDescription As String, ByVal HttpStatus As System.Net.HttpStatusCode, ByVal DataOraInvio As DateTime, ByVal JSON As String) As Boolean
		Dim DBData As New OdbcConnection
		Dim DBDataTran As OdbcTransaction = Nothing
		Try
			DBData.ConnectionString = Login.DBAziendaString
			DBData.Open()
			DBDataTran = DBData.BeginTransaction
			If Not InserisciArchiviazioneSostitutivaDocumento(DBData, DBDataTran, CodiceDocumento, Token, ErrorCode, ErrorDescription, HttpStatus, DataOraInvio, JSON) Then Throw New Exception("er_InserisciArchiviazioneSostitutivaDocumento_" & CodiceDocumento)
			DBDataTran.Commit()
			DBData.Close()
			Return True
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			' The transaction is Nothing if Open or BeginTransaction failed, so rollback is
			' attempted only once it exists.
			If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
			Return False
		Finally
			' After a success the connection is already closed; this closes it when a failure left
			' it open.
			If DBData.State <> ConnectionState.Closed Then DBData.Close()
		End Try
	End Function

	''' <summary>
	''' Inserts the attempt row and reads back its key. If JSON is given, it stores the JSON as an
	''' encrypted archive file, or falls back to a database row when any file step fails. Every
	''' failure returns False without rolling back, leaving that to the transaction owner.
	''' </summary>
	Public Function InserisciArchiviazioneSostitutivaDocumento(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodiceDocumento As Integer, ByVal Token As String, ByVal ErrorCode As String, ByVal ErrorDescription As String, ByVal HttpStatus As System.Net.HttpStatusCode, ByVal DataOraInvio As DateTime, ByVal JSON As String) As Boolean
		Try
			Dim StrSQL As String = "INSERT INTO dt_arch_archsost(INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, CODICEDOCUMENTO, TOKEN, ERRORCODE, ERRORDESCRIPTION, HTTPSTATUS, DATAORAINVIO, ARCHIVIATO, DATAORAARCHIVIO) VALUES"
			' USERINUSE receives the session id, which the key lookup below depends on.
			StrSQL &= " (0, '" & Login.SessionID & "', '', CURRENT_TIMESTAMP, '" & Login.Utente & "', '" & Login.ApplicazioneDelTab & "', '" & Login.Azienda & "', '',"
			' The key is computed inside the insert: with an existing maximum of 41 the new row
			' gets 42, and an empty table gives 1.
			StrSQL &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_arch_archsost AS NEWK),"
			StrSQL &= CodiceDocumento & ","
			StrSQL &= "'" & Utility.ValidateString(If(Token, ""), MatchType.SQL) & "',"
			StrSQL &= "'" & Utility.ValidateString(If(ErrorCode, ""), MatchType.SQL) & "',"
			StrSQL &= "'" & Utility.ValidateString(If(ErrorDescription, ""), MatchType.SQL) & "',"
			' The status is stored as its numeric code, for example Accepted becomes 202.
			StrSQL &= CInt(HttpStatus) & ","
			StrSQL &= "'" & DataOraInvio.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
			' ARCHIVIATO starts at 0 and DATAORAARCHIVIO at NULL until
			' AggiornaStatoArchiviazioneSostitutiva sets them.
			StrSQL &= "0, NULL)"
			Dim DbCommand As New OdbcCommand(StrSQL, DBData, DBDataTran)
			If DbCommand.ExecuteNonQuery() <> 1 Then Throw New Exception("er_InserisciArchiviazioneSostitutivaDocumento_" & CodiceDocumento)

			Dim CodiceArchiviazioneSostitutiva As Integer = 0
			' Takes the highest key carrying this session id, which is the row just inserted
			' within this transaction. If nothing is returned the key stays 0.
			StrSQL = "SELECT MAX(CHIAVE) FROM dt_arch_archsost WHERE USERINUSE='" & Login.SessionID & "'"
			DbCommand = New OdbcCommand(StrSQL, DBData, DBDataTran)
			Dim Temp As String = DbCommand.ExecuteScalar() & ""
			If Temp <> "" Then CodiceArchiviazioneSostitutiva = Integer.Parse(Temp)
			If JSON.IsNotEmpty Then
				Dim ProprietaDoc As DocumentProperty = ProprietaDocumento(DBData, DBDataTran, CodiceDocumento)
				' A code of zero or less is treated as a missing document and ends the method with
				' False.
				If ProprietaDoc.Codice <= 0 Then Throw New Exception("er_ProprietaDocumento_" & CodiceDocumento)

				Dim JSONPath As String = ""
				Try
					' The temporary file name joins the document code and the attempt key, for
					' example document 123 with key 42 gives "123_42.json".
					JSONPath = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PercorsoI18N, "GENERIC", "", "", 0, "") & CodiceDocumento & "_" & CodiceArchiviazioneSostitutiva & ".json"
					File.WriteAllText(JSONPath, JSON)

					Dim FM As New FileManager.FileManager(Login)
					' The file is loaded on behalf of the document's owner before being encrypted.
					FM.Load(JSONPath, ProprietaDoc.UtenteProprietario)

					' The archived copy goes into a JSON folder chosen by company and by the year
					' the document was saved, under the same file name.
					Dim JSONArchivePath As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PercorsoCartellaGenerica, "JSON", "", Login.Azienda, ProprietaDoc.DataOraSalvataggio.Year, "") & CodiceDocumento & "_" & CodiceArchiviazioneSostitutiva & ".json"
					FM.CryptToFile(JSONArchivePath, FileManager.FileManager.TipoFirma.NonFirmato)
				Catch ex As Exception
					' Any failure while writing, loading or encrypting stores the JSON text here
					' instead, linked to the attempt through CHIAVEARCH. If this insert also
					' fails, the outer catch returns False.
					StrSQL = "INSERT INTO dt_arch_archsost_json(INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, CHIAVEARCH, CODICEDOCUMENTO, JSON) VALUES"
					StrSQL &= " (0, '" & Login.SessionID & "', '', CURRENT_TIMESTAMP, '" & Login.Utente & "', '" & Login.ApplicazioneDelTab & "', '" & Login.Azienda & "', '',"
					StrSQL &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_arch_archsost_json AS NEWK),"
					StrSQL &= CodiceArchiviazioneSostitutiva & ","
					StrSQL &= CodiceDocumento & ","
					StrSQL &= "'" & Utility.ValidateString(If(JSON, ""), MatchType.SQL) & "'"
					StrSQL &= ")"
					DbCommand = New OdbcCommand(StrSQL, DBData, DBDataTran)
					If DbCommand.ExecuteNonQuery() <> 1 Then Throw New Exception("er_InserisciJSONArchiviazioneSostitutivaDocumento_" & CodiceDocumento)
				End Try
				' Removes the temporary file after either path; JSONPath stays empty if building
				' the path threw before assignment.
				If JSONPath.IsNotEmpty AndAlso File.Exists(JSONPath) Then File.Delete(JSONPath)
			End If
			Return True
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try
	End Function

	Public Function AggiornaStatoArchiviazioneSostitutiva(ByVal Chiave As Integer, ByVal Archiviato As Boolean, ByVal DataOraArchiviazione As DateTime) As Boolean
		Dim DBData As New OdbcConnection
		Dim DBDataTran As OdbcTransaction = Nothing
		Try
			DBData.ConnectionString = Login.DBAziendaString
			DBData.Open()
			DBDataTran = DBData.BeginTransaction
			If Not AggiornaStatoArchiviazioneSostitutiva(DBData, DBDataTran, Chiave, Archiviato, DataOraArchiviazione) Then Throw New Exception("er_AggiornaStatoArchiviazioneSostitutiva_" & Chiave)
			DBDataTran.Commit()
			DBData.Close()
			Return True
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
			Return False
		Finally
			If DBData.State <> ConnectionState.Closed Then DBData.Close()
		End Try
	End Function

	''' <summary>
	''' Exactly one row must change, so an unknown key, which updates zero rows, returns False.
	''' </summary>
	Public Function AggiornaStatoArchiviazioneSostitutiva(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal Archiviato As Boolean, ByVal DataOraArchiviazione As DateTime) As Boolean
		Try
			Dim StrSQL As String = "UPDATE dt_arch_archsost SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = '" & Login.Utente & "', PWPROGRAMMA = '" & Login.ApplicazioneDelTab & "',"
			StrSQL &= " ARCHIVIATO = " & Utility.Convert_BooleanToInt(Archiviato) & ","
			StrSQL &= " DATAORAARCHIVIO= '" & DataOraArchiviazione.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'"
			StrSQL &= " WHERE CHIAVE = " & Chiave
			Dim DbCommand As New OdbcCommand(StrSQL, DBData, DBDataTran)
			If DbCommand.ExecuteNonQuery() <> 1 Then Throw New Exception("er_AggiornaStatoArchiviazioneSostitutiva_" & Chiave)
			Return True
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try
	End Function
#End Region

#Region "Ricerca"
	''' <summary>
	''' Fills StrSql1 with the row query, including order and pagination, and StrSql2 with a count
	''' query over the same WHERE clause, so a page and its total always agree. Errors are logged
	''' and rethrown.
	''' </summary>
	Public Shared Sub GeneraSQLRicerca(ByVal Utility As TelnoVan.TelnoVan, ByVal login As TelnoVan.TelnoVan.StrutturaLogin, ByRef DBData As OdbcConnection, ByVal ListaTipiDocAutorizzati As String, ByRef StrSql1 As String, ByRef StrSql2 As String, ByVal Filtri As FiltriRicercaDocumenti, ByVal LastDoc As Boolean, ByVal EsplodiFascicoli As Boolean, ByVal Ord_Dettaglio As String, ByVal Ord_Verso As String, ByVal ActualPage As Integer, ByVal NumeroRighePerPagina As Integer)
		Try
			Dim FasciculiInsidenza As Boolean = False
			' Grouping under parent documents is on unless AppOrig is "GestioneElementi" or
			' EsplodiFascicoli is set.
			If Not ((Filtri.AppOrig & "").Trim = "GestioneElementi") AndAlso Not EsplodiFascicoli Then FasciculiInsidenza = True

			Dim DataRegIntDa As Integer = 0
			' The start date is parsed as an integer, so a value like 20240315 compares
			' numerically below; an invalid date leaves 0.
			If Utility.IsDate((Filtri.DataRegistrazioneDa & "").Trim) Then DataRegIntDa = Integer.Parse(Filtri.DataRegistrazioneDa)

			Dim DocumentoVariante As String = "vl_arch_fil"
			If LastDoc Then
				DocumentoVariante = " vl_arch_fil_ldoc"
			ElseIf DataRegIntDa >= Integer.Parse((Date.Now.Year - 1) & "0101") Then
				DocumentoVariante = " vl_arch_fil_l2y"
			Else
				DocumentoVariante = " vl_arch_fil"
			End If

			'-----------------------------
			'QUERY
			'-----------------------------
			Dim ColonnaPadre As String = "CODICE"
			If FasciculiInsidenza Then
				ColonnaPadre = "(CASE WHEN DOCPADRE = 0 THEN CODICE ELSE DOCPADRE END)"
			End If

			StrSql1 = "SELECT * FROM " & DocumentoVariante
			StrSql1 &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & login.Azienda & "')"
			' Only rows that are their own current version are returned.
			StrSql1 &= " AND CODICE=CODICEVERSIONEATT"

			' With grouping, a row qualifies if it is the DOCPADRE of a matching row, or if it is
			' itself top-level (no parent or its own parent) and matches the filters. The "))"
			' added after the filters closes the brackets opened here.
			If FasciculiInsidenza Then
				StrSql1 &= " AND (CODICE IN ("
				StrSql1 &= "   SELECT DOCPADRE FROM " & DocumentoVariante
				StrSql1 &= "   WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & login.Azienda & "')"
				StrSql1 &= "   AND CODICE=CODICEVERSIONEATT"
				StrSql1 &= "   " & GeneraSQLRicerca_Filtri(Utility, login, DBData, ListaTipiDocAutorizzati, DataRegIntDa, Filtri)
				StrSql1 &= " ) OR ((CODICE = DOCPADRE OR DOCPADRE = 0)"
			End If
			StrSql1 &= " " & GeneraSQLRicerca_Filtri(Utility, login, DBData, ListaTipiDocAutorizzati, DataRegIntDa, Filtri)
			If FasciculiInsidenza Then
				StrSql1 &= "))"
			End If

			' A caller-supplied order is used only after OrdinamentoValido accepts it, and only
			' "decrescente" adds DESC; otherwise the newest codes come first.
			If Ord_Dettaglio <> "" AndAlso OrdinamentoValido(Ord_Dettaglio) Then
				StrSql1 &= " ORDER BY " & Ord_Dettaglio
				If Ord_Verso = "decrescente" Then
					StrSql1 &= " DESC "
				End If
			Else
				StrSql1 &= " ORDER BY CODICE DESC"
			End If
			' A negative page number skips pagination and returns every matching row.
			If ActualPage >= 0 Then StrSql1 &= Utility.SQL_Paginate(ActualPage, NumeroRighePerPagina)

			' The count query has no ORDER BY or pagination, so it counts every match.
			StrSql2 = "SELECT COUNT(*) FROM " & DocumentoVariante
			StrSql2 &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & login.Azienda & "')"
			StrSql2 &= " AND CODICE=CODICEVERSIONEATT"

			If FasciculiInsidenza Then
				StrSql2 &= " AND (CODICE IN ("
				StrSql2 &= "   SELECT DOCPADRE FROM " & DocumentoVariante
				StrSql2 &= "   WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & login.Azienda & "')"
				StrSql2 &= "   AND CODICE=CODICEVERSIONEATT"
				StrSql2 &= "   " & GeneraSQLRicerca_Filtri(Utility, login, DBData, ListaTipiDocAutorizzati, DataRegIntDa, Filtri)
				StrSql2 &= " ) OR ((CODICE = DOCPADRE OR DOCPADRE = 0)"
			End If
			StrSql2 &= " " & GeneraSQLRicerca_Filtri(Utility, login, DBData, ListaTipiDocAutorizzati, DataRegIntDa, Filtri)
			If FasciculiInsidenza Then
				StrSql2 &= "))"
			End If

		Catch ex As Exception
			' On error the exception is logged and passed on to the caller.
			Utility.LogRecord(ex, login.Utente)
			Throw
		End Try
	End Sub

	''' <summary>
	''' Every comma-separated item must be a column name, optionally prefixed by one qualifier and
	''' optionally followed by ASC or DESC. "DATAREG DESC, a.CODICE" passes, while "CODICE)" fails.
	''' An empty string splits into one empty item and fails.
	''' </summary>
	Private Shared Function OrdinamentoValido(ByVal Ordinamento As String) As Boolean
		For Each Elemento As String In Ordinamento.Split(","c)
			If Not Regex.IsMatch(Elemento.Trim(), "^[A-Za-z_][A-Za-z0-9_]*(\.[A-Za-z_][A-Za-z0-9_]*)?(\s+(ASC|DESC))?$", RegexOptions.IgnoreCase) Then Return False
		Next
		Return True
	End Function
#End Region

End Class
End Namespace

#End Region
