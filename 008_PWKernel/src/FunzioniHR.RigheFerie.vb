' Maps rows of the dt_ferie_rows and dt_giustif tables into RigaFerie and Giustificativo objects,
' and reads, inserts and deletes them over ODBC. Each operation comes in overloads: the outer one
' opens its own connection and, for writes, a transaction, then delegates to the overload that
' takes a connection and transaction, which builds the SQL and does the work. Failures are logged
' through Utility.LogRecord and returned as Nothing or False, never thrown to the caller. Reads
' keep only rows whose DITTA is null, empty or the logged-in company and whose STATO is null or
' empty. Deleting a row first deletes its linked justification, inside the same transaction.
#Region "Imports"
Imports System.Data.Odbc
Imports System.IO

Imports TelnoVan.TelnoVan
Imports PWPasswordManager.PWPasswordManager
Imports Ionic.Zip
#End Region

Partial Public Class FunzioniHR

#Region "Ferie Ore"

#Region "Utility"

	''' <summary>
	''' Reads the row the enumerator currently points at, so the caller must already have called
	''' MoveNext and got True. A failed conversion of any column is logged and yields Nothing
	''' instead of a partly filled object, so list callers can receive Nothing entries.
	''' </summary>
	Private Function RiempiStrutturaRigaFerie(ByVal RigheDati As System.Collections.IEnumerator) As RigaFerie

		Dim OggRigaFerie As New RigaFerie
		Try
			With OggRigaFerie
				.Chiave = CInt(RigheDati.Current("CHIAVE"))
				.ChiaveRich = CInt(RigheDati.Current("CHIAVERICH"))
				.Dipendente = CStr(RigheDati.Current("DIPENDENTE"))
				.Squadra = CStr(RigheDati.Current("SQUADRA"))
				.Applicazione = CInt(RigheDati.Current("APPLICAZIONE"))
				.KGiustif = CInt(RigheDati.Current("KGIUSTIF"))
				.DataOraInizio = CDate(RigheDati.Current("DATAORAINIZIO"))
				.DataOraFine = CDate(RigheDati.Current("DATAORAFINE"))
			End With
			Return OggRigaFerie
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		End Try

	End Function

#End Region

#Region "Recupero"

	''' <summary>
	''' Opens its own connection on the company database, with no transaction, and closes it before
	''' returning.
	''' </summary>
	Public Function RecuperaRigaFerie(ByVal Chiave As Integer) As RigaFerie

		Dim DBData As New OdbcConnection
		Try
			With DBData
				.ConnectionString = Login.DBAziendaString
				.Open()
				Dim RetVal As RigaFerie = RecuperaRigaFerie(DBData, Nothing, Chiave)
				.Close()
				Return RetVal
			End With
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		Finally
			' Closes the connection when an exception skipped the Close inside the With block.
			If DBData.State <> ConnectionState.Closed Then DBData.Close()
		End Try

	End Function

	''' <summary>
	''' Works on a connection the caller has already opened and leaves it open; no transaction is
	''' used.
	''' </summary>
	Public Function RecuperaRigaFerie(ByRef DBData As OdbcConnection, ByVal Chiave As Integer) As RigaFerie

		Try

			Return RecuperaRigaFerie(DBData, Nothing, Chiave)

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		End Try

	End Function

	''' <summary>
	''' If no row matches, this returns a freshly constructed RigaFerie rather than Nothing, and
	''' EliminaRigaFerie treats Chiave &lt;= 0 as "not found". If several rows matched, the last one
	''' read wins.
	''' </summary>
	Public Function RecuperaRigaFerie(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As RigaFerie

		Try

			' Chiave is an Integer, so it is concatenated as a plain number; the DITTA and STATO
			' conditions are the same ones every read in this file applies.
			Dim SQL As String = "SELECT * FROM dt_ferie_rows WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '') AND CHIAVE = " & Chiave

			Dim Tabella As System.Collections.Generic.IEnumerator(Of System.Data.DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, SQL, Nothing)
			' A Nothing enumerator is treated as a failed query, and the SQL text goes into the
			' exception so it reaches the log.
			If Tabella Is Nothing Then Throw New Exception("er_GetIEnumerator_" & SQL)

			Dim RetVal As New RigaFerie
			While Tabella.MoveNext()
				RetVal = RiempiStrutturaRigaFerie(Tabella)
			End While
			Return RetVal

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		End Try

	End Function

	''' <summary>
	''' Opens its own connection on the company database to list the rows of one request.
	''' </summary>
	Public Function RecuperaListaRigheFerie(ByVal ChiaveRich As Integer) As System.Collections.ArrayList

		Dim DBData As New OdbcConnection
		Try
			With DBData
				.ConnectionString = Login.DBAziendaString
				.Open()
				Dim RetVal As ArrayList = RecuperaListaRigheFerie(DBData, Nothing, ChiaveRich)
				.Close()
				Return RetVal
			End With
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		Finally
			If DBData.State <> ConnectionState.Closed Then DBData.Close()
		End Try

	End Function

	Public Function RecuperaListaRigheFerie(ByRef DBData As OdbcConnection, ByVal ChiaveRich As Integer) As System.Collections.ArrayList

		Try
			Return RecuperaListaRigheFerie(DBData, Nothing, ChiaveRich)
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		End Try

	End Function

	''' <summary>
	''' Returns every active row whose CHIAVERICH matches. No match gives an empty list, while a
	''' failure gives Nothing, so callers can tell the two apart.
	''' </summary>
	Public Function RecuperaListaRigheFerie(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveRich As Integer) As System.Collections.ArrayList

		Try

			Dim SQL As String = "SELECT * FROM dt_ferie_rows WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '') AND CHIAVERICH = " & ChiaveRich

			Dim Tabella As System.Collections.Generic.IEnumerator(Of System.Data.DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, SQL, Nothing)
			If Tabella Is Nothing Then Throw New Exception("er_GetIEnumerator_" & SQL)

			Dim RetVal As New ArrayList
			While Tabella.MoveNext()
				RetVal.Add(RiempiStrutturaRigaFerie(Tabella))
			End While
			Return RetVal

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		End Try

	End Function

#End Region

#Region "Modifiche"

	''' <summary>
	''' Writes go to the archive database (DBArchivioString), unlike the reads, which use
	''' DBAziendaString. The transaction is committed only when the inner insert returns True;
	''' otherwise the Catch rolls it back.
	''' </summary>
	Public Function InserisciRigaFerie(ByVal ChiaveRich As Integer, _
								 ByVal Dipendente As String, _
								 ByVal Squadra As String, _
								 ByVal DataOraInizio As Date, _
								 ByVal DataOraFine As Date, _
								 ByVal Data As Integer, _
								 ByVal Applicazione As ApplicazioneFerie, _
								 ByVal KGiustif As Integer) As Boolean
		Dim DBData As New OdbcConnection
		Dim DBDataTran As OdbcTransaction = Nothing
		Try
			With DBData
				.ConnectionString = Login.DBArchivioString
				.Open()
				DBDataTran = .BeginTransaction
				If Not InserisciRigaFerie(DBData, DBDataTran, ChiaveRich, Dipendente, Squadra, DataOraInizio, DataOraFine, Applicazione, KGiustif) Then
					Throw New Exception("er_InserisciRigaFerie")
				End If
				DBDataTran.Commit()
				.Close()
			End With
			Return True
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			' DBDataTran stays Nothing when Open or BeginTransaction failed, so there is nothing
			' to roll back in that case.
			If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
			Return False
		Finally
			If DBData.State <> ConnectionState.Closed Then DBData.Close()
		End Try

	End Function
	 
	''' <remarks>Non chiude la connessione DBData</remarks>
	Public Function InserisciRigaFerie(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveRich As Integer, _
									   ByVal Dipendente As String, _
									   ByVal Squadra As String, _
									   ByVal DataOraInizio As Date, _
									   ByVal DataOraFine As Date, _
									   ByVal Applicazione As ApplicazioneFerie, _
									   ByVal KGiustif As Integer) As Boolean

		' Runs inside the caller's transaction and never commits or rolls back; the caller owns
		' both the connection and the transaction.
		Try

			Dim cmd As String = "INSERT INTO dt_ferie_rows(INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, CHIAVERICH, DIPENDENTE, SQUADRA, DATAORAINIZIO, DATAORAFINE, APPLICAZIONE, KGIUSTIF) VALUES "
			' Fills the audit columns from the session: INUSE is 0, USERINUSE is the session ID,
			' and PWDATA is the database clock. STATO is left empty, so the read queries above
			' will see the new row.
			cmd &= "(0, '" & Login.SessionID & "', '', CURRENT_TIMESTAMP, '" & Login.Utente & "', '" & Login.ApplicazioneDelTab & "', '" & Login.Azienda & "', '',"
			' The new CHIAVE is computed inside the INSERT as the highest existing key plus one,
			' or 1 when the table is empty. For example, existing keys 3 and 7 give 8. The NEWK
			' alias lets the subquery read the same table the row is inserted into.
			cmd &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_ferie_rows AS NEWK),"
			cmd &= ChiaveRich & ","
			' Appending "" turns a Nothing argument into an empty string before Trim. The value
			' then passes through ValidateString before being quoted.
			cmd &= "'" & Utility.ValidateString((Dipendente & "").Trim, TelnoVan.TelnoVan.MatchType.Stringa) & "',"
			cmd &= "'" & Utility.ValidateString((Squadra & "").Trim, TelnoVan.TelnoVan.MatchType.Stringa) & "',"
			' Formatting with the invariant culture keeps the literal in yyyy-MM-dd HH:mm:ss form
			' whatever the machine's regional settings are.
			cmd &= "'" & DataOraInizio.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
			cmd &= "'" & DataOraFine.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
			' The ApplicazioneFerie enum value is concatenated as its underlying number.
			cmd &= Applicazione & ","
			cmd &= KGiustif
			cmd &= ");"

			Dim CmdProvvigioneInf As New OdbcCommand(cmd, DBData, DBDataTran)

			' An insert that affects no rows counts as a failure, so the method returns False.
			If CmdProvvigioneInf.ExecuteNonQuery() <= 0 Then Throw New Exception("er_InserisciRichiestaFerie")

			Return True

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try

	End Function

	''' <summary>
	''' Wraps the lookup and the deletion in one archive-database transaction, so the justification
	''' and the row are removed together or neither is removed.
	''' </summary>
	Public Function EliminaRigaFerie(ByVal Chiave As Integer) As Boolean
		Dim DBData As New OdbcConnection
		Dim DBDataTran As OdbcTransaction = Nothing
		Try
			With DBData
				.ConnectionString = Login.DBArchivioString
				.Open()
				DBDataTran = .BeginTransaction
				If Not EliminaRigaFerie(DBData, DBDataTran, Chiave) Then Throw New Exception("er_EliminaRigaFerie_" & Chiave)
				DBDataTran.Commit()
				.Close()
			End With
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
	''' Looks the row up through the same transaction so that the deletion sees the same data. A
	''' Nothing result also ends in the Catch and returns False, because reading .Chiave on it
	''' throws.
	''' </summary>
	Public Function EliminaRigaFerie(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
		Try
			Dim ObjRigaRich As RigaFerie = RecuperaRigaFerie(DBData, DBDataTran, Chiave)
			If ObjRigaRich.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaFerie_" & Chiave)

			If Not EliminaRigaFerie(DBData, DBDataTran, ObjRigaRich) Then Throw New Exception("er_EliminaRigaFerie_" & ObjRigaRich.Chiave)

			Return True
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try
	End Function
	''' <summary>
	''' Deletes the linked justification first, only when KGiustif is positive, and then the row
	''' itself. Exactly one deleted row is required, so zero or several deleted rows make the caller
	''' roll back.
	''' </summary>
	Private Function EliminaRigaFerie(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ObjRigaRich As RigaFerie) As Boolean
		Try
			If ObjRigaRich.KGiustif > 0 Then
				If Not EliminaGiustificativo(DBData, DBDataTran, ObjRigaRich.KGiustif) Then Throw New Exception("er_EliminaGiustificativo_" & ObjRigaRich.KGiustif)
			End If
			Dim Filtro As New System.Collections.Specialized.StringCollection : Filtro.Add("CHIAVE = " & ObjRigaRich.Chiave)
			If Utility.DeleteRecord(DBData, DBDataTran, "dt_ferie_rows", Filtro, True) <> 1 Then Throw New Exception("er_EliminaRigaFerie_" & ObjRigaRich.Chiave)

			Return True
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try
	End Function

#End Region

#End Region

#Region "Giustificativi"

#Region "Utility"

	''' <summary>
	''' Only DATAAPPROVAZIONE is checked for DBNull. A null in any other column makes its conversion
	''' fail, and the whole mapping returns Nothing.
	''' </summary>
	Public Function RiempiStrutturaGiustificativo(ByVal RigheDati As System.Collections.IEnumerator) As Giustificativo

		Dim OggGiustif As New Giustificativo
		Try
			With OggGiustif
				.Chiave = CInt(RigheDati.Current("CHIAVE"))
				.Dipendente = CStr(RigheDati.Current("DIPENDENTE"))
				.DataInizio = CDate(RigheDati.Current("DATAINIZIO"))
				.DataFine = CDate(RigheDati.Current("DATAFINE"))
				.Giustificativo = CStr(RigheDati.Current("GIUSTIFICATIVO"))
				.Note = CStr(RigheDati.Current("NOTE"))
				.ValiditaMM = CInt(RigheDati.Current("VALIDITAMM"))
				.Origine = CInt(RigheDati.Current("ORIGINE"))
				.GiornoLav = CInt(RigheDati.Current("GIORNOLAV"))
				.Abbuono = CBool(RigheDati.Current("ABBUONO"))
				.Approvato = CInt(RigheDati.Current("APPROVATO"))
				.UtenteApprovazione = CStr(RigheDati.Current("UTENTEAPPROVAZIONE"))
				' A null approval date becomes Nothing, which CDate turns into the default Date
				' value. The If operator evaluates only the branch it picks, so DBNull is never
				' passed to CDate.
				.DataApprovazione = CDate(If(RigheDati.Current("DATAAPPROVAZIONE") IsNot DBNull.Value, RigheDati.Current("DATAAPPROVAZIONE"), Nothing))
				.Responsabile = CStr(RigheDati.Current("RESPONSABILE"))
			End With
			Return OggGiustif
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		End Try

	End Function

#End Region

#Region "Recupero"

	''' <summary>
	''' IsStorico chooses the history table instead of the current one; the connection is opened on
	''' the company database and closed afterwards.
	''' </summary>
	Public Function RecuperaGiustificativo(ByVal Chiave As Integer, ByVal IsStorico As Boolean) As Giustificativo

		Dim DBData As New OdbcConnection
		Try
			With DBData
				.ConnectionString = Login.DBAziendaString
				.Open()
				Dim RetVal As Giustificativo = RecuperaGiustificativo(DBData, Nothing, Chiave, IsStorico)
				.Close()
				Return RetVal
			End With
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		Finally
			If DBData.State <> ConnectionState.Closed Then DBData.Close()
		End Try

	End Function

	''' <summary>
	''' Uses the caller's open connection without a transaction and does not close it.
	''' </summary>
	Public Function RecuperaGiustificativo(ByRef DBData As OdbcConnection, ByVal Chiave As Integer, ByVal IsStorico As Boolean) As Giustificativo

		Try

			Return RecuperaGiustificativo(DBData, Nothing, Chiave, IsStorico)

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		End Try

	End Function

	Public Function RecuperaGiustificativo(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal IsStorico As Boolean) As Giustificativo

		Try

			' With IsStorico the query reads dt_giustif_sto; otherwise it reads dt_giustif. The
			' filters are the same in both cases.
			Dim SQL As String = "SELECT * FROM dt_giustif" & If(IsStorico, "_sto", "") _
								  & " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '') AND CHIAVE = " & Chiave

			Dim Tabella As System.Collections.Generic.IEnumerator(Of System.Data.DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, SQL, Nothing)
			If Tabella Is Nothing Then Throw New Exception("er_GetIEnumerator_" & SQL)

			' As with RecuperaRigaFerie, no match returns an empty Giustificativo rather than
			' Nothing, and with several matches the last one read is kept.
			Dim RetVal As New Giustificativo
			While Tabella.MoveNext()
				RetVal = RiempiStrutturaGiustificativo(Tabella)
			End While
			Return RetVal

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		End Try

	End Function

	''' <summary>
	''' Opens its own company-database connection to list one employee's justifications.
	''' </summary>
	Public Function RecuperaListaGiustificativi(ByVal Dipendente As String) As System.Collections.ArrayList

		Dim DBData As New OdbcConnection
		Try
			With DBData
				.ConnectionString = Login.DBAziendaString
				.Open()
				Dim RetVal As ArrayList = RecuperaListaGiustificativi(DBData, Nothing, Dipendente)
				.Close()
				Return RetVal
			End With
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		Finally
			If DBData.State <> ConnectionState.Closed Then DBData.Close()
		End Try

	End Function

	Public Function RecuperaListaGiustificativi(ByRef DBData As OdbcConnection, ByVal Dipendente As String) As System.Collections.ArrayList

		Try
			Return RecuperaListaGiustificativi(DBData, Nothing, Dipendente)
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		End Try

	End Function

	''' <summary>
	''' Always reads the current table, never the history one. The employee code is trimmed and
	''' passed through ValidateString before it is quoted into the filter.
	''' </summary>
	Public Function RecuperaListaGiustificativi(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Dipendente As String) As System.Collections.ArrayList

		Try

			Dim SQL As String = "SELECT * FROM dt_giustif WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')" _
								& " AND DIPENDENTE = '" & Utility.ValidateString((Dipendente & "").Trim, TelnoVan.TelnoVan.MatchType.Stringa) & "'"

			Dim Tabella As System.Collections.Generic.IEnumerator(Of System.Data.DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, SQL, Nothing)
			If Tabella Is Nothing Then Throw New Exception("er_GetIEnumerator_" & SQL)

			Dim RetVal As New ArrayList
			' Each entry may be Nothing if mapping that row failed.
			While Tabella.MoveNext()
				RetVal.Add(RiempiStrutturaGiustificativo(Tabella))
			End While
			Return RetVal

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		End Try

	End Function

	''' <summary>
	''' Opens a company-database connection and hands every filter on unchanged to the overload that
	''' takes a connection and a transaction, passing Nothing as the transaction. OrderBy defaults
	''' to DATAINIZIO.
	''' </summary>
	Public Function RecuperaListaGiustificativiGiorno(ByVal Dipendente As String, _
													  ByVal DataGiorno As Integer, _
													  ByVal IsStorico As Boolean, _
													  ByVal EscludiAbbuoni As Boolean, _
													  ByVal FiltroOrigine As OrigineGiustif, _
													  ByVal ApplicaFiltroTipo As Boolean, _
													  ByVal FiltraTipiGiust As String, _
													  ByVal SoloApprovati As Boolean, _
													  ByVal EscludiUsoInterno As Boolean, _
													  Optional ByVal OrderBy As String = "DATAINIZIO") As System.Collections.ArrayList

		Dim DBData As New OdbcConnection
		Try
			With DBData
				.ConnectionString = Login.DBAziendaString
				.Open()
				Dim RetVal As ArrayList = RecuperaListaGiustificativiGiorno(DBData, Nothing, Dipendente, DataGiorno, IsStorico, EscludiAbbuoni, _
																			FiltroOrigine, ApplicaFiltroTipo, FiltraTipiGiust, SoloApprovati, EscludiUsoInterno, OrderBy)
				.Close()
				Return RetVal
			End With
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		Finally
			If DBData.State <> ConnectionState.Closed Then DBData.Close()
		End Try

	End Function

	''' <summary>
	''' Same delegation on a connection the caller owns; the connection is left open and no
	''' transaction is used.
	''' </summary>
	Public Function RecuperaListaGiustificativiGiorno(ByRef DBData As OdbcConnection, _
													  ByVal Dipendente As String, _
													  ByVal DataGiorno As Integer, _
													  ByVal IsStorico As Boolean, _
													  ByVal EscludiAbbuoni As Boolean, _
													  ByVal FiltroOrigine As OrigineGiustif, _
													  ByVal ApplicaFiltroTipo As Boolean, _
													  ByVal FiltraTipiGiust As String, _
													  ByVal SoloApprovati As Boolean, _
													  ByVal EscludiUsoInterno As Boolean, _
													  Optional ByVal OrderBy As String = "DATAINIZIO") As System.Collections.ArrayList

		Try

			Return RecuperaListaGiustificativiGiorno(DBData, Nothing, Dipendente, DataGiorno, IsStorico, EscludiAbbuoni, _
													 FiltroOrigine, ApplicaFiltroTipo, FiltraTipiGiust, SoloApprovati, EscludiUsoInterno, OrderBy)

		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return Nothing
		End Try

	End Function

#End Region

#End Region


End Class
