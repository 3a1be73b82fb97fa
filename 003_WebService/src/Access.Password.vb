' Runs the password operations of the web service: changing a password with the old one, creating
' a forgotten-password request, reading a reset request by token, and setting a new password from
' that token. Each public operation follows the same path. It checks the input and the
' Authorization header, opens an ODBC connection from PWLogin.DBString, and does its reads and
' writes in one transaction. On success it commits and sets the HTTP status; on any failure the
' Catch logs, rolls back and returns the exception's status and description.
' sendForgottenPasswordEmail and resetPasswordInfo replace the shared PWLogin and
' FunzioniPegasoWeb fields with the system login before their transaction. RecuperaRichiestaV2
' copies an existing device access request onto a new device id.
Imports System.Data.Odbc
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Net.Mail
Imports Newtonsoft.Json
Imports PWKernel
Imports PWReport
Imports TelnoVan
Imports TelnoVan.Extensions
Imports PWPasswordManager
Imports TelnoVanWS
Imports TelnoVanWS.TelnoVanWS
Imports Resources = WebService.Resources.Generic

Partial Public Class Access
	Implements TelnoVanWS.Access.IAccess

#Region "Members"
#End Region

#Region "API AccessData"

	''' <summary>
	''' Operation to change Password
	''' </summary>
	''' <param name="Data">Data required for changing password operation</param>
	''' <version>3.2407.15.0</version>
	Public Function changePassword(Data As TelnoVanWS.Access.ChangePasswordData) As GetResult(Of Boolean) Implements TelnoVanWS.Access.IAccess.changePassword
		' The connection is created outside the Try so the Finally can close it on every exit. The
		' transaction stays Nothing until begun, so the Catch rolls back only when a transaction
		' exists.
		Dim DBAuth As New OdbcConnection()
		Dim PwdTransaction As OdbcTransaction = Nothing
		Try
			Dim AuthorizationHeader As String = ""
			'Verify mandatory input parameters
			If Data Is Nothing OrElse Not Data.Valid Then
				Throw WSDescException.NoLog(HttpStatusCode.BadRequest, Resources.Generic.EX_InvalidData)
			End If
			' Compares the raw strings before any trimming or encryption, so "abc" and "abc "
			' count as different passwords here.
			If Data.OldPassword = Data.NewPassword Then
				Throw WSDescException.NoLog(HttpStatusCode.BadRequest, Resources.Generic.EX_NewOldPassword)
			End If

			' The pw-user header must be present and not blank; a missing or whitespace-only value
			' raises the missing-header error.
			Dim LoggedUsername As String = TelnoVanWS.TelnoVanWS.GetDataFromHeaders(Me.ctx, "pw-user")
			If LoggedUsername Is Nothing OrElse If(LoggedUsername, "").Trim = "" Then Throw WSDescException.MissingHeader("pw-user")

			AuthorizationHeader = TelnoVanWS.TelnoVanWS.GetDataFromHeaders(Me.ctx, "Authorization")

			' The request is refused with 401 only when the header fails NONE, SSO and every
			' external schema; passing any one is enough. BasicNoRole is not accepted here, unlike
			' the token-based operations below.
			If Not TelnoVanWS.TelnoVanWS.CheckAuthentication(AuthSchema.NONE, AuthorizationHeader) AndAlso
			   Not TelnoVanWS.TelnoVanWS.CheckAuthentication(AuthSchema.SSO, AuthorizationHeader) AndAlso
			   TelnoVanWS.TelnoVanWS.ExtAuthSchemas.All(Function(Schema) Not TelnoVanWS.TelnoVanWS.CheckAuthentication(Schema, AuthorizationHeader)) Then
				Throw New WSDescException(HttpStatusCode.Unauthorized, "Autorizzazione applicazione non valida", Resources.Generic.EX_RequestUnauthorized, TelnoVan.TelnoVan.LogLevel.Error, String.Empty)
			End If

			DBAuth.ConnectionString = PWLogin.DBString
			DBAuth.Open()

			' LoginData starts from PWLogin and gets the caller's username, the old password
			' encrypted by PWPassMan, empty company and group, and TipoLogin set to
			' Integer.MaxValue before GetLogin is called.
			Dim LoginData As TelnoVan.TelnoVan.StrutturaLogin = PWLogin
			With LoginData
				.Username = Data.Username
				.Password = PWPassMan.EncryptPWD(Data.OldPassword, True, PWLogin.Username)
				.Azienda = ""
				.Gruppo = ""
				.TipoLogin = Integer.MaxValue
			End With

			Dim StrutturaLogin As TelnoVan.TelnoVan.StrutturaLogin = Nothing
			' GetLogin returns an outcome and may fill StrutturaLogin. The filled structure is
			' adopted only when the outcome is not NONE, so LoginData then carries the stored
			' user's fields such as Utente and NomeUtente.
			Dim EsitoLogin As PWKernel.FunzioniPegasoWeb.EsitoLogin = FunzioniPegasoWeb.GetLogin(LoginData, GetRequestIP(), StrutturaLogin)

			If EsitoLogin <> PWKernel.FunzioniPegasoWeb.EsitoLogin.NONE Then
				If StrutturaLogin IsNot Nothing Then LoginData = StrutturaLogin
			End If

			'Gestione login fallito
			If EsitoLogin = PWKernel.FunzioniPegasoWeb.EsitoLogin.NONE Then
				' NONE means the login lookup itself failed; it is reported as a generic error
				' with IP, username and login type.
				Throw WSDescException.GenericError("er_GetLogin IP: '{0}' Usern: '{1}' Tipo: '{2}'", GetRequestIP(), Data.Username, LoginData.TipoLogin)
			End If

			' Expired accounts are not refused, so a user with an expired password can still
			' change it; locked accounts are refused below with 403.
			Dim UserLocked As Boolean = EsitoLogin = PWKernel.FunzioniPegasoWeb.EsitoLogin.LoginFailed_UserLocked
			Dim PasswordExpired As Boolean = EsitoLogin = PWKernel.FunzioniPegasoWeb.EsitoLogin.PasswordExpired

			Dim User As TelnoVanWS.Access.User = Nothing
			' A user is built when the account is locked, or when the login produced both a user
			' code and a password. Otherwise the response is 404 with IN_NoLogin. For example, a
			' wrong username with a non-locked outcome leaves Utente empty and ends here.
			If UserLocked OrElse (LoginData IsNot Nothing AndAlso LoginData.Utente <> "" AndAlso LoginData.Password <> "") Then
				User = New TelnoVanWS.Access.User() With {
					.userLocked = UserLocked,
					.code = If(LoginData.Utente, ""),
					.username = If(LoginData.Username, ""),
					.name = If(LoginData.NomeUtente, ""),
					.surname = If(LoginData.CognomeUtente, ""),
					.passwordExpired = PasswordExpired,
					.color = "#000000",
					.webServiceVersion = Me.Version,
					.activeAccess = New TelnoVanWS.Access.UserAccess With {.token = ""}
				}
				' An empty or blank Codice means the user record was not found. That is a generic
				' error, which the Catch turns into its status and description.
				Dim StrutturaUtente As PWKernel.FunzioniPegasoWeb.StrutturaUtente = FunzioniPegasoWeb.RecuperaUtente(DBAuth, If(LoginData.Utente, ""))
				If If(StrutturaUtente.Codice, "").Trim() = "" Then
					Throw WSDescException.GenericError("er_RecuperaUtente_{0}", LoginData.Utente)
				End If
				User.color = StrutturaUtente.Colore
				' Language falls back to "EN" when it is Nothing or empty.
				User.language = If(If(StrutturaUtente.Lingua, "") <> "", StrutturaUtente.Lingua, "EN")

				' The locked check comes after the record is loaded, so a locked user whose record
				' is missing gets the generic error rather than 403.
				If UserLocked Then
					Me.ctx.OutgoingResponse.StatusCode = HttpStatusCode.Forbidden
					Return New GetResult(Of Boolean)(False, Resources.Generic.IN_LockedUser)
				End If
			Else
				Me.ctx.OutgoingResponse.StatusCode = HttpStatusCode.NotFound
				Return New GetResult(Of Boolean)(False, Resources.Generic.IN_NoLogin)
			End If

			' The user record is read again, outside any transaction, for its complexity level,
			' company group, stored password and code.
			Dim UserSturct = FunzioniPegasoWeb.RecuperaUtente(DBAuth, LoginData.Utente)
			Dim Complexity As PWKernel.FunzioniPegasoWeb.Complessita = UserSturct.PassComplex

			' A user level of Nessuna defers to the company group's level, and the group must
			' exist. For example, a user with Nessuna in a group set to a higher level is held to
			' the group's level.
			If Complexity = PWKernel.FunzioniPegasoWeb.Complessita.Nessuna Then
				Dim GruppoAziendaStrut As PWKernel.FunzioniPegasoWeb.StrutturaGruppoAzienda = FunzioniPegasoWeb.RecuperaGruppoAzienda(DBAuth, UserSturct.GruppoAziende)
				If If(GruppoAziendaStrut.Codice, "").Trim() = "" Then
					Throw WSDescException.GenericError("er_RecuperaGruppoAzienda GruppoAz: '{0}'", UserSturct.GruppoAziende)
				End If
				Complexity = GruppoAziendaStrut.PassComplex
			End If

			' The new password's computed level is compared with the required one by order, and a
			' lower level gives 400. This happens before the transaction starts, so a too-weak
			' password touches no data.
			If TelnoVan.TelnoVan.CalcPwdComplexity(Data.NewPassword) < Complexity Then
				Throw WSDescException.NoLog(HttpStatusCode.BadRequest, Resources.Generic.EX_PasswordComplexity)
			End If

			' Verification, history check and update share this transaction, so a failure in a
			' later step rolls back the earlier ones in the Catch.
			PwdTransaction = DBAuth.BeginTransaction()

			' The old password is trimmed here, though it was encrypted untrimmed for the login
			' step above.
			If Not PWPassMan.VerifyPWD(DBAuth, PwdTransaction, Data.OldPassword.Trim(), UserSturct.Password, UserSturct.Codice) Then
				Throw WSDescException.NoLog(HttpStatusCode.BadRequest, Resources.Generic.EX_WrongOldPsw)
			End If

			' A False result means the new password matches one in the user's history, reported as
			' 400 EX_RecentPassword.
			If Not PWPassMan.CheckPWDHistory(DBAuth, PwdTransaction, Data.NewPassword.Trim(), UserSturct.Codice) Then
				Throw WSDescException.NoLog(HttpStatusCode.BadRequest, Resources.Generic.EX_RecentPassword)
			End If

			' The request token and Date.MinValue are passed through; a False result becomes a
			' generic error naming user and token.
			If Not FunzioniPegasoWeb.ModificaPasswordUtente(DBAuth, PwdTransaction, UserSturct.Codice, Data.NewPassword, Data.Token, Date.MinValue) Then
				Throw WSDescException.GenericError("ModificaPasswordUtente Utente: '{0}' Token '{1}'", UserSturct.Codice, Data.Token)
			End If

			' The connection is closed after commit, so the Finally skips its close because the
			' state is already Closed.
			PwdTransaction.Commit()
			DBAuth.Close()
			Me.ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK
			Return New GetResult(Of Boolean)(True, "")

		Catch ex As Exception
			' Every failure ends here, including the WSDescExceptions thrown above. It is logged,
			' the transaction is rolled back if begun, and False is returned with the exception's
			' status and description.
			Me.Log(ex)
			If PwdTransaction IsNot Nothing Then PwdTransaction.Rollback()
			Me.ctx.OutgoingResponse.StatusCode = ex.StatusCode
			Return New GetResult(Of Boolean)(False, ex.Description)
		Finally
			' Also covers the early 403 and 404 returns, which leave the connection open.
			If DBAuth.State <> ConnectionState.Closed Then DBAuth.Close()
		End Try
	End Function

	''' <summary>
	''' Send a  reset password mail for the user
	''' </summary>
	''' <param name="Data">The user account information</param>
	''' <version>3.2407.22.0</version>
	Public Function sendForgottenPasswordEmail(Data As TelnoVanWS.Access.ResetPasswordEmailData) As GetResult(Of TelnoVanWS.Access.ResetPasswordInfo) Implements TelnoVanWS.Access.IAccess.sendForgottenPasswordEmail
		Dim DBAuth As New OdbcConnection()
		Dim PwdTransaction As OdbcTransaction = Nothing
		Try
			Dim AuthorizationHeader As String = ""
			'Verify mandatory input parameters
			If Data Is Nothing OrElse (Data.User.IsEmpty AndAlso Data.Mail.IsEmpty) Then
				Throw WSDescException.NoLog(HttpStatusCode.BadRequest, Resources.Generic.EX_InvalidData)
			End If

			AuthorizationHeader = TelnoVanWS.TelnoVanWS.GetDataFromHeaders(Me.ctx, "Authorization")
			' Same schema test as changePassword, but BasicNoRole is also accepted.
			If Not TelnoVanWS.TelnoVanWS.CheckAuthentication(AuthSchema.NONE, AuthorizationHeader) AndAlso
			   Not TelnoVanWS.TelnoVanWS.CheckAuthentication(AuthSchema.SSO, AuthorizationHeader) AndAlso
			   Not TelnoVanWS.TelnoVanWS.CheckAuthentication(AuthSchema.BasicNoRole, AuthorizationHeader) AndAlso
			   TelnoVanWS.TelnoVanWS.ExtAuthSchemas.All(Function(Schema) Not TelnoVanWS.TelnoVanWS.CheckAuthentication(Schema, AuthorizationHeader)) Then
				Throw New WSDescException(HttpStatusCode.Unauthorized, "Autorizzazione applicazione non valida", Resources.Generic.EX_RequestUnauthorized, TelnoVan.TelnoVan.LogLevel.Error, String.Empty)
			End If

			' The reset URL must be configured before any database work; it is handed to
			' CreaRichiestaResetPassword for building the request.
			Dim UrlResetPass As String = System.Configuration.ConfigurationManager.AppSettings("URL_RESET_PASSWORD")
			If UrlResetPass.IsEmpty Then Throw WSDescException.GenericError("Configurazione URL_RESET_PASSWORD mancante")

			DBAuth.ConnectionString = PWLogin.DBString
			DBAuth.Open()

			'Carico la password di sistema prima di eseguire la transaction
			PWLogin = FunzioniPegasoWeb.CaricaLoginSystem(DBAuth, Nothing, PWLogin.Azienda)
			' PWLogin has just been replaced by the system login, loaded over the open connection
			' with no transaction, and FunzioniPegasoWeb is rebuilt on it. Both are instance
			' fields, so the rest of this call, including the later PWLogin.DBString lookup, uses
			' the system login.
			FunzioniPegasoWeb = New PWKernel.FunzioniPegasoWeb(PWLogin)

			PwdTransaction = DBAuth.BeginTransaction()

			Dim User As String = ""
			Dim Mail As String = ""
			Dim App As PWKernel.FunzioniWS.PWApplication = Nothing
			' The origin suggestion selects the application. Only the Errore result aborts; any
			' other result continues with App as returned.
			If FunzioniWS.RecuperaApplicazione(DBAuth, PwdTransaction, Data.OriginSuggestion, App) = TelnoVan.TelnoVan.stResult.Errore Then
				Throw WSDescException.GenericError("er_RecuperaApplicazione_{0}", Data.OriginSuggestion)
			End If
			' Reads the caller's remote endpoint from the WCF message properties; its address
			' identifies the requester when Data.UserID is empty.
			Dim operationContext As System.ServiceModel.OperationContext = System.ServiceModel.OperationContext.Current
			Dim prop As System.ServiceModel.Channels.MessageProperties = operationContext.IncomingMessageProperties
			Dim RemoteEndpointProperty As System.ServiceModel.Channels.RemoteEndpointMessageProperty = prop(System.ServiceModel.Channels.RemoteEndpointMessageProperty.Name)

			Dim RichiestaResetPassword As TelnoVan.TelnoVan.RichiestaResetPassword = Nothing
			' The current UI culture's two-letter code, lowercased (for example "it"), is passed
			' as the language. The call fills RichiestaResetPassword, and an unsuccessful response
			' becomes a 500 with its internal error and description.
			Dim Response = FunzioniPegasoWeb.CreaRichiestaResetPassword(DBAuth, PwdTransaction, Data.User, Data.Mail, If(Data.UserID.IsEmpty, RemoteEndpointProperty.Address, Data.UserID), App, UrlResetPass, Threading.Thread.CurrentThread.CurrentUICulture.TwoLetterISOLanguageName.ToLower(), RichiestaResetPassword)
			If Not Response.Successo Then
				Throw New WSDescException(HttpStatusCode.InternalServerError, Response.ErroreInterno, Response.DescErrore)
			End If
			Dim Info As New TelnoVanWS.Access.ResetPasswordInfo
			Info.Origin = RichiestaResetPassword.Provenienza
			' The display name is read from an_utenti by CODICE as NOME, a space, then COGNOME. It
			' goes through PWLogin.DBString and the Utility helper, not the open transaction.
			Info.User = New GenericCodeValue(Of String)(RichiestaResetPassword.Utente, CStr(Me.Utility.GetCodeValue(PWLogin.DBString, "an_utenti", RichiestaResetPassword.Utente, "CODICE", "CONCAT(NOME,' ',COGNOME) ", False, Nothing, "")))
			' Only a masked form of the stored mail is returned to the caller.
			Info.Mail = MaskEmail(RichiestaResetPassword.Mail)

			' The reset request persists only if every step above succeeded; any throw rolls it
			' back in the Catch.
			PwdTransaction.Commit()
			DBAuth.Close()
			Me.ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK
			Return New GetResult(Of TelnoVanWS.Access.ResetPasswordInfo)(Info, "")
		Catch ex As Exception
			Me.Log(ex)
			If PwdTransaction IsNot Nothing Then PwdTransaction.Rollback()
			Me.ctx.OutgoingResponse.StatusCode = ex.StatusCode
			Return New GetResult(Of TelnoVanWS.Access.ResetPasswordInfo)(Nothing, ex.Description)
		Finally
			If DBAuth.State <> ConnectionState.Closed Then DBAuth.Close()
		End Try
	End Function


	''' <summary>
	''' Get a  reset password request info
	''' </summary>
	''' <param name="Token">The token for request info retrieve</param>
	''' <version>3.2407.22.0</version>
	Public Function resetPasswordInfo(Token As String) As GetResult(Of TelnoVanWS.Access.ResetPasswordInfo) Implements TelnoVanWS.Access.IAccess.resetPasswordInfo
		Dim StatusCode As HttpStatusCode = HttpStatusCode.OK
		Dim DBAuth As New OdbcConnection()
		Dim PwdTransaction As OdbcTransaction = Nothing
		Try
			Dim AuthorizationHeader As String = ""
			'Verify mandatory input parameters
			If Token Is Nothing OrElse Token.IsEmpty Then
				Throw WSDescException.NoLog(HttpStatusCode.BadRequest, Resources.Generic.EX_InvalidData)
			End If

			AuthorizationHeader = TelnoVanWS.TelnoVanWS.GetDataFromHeaders(Me.ctx, "Authorization")
			If Not TelnoVanWS.TelnoVanWS.CheckAuthentication(AuthSchema.NONE, AuthorizationHeader) AndAlso
			   Not TelnoVanWS.TelnoVanWS.CheckAuthentication(AuthSchema.SSO, AuthorizationHeader) AndAlso
			   Not TelnoVanWS.TelnoVanWS.CheckAuthentication(AuthSchema.BasicNoRole, AuthorizationHeader) AndAlso
			   TelnoVanWS.TelnoVanWS.ExtAuthSchemas.All(Function(Schema) Not TelnoVanWS.TelnoVanWS.CheckAuthentication(Schema, AuthorizationHeader)) Then
				Throw New WSDescException(HttpStatusCode.Unauthorized, "Autorizzazione applicazione non valida", Resources.Generic.EX_RequestUnauthorized, TelnoVan.TelnoVan.LogLevel.Error, String.Empty)
			End If

			DBAuth.ConnectionString = PWLogin.DBString
			DBAuth.Open()

			'Carico la password di sistema prima di eseguire la transaction
			PWLogin = FunzioniPegasoWeb.CaricaLoginSystem(DBAuth, Nothing, PWLogin.Azienda)
			' As in sendForgottenPasswordEmail, the shared login fields switch to the system login
			' before the transaction, and that state stays on the instance.
			FunzioniPegasoWeb = New PWKernel.FunzioniPegasoWeb(PWLogin)

			PwdTransaction = DBAuth.BeginTransaction()

			Dim RichiestaResetPass As TelnoVan.TelnoVan.RichiestaResetPassword = Nothing
			' Errore is a generic error, NonPresente is 404 with IN_NotFound, and any other result
			' means the request was found and RichiestaResetPass is filled.
			Select Case FunzioniPegasoWeb.RecuperaRichiestaResetPassword(DBAuth, PwdTransaction, Token, RichiestaResetPass)
				Case TelnoVan.TelnoVan.stResult.Errore
					Throw WSDescException.GenericError("er_RecuperaRichiestaResetPassword Token: '{0}'", Token)
				Case TelnoVan.TelnoVan.stResult.NonPresente
					Me.ctx.OutgoingResponse.StatusCode = HttpStatusCode.NotFound
					Return New GetResult(Of TelnoVanWS.Access.ResetPasswordInfo)(Nothing, Resources.Generic.IN_NotFound)
				Case Else
					' The expiry is compared with local Date.Now. An expired token gives 403
					' through the Catch, which also rolls back.
					If RichiestaResetPass.DataScadenza < Date.Now Then
						Throw WSDescException.NoLog(HttpStatusCode.Forbidden, Resources.Generic.EX_TokenExipred)
					End If

					Dim Info As New TelnoVanWS.Access.ResetPasswordInfo
					Info.Origin = RichiestaResetPass.Provenienza
					Info.User = New GenericCodeValue(Of String)(RichiestaResetPass.Utente, CStr(Me.Utility.GetCodeValue(PWLogin.DBString, "an_utenti", RichiestaResetPass.Utente, "CODICE", "CONCAT(NOME,' ',COGNOME) ", False, Nothing, "")))
					Info.Mail = MaskEmail(RichiestaResetPass.Mail)

					' The transaction holds only reads here and is committed on success.
					PwdTransaction.Commit()
					DBAuth.Close()
					Me.ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK
					Return New GetResult(Of TelnoVanWS.Access.ResetPasswordInfo)(Info, "")
			End Select

		Catch ex As Exception
			Me.Log(ex)
			If PwdTransaction IsNot Nothing Then PwdTransaction.Rollback()
			Me.ctx.OutgoingResponse.StatusCode = ex.StatusCode
			Return New GetResult(Of TelnoVanWS.Access.ResetPasswordInfo)(Nothing, ex.Description)
		Finally
			If DBAuth.State <> ConnectionState.Closed Then DBAuth.Close()
		End Try
	End Function

	Private Function MaskEmail(Email As String) As String
		Dim StartIdx As Integer = 1
		Dim EndIdx As Integer = Email.LastIndexOf("@"c) - 1
		If EndIdx > StartIdx Then
			Dim MaxOcc = EndIdx - StartIdx
			Return Email.Remove(StartIdx, MaxOcc).Insert(StartIdx, New String("*"c, MaxOcc))
		Else
			Return Email
		End If
	End Function

	''' <summary>
	''' Operation to change Password by reset password request token
	''' </summary>
	''' <param name="Data">Data required for changing password operation</param>
	''' <version>3.2407.22.0</version>
	Public Function resetPassword(Data As TelnoVanWS.Access.ResetPasswordData) As GetResult(Of Boolean) Implements TelnoVanWS.Access.IAccess.resetPassword
		Dim DBAuth As New OdbcConnection()
		Dim PwdTransaction As OdbcTransaction = Nothing
		Try
			Dim AuthorizationHeader As String = ""
			'Verify mandatory input parameters
			If Data Is Nothing OrElse Data.Token.IsEmpty OrElse Data.NewPassword.IsEmpty Then
				Throw WSDescException.NoLog(HttpStatusCode.BadRequest, Resources.Generic.EX_InvalidData)
			End If

			AuthorizationHeader = TelnoVanWS.TelnoVanWS.GetDataFromHeaders(Me.ctx, "Authorization")
			If Not TelnoVanWS.TelnoVanWS.CheckAuthentication(AuthSchema.NONE, AuthorizationHeader) AndAlso
			   Not TelnoVanWS.TelnoVanWS.CheckAuthentication(AuthSchema.SSO, AuthorizationHeader) AndAlso
			   Not TelnoVanWS.TelnoVanWS.CheckAuthentication(AuthSchema.BasicNoRole, AuthorizationHeader) AndAlso
			   TelnoVanWS.TelnoVanWS.ExtAuthSchemas.All(Function(Schema) Not TelnoVanWS.TelnoVanWS.CheckAuthentication(Schema, AuthorizationHeader)) Then
				Throw New WSDescException(HttpStatusCode.Unauthorized, "Autorizzazione applicazione non valida", Resources.Generic.EX_RequestUnauthorized, TelnoVan.TelnoVan.LogLevel.Error, String.Empty)
			End If

			' Unlike resetPasswordInfo, this operation keeps PWLogin as it stands and does not
			' load the system login.
			DBAuth.ConnectionString = PWLogin.DBString
			DBAuth.Open()

			PwdTransaction = DBAuth.BeginTransaction()

			Dim RichiestaResetPass As TelnoVan.TelnoVan.RichiestaResetPassword = Nothing
			' Uses the same lookup and outcomes as resetPasswordInfo; the found request names the
			' user whose password changes.
			Select Case FunzioniPegasoWeb.RecuperaRichiestaResetPassword(DBAuth, PwdTransaction, Data.Token, RichiestaResetPass)
				Case TelnoVan.TelnoVan.stResult.Errore
					Throw WSDescException.GenericError("er_RecuperaRichiestaResetPassword Token: '{0}'", Data.Token)
				Case TelnoVan.TelnoVan.stResult.NonPresente
					Me.ctx.OutgoingResponse.StatusCode = HttpStatusCode.NotFound
					Return New GetResult(Of Boolean)(False, Resources.Generic.IN_NotFound)
				Case Else
					' The status is set to Forbidden here, and again by the Catch from the
					' exception's status.
					If RichiestaResetPass.DataScadenza < Date.Now Then
						Me.ctx.OutgoingResponse.StatusCode = HttpStatusCode.Forbidden
						Throw WSDescException.NoLog(HttpStatusCode.Forbidden, Resources.Generic.EX_TokenExipred)
					End If
					' No old password is needed: a valid, unexpired token is the only proof, and
					' the user is read inside the transaction.
					Dim UserStruct = FunzioniPegasoWeb.RecuperaUtente(DBAuth, PwdTransaction, RichiestaResetPass.Utente)
					Dim Complexity As PWKernel.FunzioniPegasoWeb.Complessita = UserStruct.PassComplex

					' Same complexity rule as changePassword: a user level of Nessuna falls back
					' to the company group's level.
					If Complexity = PWKernel.FunzioniPegasoWeb.Complessita.Nessuna Then
						Dim GruppoAziendaStrut As PWKernel.FunzioniPegasoWeb.StrutturaGruppoAzienda = FunzioniPegasoWeb.RecuperaGruppoAzienda(DBAuth, PwdTransaction, UserStruct.GruppoAziende)
						If If(GruppoAziendaStrut.Codice, "").Trim() = "" Then
							Throw WSDescException.GenericError("er_RecuperaGruppoAzienda GruppoAz: '{0}'", UserStruct.GruppoAziende)
						End If
						Complexity = GruppoAziendaStrut.PassComplex
					End If

					If TelnoVan.TelnoVan.CalcPwdComplexity(Data.NewPassword) < Complexity Then
						Throw WSDescException.NoLog(HttpStatusCode.BadRequest, Resources.Generic.EX_PasswordComplexity)
					End If

					' The trimmed new password is checked against history, while the untrimmed
					' value is what gets stored below.
					If Not PWPassMan.CheckPWDHistory(DBAuth, PwdTransaction, Data.NewPassword.Trim(), UserStruct.Codice) Then
						Throw WSDescException.NoLog(HttpStatusCode.BadRequest, Resources.Generic.EX_RecentPassword)
					End If

					' The reset token goes with the new password to ModificaPasswordUtente, and a
					' False result becomes a generic error.
					If Not FunzioniPegasoWeb.ModificaPasswordUtente(DBAuth, PwdTransaction, UserStruct.Codice, Data.NewPassword, Data.Token, Date.MinValue) Then
						Throw WSDescException.GenericError("ModificaPasswordUtente Utente: '{0}' Token '{1}'", UserStruct.Codice, Data.Token)
					End If

					PwdTransaction.Commit()
					DBAuth.Close()
					Me.ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK
					Return New GetResult(Of Boolean)(True, "")
			End Select
		Catch ex As Exception
			Me.Log(ex)
			If PwdTransaction IsNot Nothing Then PwdTransaction.Rollback()
			Me.ctx.OutgoingResponse.StatusCode = ex.StatusCode
			Return New GetResult(Of Boolean)(False, ex.Description)
		Finally
			If DBAuth.State <> ConnectionState.Closed Then DBAuth.Close()
		End Try
	End Function

	''' <summary>
	''' Re-runs the initialisation with the ID_INSTALL app setting and reports the result as a fixed
	''' text. A failure is logged and answered with the not-reloaded text instead of being thrown.
	''' </summary>
	Public Function ReloadSSOConf() As String
		Try
			ObnoNo.Utils.Init(System.Configuration.ConfigurationManager.AppSettings("ID_INSTALL"))
			Return "config reloaded successfully"
		Catch ex As Exception
			Me.Log(ex)
		End Try
		Return "config NOT reloaded"
	End Function
#End Region

       'Carica un'autorizzazione già presente, se OK la ribadisce 
       Private Function RecuperaRichiestaV2(DBAuth As OdbcConnection, deviceIdV2 As String, email As String, application As String, RichiestaOrigine As Tuple(Of FunzioniWS.MobileUser, FunzioniWS.MobileDevice, FunzioniWS.MobileRequest)) As Tuple(Of FunzioniWS.MobileUser, FunzioniWS.MobileDevice, FunzioniWS.MobileRequest)
           ' Returns Nothing when deviceIdV2 is empty. Otherwise it returns the access request
           ' stored for email, device and application; if none exists, it raises 401
           ' EX_AccessRequestNotFound.
           Dim RichiestaV2 As Tuple(Of FunzioniWS.MobileUser, FunzioniWS.MobileDevice, FunzioniWS.MobileRequest) = Nothing
           If deviceIdV2.IsNotEmpty Then
               RichiestaV2 = FunzioniWS.RecuperaRichiestaAccesso(DBAuth, email, deviceIdV2, application)
               If RichiestaV2 Is Nothing Then Throw New WSDescException(HttpStatusCode.Unauthorized, "er_RecuperaRichiestaAccesso Email: '{0}' Device: '{1}' App: '{2}'", Resources.Generic.EX_AccessRequestNotFound, TelnoVan.TelnoVan.LogLevel.Error, email, deviceIdV2, application)
               ' Copying happens only when the origin holds user, device and request, while the
               ' stored entry for the new device has only the user.
               If RichiestaOrigine.Item1 IsNot Nothing AndAlso RichiestaOrigine.Item2 IsNot Nothing AndAlso RichiestaOrigine.Item3 IsNot Nothing AndAlso
                  RichiestaV2.Item1 IsNot Nothing AndAlso RichiestaV2.Item2 Is Nothing AndAlso RichiestaV2.Item3 Is Nothing Then
                   Dim PwdTransaction As OdbcTransaction = Nothing
                   Try
                       ' This transaction is opened on the caller's connection and committed or
                       ' rolled back here.
                       PwdTransaction = DBAuth.BeginTransaction()
                       ' The origin device and request are copied with their id fields set to the
                       ' new device id, so the inserted request belongs to deviceIdV2.
                       Dim Device As New FunzioniWS.MobileDevice(RichiestaOrigine.Item2) With {.id = deviceIdV2}
                       Dim Req As New FunzioniWS.MobileRequest(RichiestaOrigine.Item3) With {.deviceId = deviceIdV2}
                       Dim RichiestaAccesso As New FunzioniWS.AccessRequest(RichiestaOrigine.Item1, Device, Req)
                       ' The access request is inserted with the Richiesto and Retry actions, the
                       ' origin's approver and the stored user's language.
                       If Not FunzioniWS.InserisciRichiestaAccesso(DBAuth, PwdTransaction, RichiestaAccesso, PWKernel.FunzioniWS.AzioneAccessi.Richiesto, PWKernel.FunzioniWS.AzioneAccessi.Retry, RichiestaOrigine.Item3.utenteApprovazione, RichiestaV2.Item1.lingua) Then Throw WSDescException.GenericError("er_InserisciRichiestaAccesso Email: '{0}' Device: '{1}' App: '{2}'", email, deviceIdV2, application)
                       ' Manager data is copied only when the origin request has a manager email.
                       If RichiestaOrigine.Item3.emailResponsabile.IsNotEmpty Then
                           Dim ApprovalData As New FunzioniWS.ApprovalData(RichiestaOrigine.Item3.emailResponsabile, email, deviceIdV2, Date.Now, application)
                           If Not FunzioniWS.AggiornaDatiManagerRichiestaAccesso(DBAuth, PwdTransaction, ApprovalData, False) Then Throw WSDescException.GenericError("er_AggiornaDatiManagerRichiestaAccesso Email: '{0}' Device: '{1}' App: '{2}'", email, deviceIdV2, application)
                       End If
                       ' The approval state is copied only when the origin's approval date is
                       ' valid, so an unapproved origin leaves the new request pending.
                       If RichiestaOrigine.Item3.dataApprovazione.IsValidDate() Then
                           If Not FunzioniWS.CambiaStatoApprovazioneAccesso(DBAuth, PwdTransaction, email, deviceIdV2, application, RichiestaOrigine.Item3.statoApprovazione) Then Throw WSDescException.GenericError("er_AggiornaDatiManagerRichiestaAccesso Email: '{0}' Device: '{1}' App: '{2}'", email, deviceIdV2, application)
                       End If
                       PwdTransaction.Commit()
                       ' After commit, the stored user is paired with the new device and request
                       ' objects, so the caller sees the copied data without reading it again.
                       RichiestaV2 = New Tuple(Of FunzioniWS.MobileUser, FunzioniWS.MobileDevice, FunzioniWS.MobileRequest)(RichiestaV2.Item1, Device, Req)
                   Catch ex As Exception
                       ' The failure is logged and rolled back, then rethrown so the caller's own
                       ' handling decides the response.
                       Me.Log(ex)
                       If PwdTransaction IsNot Nothing Then
                           PwdTransaction.TryRollback()
                       End If
                       Throw
                   End Try
               End If
           End If
           Return RichiestaV2
       End Function

End Class
