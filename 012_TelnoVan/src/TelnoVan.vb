' Reads application and topic metadata from the database for the current login. Each public entry
' point without a connection opens its own ODBC connection from Login.DBString. It then hands that
' connection, plus a transaction when one is given, to a worker overload that runs the query, and
' closes the connection in Finally. The queries return the active program list, the folder of a
' program's control, the modules visible to the login's company, group and user, the localized
' descriptions, and a single topic record. Errors are passed to LogRecord and turned into Nothing,
' or into "" for descriptions, so callers must test the result rather than catch exceptions.
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.IO
Imports System.Web.HttpUtility
Imports System.Net.Mail
Imports System.Runtime.Serialization.Formatters.Binary

Partial Public Class TelnoVan
#Region "Variabili Private"
	''' <summary>
	''' Supplies the connection string and the Azienda, Gruppo, Utente and Lingua values that the
	''' queries below use as filters and parameters.
	''' </summary>
	Private ReadOnly Login As StrutturaLogin
#End Region

#Region "Funzioni Applicazioni"
	''' <summary>
	''' Opens a private connection and delegates with no transaction. On failure the error is logged
	''' under the login's user and Nothing is returned.
	''' </summary>
	Public Function RecuperaListaApplicazioniPresenti() As ArrayList
		Dim DB As New Odbc.OdbcConnection
		Try
			DB.ConnectionString = Login.DBString
			DB.Open()

			RecuperaListaApplicazioniPresenti = RecuperaListaApplicazioniPresenti(DB, Nothing)

			DB.Close()
			' The result is already assigned, so leaving here returns it, and Finally still runs
			' as a second guard that the connection is closed.
			Exit Function
		Catch ex As Exception
			LogRecord(ex, Login.Utente)
			RecuperaListaApplicazioniPresenti = Nothing
		Finally
			If DB.State <> ConnectionState.Closed Then DB.Close()
		End Try
	End Function
	''' <summary>
	''' The caller owns the connection, which must already be open; this overload neither opens nor
	''' closes it.
	''' </summary>
	Public Function RecuperaListaApplicazioniPresenti(ByRef DB As Odbc.OdbcConnection) As ArrayList
		Try
			RecuperaListaApplicazioniPresenti = RecuperaListaApplicazioniPresenti(DB, Nothing)
		Catch ex As Exception
			LogRecord(ex, "TelnoVan")
			RecuperaListaApplicazioniPresenti = Nothing
		End Try
	End Function
	''' <summary>
	''' Returns the distinct PROGRAMMA values from an_app rows whose STATO equals ''. Under SQL
	''' comparison rules, rows with a NULL STATO do not match that test.
	''' </summary>
	Public Function RecuperaListaApplicazioniPresenti(ByRef DB As Odbc.OdbcConnection, ByRef DBTran As Odbc.OdbcTransaction) As ArrayList
		Try
			Dim SQLStr As String = "SELECT DISTINCT " & _
			"PROGRAMMA " & _
			"FROM an_app " & _
			"WHERE STATO=''"

			Dim DbCommand As Odbc.OdbcCommand = Nothing
			' A command run on a connection that has a pending local transaction must be bound to
			' that transaction, otherwise ADO.NET refuses to execute it.
			If DBTran Is Nothing Then
				DbCommand = New Odbc.OdbcCommand(SQLStr, DB)
			Else
				DbCommand = New Odbc.OdbcCommand(SQLStr, DB, DBTran)
			End If
			Dim DbDataAdapter As New Odbc.OdbcDataAdapter(DbCommand)
			Dim DatTable As New DataTable
			DbDataAdapter.Fill(DatTable)
			Dim RowsEnum As IEnumerator = DatTable.Rows.GetEnumerator
			Dim arApp As New ArrayList
			Do While RowsEnum.MoveNext = True
				' Concatenating with "" turns a DBNull value into an empty string before Trim is
				' applied.
				arApp.Add((RowsEnum.Current.Item("PROGRAMMA") & "").Trim)
			Loop

			Return arApp
		Catch ex As Exception
			LogRecord(ex, "TelnoVan")
			RecuperaListaApplicazioniPresenti = Nothing
		End Try
	End Function
	Public Function RecuperaCartellaApplicazione(ByVal Applicazione As String) As String
		Dim DB As New Odbc.OdbcConnection
		Try
			DB.ConnectionString = Login.DBString
			DB.Open()

			RecuperaCartellaApplicazione = RecuperaCartellaApplicazione(DB, Nothing, Applicazione)

			DB.Close()
			Exit Function
		Catch ex As Exception
			LogRecord(ex, Login.Utente)
			RecuperaCartellaApplicazione = Nothing
		Finally
			If DB.State <> ConnectionState.Closed Then DB.Close()
		End Try
	End Function
	Public Function RecuperaCartellaApplicazione(ByRef DB As Odbc.OdbcConnection, ByVal Applicazione As String) As String
		Try
			RecuperaCartellaApplicazione = RecuperaCartellaApplicazione(DB, Nothing, Applicazione)
		Catch ex As Exception
			LogRecord(ex, "TelnoVan")
			RecuperaCartellaApplicazione = Nothing
		End Try
	End Function
	''' <summary>
	''' Takes the ASCX path configured for the program, passed through ValidateString before being
	''' placed inside the quoted literal, and returns only its directory part. If several rows
	''' match, the last one read wins; if none match, the result is "".
	''' </summary>
	Public Function RecuperaCartellaApplicazione(ByRef DB As Odbc.OdbcConnection, ByRef DBTran As Odbc.OdbcTransaction, ByVal Applicazione As String) As String
		Try
			Dim SQLStr As String = "SELECT " & _
			"ASCX " & _
			 "FROM an_app_conf " & _
			 "WHERE PROGRAMMA='" & ValidateString((Applicazione & "").Trim, MatchType.SQL) & "'"

			Dim DbCommand As Odbc.OdbcCommand = Nothing
			If DBTran Is Nothing Then
				DbCommand = New Odbc.OdbcCommand(SQLStr, DB)
			Else
				DbCommand = New Odbc.OdbcCommand(SQLStr, DB, DBTran)
			End If
			Dim DbDataAdapter As New Odbc.OdbcDataAdapter(DbCommand)
			Dim DatTable As New DataTable
			DbDataAdapter.Fill(DatTable)
			Dim RowsEnum As IEnumerator = DatTable.Rows.GetEnumerator
			Dim Cartella As String = ""
			Do While RowsEnum.MoveNext = True
				Cartella = (RowsEnum.Current.Item("ASCX") & "").Trim
			Loop

			' With forward slashes, "Apps/Sales/Orders.ascx" splits to the last segment
			' "Orders.ascx"; removing "/Orders.ascx" leaves "Apps/Sales", which is returned as
			' "Apps\Sales".
			If (Cartella & "").Trim.IndexOf("/") <> -1 Then
				'Provo ad isolare il percorso completo dell'uc
				Cartella = (Cartella & "").Trim.Replace("/" & (Cartella & "").Trim.Split("/").Last, "").Replace("/", "\")
			ElseIf (Cartella & "").Trim.IndexOf("\") <> -1 Then
				' Backslash paths keep their separators, so "Apps\Sales\Orders.ascx" becomes
				' "Apps\Sales". A bare file name with no separator falls through to "".
				Cartella = (Cartella & "").Trim.Replace("\" & (Cartella & "").Trim.Split("\").Last, "")
			Else
				Cartella = ""
			End If

			Return Cartella
		Catch ex As Exception
			LogRecord(ex, "TelnoVan")
			RecuperaCartellaApplicazione = Nothing
		End Try
	End Function
	Public Function GetApplication(ByVal Argomento As String, ByVal ifMobile As filtraMobile) As ArrayList
		Dim DB As New Odbc.OdbcConnection
		Try
			DB.ConnectionString = Login.DBString
			DB.Open()

			GetApplication = GetApplication(DB, Argomento, ifMobile)

			DB.Close()
			Exit Function
		Catch ex As Exception
			LogRecord(ex, "PWNET")
			GetApplication = Nothing
		Finally
			If DB.State <> ConnectionState.Closed Then DB.Close()
		End Try
	End Function
	''' <summary>
	''' Rows in pw_accessi_mod grant a program to the login's company in three ways: to its group
	''' and this user, to its group for any user (empty UTENTE), or to everyone (empty GRUPPO and
	''' UTENTE).
	''' </summary>
	Private Function GetApplication(ByRef DB As Odbc.OdbcConnection, ByVal Argomento As String, ByVal ifMobile As filtraMobile) As ArrayList
		Try
			Dim Collezione As New ArrayList

			Dim SQLStr As String = "SELECT DISTINCT PROGRAMMA FROM pw_accessi_mod"
			SQLStr = SQLStr & " WHERE AZIENDA=?"
			SQLStr = SQLStr & " AND ((GRUPPO=? AND (UTENTE=? OR UTENTE='')) OR (GRUPPO = '' AND UTENTE = ''))"
			SQLStr = SQLStr & " ORDER BY PROGRAMMA ASC"
			SQLStr = SQLStr & ";"

			Dim dap As New Odbc.OdbcDataAdapter(SQLStr, DB)
			' ODBC binds the ? placeholders by position, not by name, so these three AddWithValue
			' calls must stay in the same order as AZIENDA, GRUPPO, UTENTE in the SQL.
			dap.SelectCommand.Parameters.AddWithValue("@AZIENDA", Login.Azienda & "")
			dap.SelectCommand.Parameters.AddWithValue("@GRUPPO", Login.Gruppo & "")
			dap.SelectCommand.Parameters.AddWithValue("@UTENTE", Login.Utente & "")
			Dim dt As New DataTable
			dap.Fill(dt)
			Dim rec As IEnumerator = dt.Rows.GetEnumerator

			Dim Applicazione As ModuloApplicazione
			Do While rec.MoveNext = True
				' Loads the program-level record by passing an empty module name. An empty result
				' raises an exception, which the Catch turns into Nothing, so one unresolvable
				' program discards the whole list.
				Applicazione = RecuperaModuloApplicazione(DB, Nothing, rec.Current.Item("PROGRAMMA") & "", "")
				If (Applicazione.Applicazione & "").Trim = "" Then Throw New Exception("er_RecuperaModuloApplicazione_" & rec.Current.Item("PROGRAMMA"))

				' tutti keeps every module, mobile keeps only Mobile = True, and pwnet (or mostraNononMobile) keeps
				' only Mobile = False.
				If ((ifMobile = filtraMobile.tutti OrElse ifMobile = filtraMobile.mobile) AndAlso Applicazione.Mobile = True) OrElse _
				 ((ifMobile = filtraMobile.tutti OrElse ifMobile = filtraMobile.pwnet OrElse ifMobile = filtraMobile.mostraNononMobile) AndAlso Applicazione.Mobile = False) Then

					' A topic of Nothing applies no filter. "" keeps only modules with a blank
					' topic. Any other value must match the module's topic, ignoring case.
					Dim lCat As Boolean = False
					If Argomento Is Nothing Then
						lCat = True
					ElseIf Argomento = "" AndAlso (Applicazione.Argomento & "").Trim = "" Then
						lCat = True
					ElseIf Applicazione.Argomento.ToLower = Argomento.ToLower Then
						lCat = True
					End If

					If lCat = True Then
						Collezione.Add(Applicazione)
					End If
				End If
			Loop

			Return Collezione
		Catch ex As Exception
			LogRecord(ex, "PWNET")
			GetApplication = Nothing
		End Try
	End Function
	Public Function GetApplicationByDescLike(ByVal Argomento As String, ByVal ifMobile As filtraMobile, ByVal desc As String) As ArrayList
		Dim DB As New Odbc.OdbcConnection
		Try
			DB.ConnectionString = Login.DBString
			DB.Open()

			GetApplicationByDescLike = GetApplicationByDescLike(DB, Argomento, ifMobile, desc)

			DB.Close()
			Exit Function
		Catch ex As Exception
			LogRecord(ex, "PWNET")
			GetApplicationByDescLike = Nothing
		Finally
			If DB.State <> ConnectionState.Closed Then DB.Close()
		End Try
	End Function
	''' <summary>
	''' Searches the descriptions for the text in desc and returns the matching modules the login
	''' may see, filtered by mobile flag and topic in the same way as GetApplication.
	''' </summary>
	Private Function GetApplicationByDescLike(ByRef DB As Odbc.OdbcConnection, ByVal Argomento As String, ByVal ifMobile As filtraMobile, ByVal desc As String) As ArrayList
		Try
			Dim Collezione As New ArrayList

			Dim SQLStrFilter As String = ""
			Dim SQLStrWhere As String = ""

			'recupero descrizione nella lingua console, se vuota usiamo l'inglese, poi italiano
			Dim SQLStr As String = "SELECT DISTINCT PROGRAMMA, MODULO FROM an_app_desc WHERE LINGUA = ? AND VALORE LIKE '%" & ValidateString((desc & "").Trim, MatchType.SQL) & "%'"
			Dim dap As New Odbc.OdbcDataAdapter(SQLStr, DB)
			dap.SelectCommand.Parameters.AddWithValue("@LINGUA", Login.Lingua & "")
			Dim dt As New DataTable
			dap.Fill(dt)
			Dim rec As IEnumerator = dt.Rows.GetEnumerator
			' A fallback happens only when the previous language returned no rows at all: first
			' the login's language, then EN, then IT.
			If dt.Rows.Count <= 0 Then
				SQLStr = "SELECT DISTINCT PROGRAMMA, MODULO FROM an_app_desc WHERE LINGUA = 'EN' AND VALORE LIKE '%" & ValidateString((desc & "").Trim, MatchType.SQL) & "%'"
				dap = New Odbc.OdbcDataAdapter(SQLStr, DB)
				dt = New DataTable
				dap.Fill(dt)
				rec = dt.Rows.GetEnumerator
				If dt.Rows.Count <= 0 Then
					SQLStr = "SELECT DISTINCT PROGRAMMA, MODULO FROM an_app_desc WHERE LINGUA = 'IT' AND VALORE LIKE '%" & ValidateString((desc & "").Trim, MatchType.SQL) & "%'"
					dap = New Odbc.OdbcDataAdapter(SQLStr, DB)
					dt = New DataTable
					dap.Fill(dt)
					rec = dt.Rows.GetEnumerator
					If dt.Rows.Count <= 0 Then
						' No match in any of the three languages leaves rec as Nothing, which
						' skips the access query, and an empty list is returned.
						rec = Nothing
					End If
				End If
			End If

			'Recupero moduli App in Ac_Mod in base ai moduli trovati nelle descrizioni
			Dim osqlStrAcMod As String = ""
			Dim arFiltro As New ArrayList
			If rec IsNot Nothing Then
				Do While rec.MoveNext = True
					' Each description hit adds one pair of placeholders. Two hits give
					' "(PROGRAMMA = ? AND MODULO = ?) OR (PROGRAMMA = ? AND MODULO = ?) OR", and
					' arFiltro holds P1, M1, P2, M2 in that order.
					osqlStrAcMod &= " (PROGRAMMA  = ? AND MODULO = ?) OR"
					arFiltro.Add(rec.Current.Item("PROGRAMMA") & "")
					arFiltro.Add(rec.Current.Item("MODULO") & "")
				Loop
				' Removes the trailing "OR" left by the last iteration so the clause can be
				' wrapped in parentheses.
				If (osqlStrAcMod & "").Trim.EndsWith("OR") Then osqlStrAcMod = (osqlStrAcMod & "").Trim.Substring(0, ((osqlStrAcMod & "").Trim.Length - 2))
			End If

			'se ho trovato qualcosa recupero i moduli secondo le specifiche di visibilita dell'utente
			If (osqlStrAcMod & "").Trim <> "" Then
				SQLStr = "SELECT DISTINCT PROGRAMMA, MODULO FROM pw_accessi_mod"
				SQLStr = SQLStr & " WHERE AZIENDA=?"
				SQLStr = SQLStr & " AND ((GRUPPO=? AND (UTENTE=? OR UTENTE='')) OR (GRUPPO  = '' AND UTENTE = ''))"
				SQLStr = SQLStr & " AND (" & osqlStrAcMod & ")"
				SQLStr = SQLStr & " ORDER BY PROGRAMMA ASC, MODULO ASC"
				SQLStr = SQLStr & ";"
				dap = New Odbc.OdbcDataAdapter(SQLStr, DB)
				dap.SelectCommand.Parameters.AddWithValue("@AZIENDA", Login.Azienda & "")
				dap.SelectCommand.Parameters.AddWithValue("@GRUPPO", Login.Gruppo & "")
				dap.SelectCommand.Parameters.AddWithValue("@UTENTE", Login.Utente & "")
				' The filter values are appended after the three identity parameters, which
				' matches the placeholder order in the SQL. The shared name @FILTRO does not
				' matter because ODBC binds by position.
				For Each Filtro As Object In arFiltro
					dap.SelectCommand.Parameters.AddWithValue("@FILTRO", Filtro)
				Next
				dt = New DataTable
				dap.Fill(dt)
				rec = dt.Rows.GetEnumerator

				Dim Applicazione As ModuloApplicazione
				Do While rec.MoveNext = True
					Applicazione = RecuperaModuloApplicazione(DB, Nothing, rec.Current.Item("PROGRAMMA") & "", rec.Current.Item("MODULO") & "")
					If (Applicazione.Applicazione & "").Trim = "" Then Throw New Exception("er_RecuperaModuloApplicazione_" & rec.Current.Item("PROGRAMMA") & "_" & rec.Current.Item("MODULO"))

					' This test has no mostraNononMobile case, so with that value no module passes
					' here, unlike in GetApplication.
					If ((ifMobile = filtraMobile.tutti OrElse ifMobile = filtraMobile.mobile) AndAlso Applicazione.Mobile = True) OrElse _
					 ((ifMobile = filtraMobile.tutti OrElse ifMobile = filtraMobile.pwnet) AndAlso Applicazione.Mobile = False) Then

						Dim lCat As Boolean = False
						If Argomento Is Nothing Then
							lCat = True
						ElseIf Argomento = "" AndAlso (Applicazione.Argomento & "").Trim = "" Then
							lCat = True
						ElseIf Applicazione.Argomento.ToLower = Argomento.ToLower Then
							lCat = True
						End If

						If lCat = True Then
							Collezione.Add(Applicazione)
						End If
					End If
				Loop
			End If

			Return Collezione
		Catch ex As Exception
			LogRecord(ex, "PWNET")
			GetApplicationByDescLike = Nothing
		End Try
	End Function
	''' <summary>
	''' On failure this returns "" instead of Nothing, so callers can show the value without
	''' checking it.
	''' </summary>
	Public Function GetApplicationDesc(ByVal Programma As String, ByVal Modulo As String) As String
		Dim DB As New Odbc.OdbcConnection
		Try
			DB.ConnectionString = Login.DBString
			DB.Open()

			GetApplicationDesc = GetApplicationDesc(DB, Programma, Modulo)

			DB.Close()
			Exit Function
		Catch ex As Exception
			LogRecord(ex, Login.Utente)
			GetApplicationDesc = ""
		Finally
			If DB.State <> ConnectionState.Closed Then DB.Close()
		End Try
	End Function
	''' <summary>
	''' ExecuteScalar reads the first column of the first row or gives Nothing when no row exists.
	''' Concatenating with "" makes both a missing row and a blank VALORE trigger the EN fallback,
	''' and then the IT one.
	''' </summary>
	Public Function GetApplicationDesc(ByRef DBSys As Odbc.OdbcConnection, ByVal Programma As String, ByVal Modulo As String) As String
		Try
			Dim Valore As String = ""

			'recupero descrizione nella lingua console, se vuota usiamo l'inglese, poi italiano
			Dim SQLStr As String = "SELECT VALORE FROM an_app_desc WHERE PROGRAMMA = '" & ValidateString((Programma & "").Trim, MatchType.SQL) & "' AND MODULO = '" & ValidateString((Modulo & "").Trim, MatchType.SQL) & "' AND LINGUA = ?"
			Dim Comando As New Odbc.OdbcCommand(SQLStr, DBSys)
			Comando.Parameters.AddWithValue("@LINGUA", Login.Lingua & "")
			Valore = (Comando.ExecuteScalar & "").Trim
			If (Valore & "").Trim = "" Then
				SQLStr = "SELECT VALORE FROM an_app_desc WHERE PROGRAMMA = '" & ValidateString((Programma & "").Trim, MatchType.SQL) & "' AND MODULO = '" & ValidateString((Modulo & "").Trim, MatchType.SQL) & "' AND LINGUA = 'EN'"
				Comando = New Odbc.OdbcCommand(SQLStr, DBSys)
				Valore = (Comando.ExecuteScalar & "").Trim
				If (Valore & "").Trim = "" Then
					SQLStr = "SELECT VALORE FROM an_app_desc WHERE PROGRAMMA = '" & ValidateString((Programma & "").Trim, MatchType.SQL) & "' AND MODULO = '" & ValidateString((Modulo & "").Trim, MatchType.SQL) & "' AND LINGUA = 'IT'"
					Comando = New Odbc.OdbcCommand(SQLStr, DBSys)
					Valore = (Comando.ExecuteScalar & "").Trim
				End If
			End If

			Return Valore
		Catch ex As Exception
			LogRecord(ex, Login.Utente)
			GetApplicationDesc = ""
		End Try
	End Function
#End Region

#Region "Funzioni Argument"
	''' <summary>
	''' Reads the row the enumerator currently points to, so the caller must already have called
	''' MoveNext successfully. Every field except CODICE is forced to a string with &amp; "".
	''' </summary>
	Private Function RiempiStrutturaArgomento(ByVal RigheDati As IEnumerator) As Argument
		'Questa funzione riempe una struttura campi Argument
		Try
			Dim Argomento As New Argument
			With Argomento
				.Codice = RigheDati.Current.Item("CODICE")
				.Descrizione = RigheDati.Current.Item("DESCRIZIONE") & ""
				.Ordine = RigheDati.Current.Item("ORDINE") & ""
				.Hex = RigheDati.Current.Item("HEX") & ""
				.Icona = RigheDati.Current.Item("ICONA") & ""
				.Classe = RigheDati.Current.Item("CLASSE") & ""
			End With
			RiempiStrutturaArgomento = Argomento
		Catch ex As Exception
			LogRecord(ex, Login.Utente)
			RiempiStrutturaArgomento = Nothing
		End Try
	End Function
	Public Function GetArgument(ByVal Code As String) As Argument
		Dim DBSys As New Odbc.OdbcConnection
		Try
			DBSys.ConnectionString = Login.DBString
			DBSys.Open()

			GetArgument = GetArgument(DBSys, Nothing, Code)

			DBSys.Close()
			Exit Function
		Catch ex As Exception
			LogRecord(ex, Login.Utente)
			GetArgument = Nothing
		Finally
			If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
		End Try

	End Function
	Public Function GetArgument(ByRef DBSys As Odbc.OdbcConnection, ByVal Code As String) As Argument
		Try
			GetArgument = GetArgument(DBSys, Nothing, Code)
		Catch ex As Exception
			LogRecord(ex, Login.Utente)
			GetArgument = Nothing
		End Try

	End Function
	''' <summary>
	''' Only topics with a NULL or empty STATO are read. If no row matches, the result is a new,
	''' empty Argument rather than Nothing; Nothing is returned only when an error occurs.
	''' </summary>
	Public Function GetArgument(ByRef DBSys As Odbc.OdbcConnection, ByRef DBSysTran As Odbc.OdbcTransaction, ByVal Code As String) As Argument
		Try
			Dim Comando As String = "SELECT * FROM an_app_argo WHERE (STATO IS NULL OR STATO = '') AND CODICE = '" & ValidateString((Code & "").Trim, MatchType.SQL) & "'"

			Dim DbCommand As Odbc.OdbcCommand = Nothing
			If DBSysTran Is Nothing Then
				DbCommand = New Odbc.OdbcCommand(Comando, DBSys)
			Else
				DbCommand = New Odbc.OdbcCommand(Comando, DBSys, DBSysTran)
			End If
			Dim DbDataAdapter As New Odbc.OdbcDataAdapter(DbCommand)
			Dim DatTable As New DataTable
			DbDataAdapter.Fill(DatTable)
			Dim RowsEnum As IEnumerator = DatTable.Rows.GetEnumerator
			Dim Argomento As New Argument
			Do While RowsEnum.MoveNext = True
				' With several matching rows the last one wins. If filling a row fails, Nothing
				' overwrites any Argument read before it.
				Argomento = RiempiStrutturaArgomento(RowsEnum)
			Loop
			GetArgument = Argomento
		Catch ex As Exception
			LogRecord(ex, Login.Utente)
			GetArgument = Nothing
		End Try
	End Function
#End Region

End Class
