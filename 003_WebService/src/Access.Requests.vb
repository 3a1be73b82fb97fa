' Handles a mobile application's access requests and lists the companies a logged-in user may
' enter. getAccessRequest, requireAccess and requireNewAccess each check the Authorization header,
' read the caller's e-mail, device and application from pw-* headers, and look up the stored
' user/device/request triple with RecuperaRichiestaAccesso. When a pw-device-v2 header is present,
' it takes the place of the plain device id. requireAccess and requireNewAccess write inside one
' ODBC transaction that is committed at the end and rolled back in the catch. Every public method
' turns an exception into the response's HTTP status plus a GetResult carrying the exception
' description, after logging it.
Imports System.Data.Odbc
Imports System.Net
Imports System.ServiceModel.Web
Imports System.Web
Imports PWKernel.FunzioniWS
Imports TelnoVan
Imports TelnoVan.Extensions
Imports TelnoVanWS
Imports TelnoVanWS.Access
Imports WebService.Resources

Partial Public Class Access
	Implements IAccess

#Region "Declarations"
#End Region
#Region "Private"
	''' <summary>
	''' Returns a uniformly distributed random number from 10000 to 99998 inclusive, drawn from the
	''' cryptographic generator by rejection sampling.
	''' </summary>
	Private Shared Function CreateSalt() As Integer
		Const minValue As UInteger = 10000UI
		Const range As UInteger = 89999UI
		' limit is the largest multiple of range that fits in a UInteger (89999 × 47722 =
		' 4294932278). Drawing again whenever value is at or above it gives every residue of value
		' Mod range the same number of source values, so no salt is favoured.
		Dim limit As UInteger = UInteger.MaxValue - (UInteger.MaxValue Mod range)
		Dim bytes(3) As Byte
		Dim value As UInteger
		Using rng As New System.Security.Cryptography.RNGCryptoServiceProvider()
			' Four random bytes become one UInt32; the loop repeats only for the rare draws that
			' land in the uneven top slice.
			Do
				rng.GetBytes(bytes)
				value = BitConverter.ToUInt32(bytes, 0)
			Loop While value >= limit
		End Using
		' Worked case: value 100000 gives 100000 Mod 89999 = 10001, so the salt is 20001. The
		' largest result, 99998, fits easily in an Integer.
		Return CInt(minValue + (value Mod range))
	End Function

	''' <summary>
	''' Fills ObjLogin.CompanyList with the companies the user has active rows for in pw_accessi,
	''' keeping only companies whose own database has at least one warehouse with LETTORE = 1.
	''' Returns False on any failure outside the per-company query, leaving whatever was added up to
	''' that point in the list.
	''' </summary>
	Private Function GetCompanyList(ByRef ObjLogin As TelnoVanWS.Access.Login) As Boolean
		Dim Connection As New OdbcConnection
		Dim ConnectionCompany As New OdbcConnection
		Try
			Connection.ConnectionString = PWLogin.DBString
			Connection.Open()

			' The list is replaced on every call, so entries from an earlier call do not survive.
			ObjLogin.CompanyList = New List(Of TelnoVanWS.Access.CompanyDescription)
			ObjLogin.Company = PWLogin.Azienda

			' i numbers only the companies actually added, so Keys run 0, 1, 2… with no gaps even
			' when companies are skipped.
			Dim i As Integer = 0
			Dim lCompany As New List(Of TelnoVanWS.Access.CompanyDescription)

			Dim SQL As String = "SELECT " & _
				"DISTINCT AZIENDA " & _
				"FROM pw_accessi " & _
				"WHERE" & _
				" STATO='' AND" & _
				" UTENTE=?;"
			Dim Command As New OdbcCommand(SQL, Connection)
			Command.Parameters.AddWithValue("UTENTE", PWLogin.Utente)
			Dim Adapter As New OdbcDataAdapter(Command)
			Dim dt As New DataTable

			Adapter.Fill(dt)
			For Each row In dt.Rows
				' A company whose record has a null or blank code aborts the whole method through
				' the outer catch, rather than being skipped.
				Dim vAZIENDA = FunzioniPegasoWeb.RecuperaAzienda(Connection, row("AZIENDA"))
				If If(vAZIENDA.Codice, "").Trim = "" Then
					Throw New Exception("er_RecuperaAzienda_" & row("AZIENDA"))
				End If
				' Only companies with an empty Stato are probed; the others are silently left out
				' of the list.
				If vAZIENDA.Stato = "" Then
					' One connection object is reused for every company. Its connection string is
					' reset to that company's decrypted database string and it is closed at the
					' end of each iteration before the next Open.
					ConnectionCompany.ConnectionString = Utility.DecryptData(vAZIENDA.DBString)
					ConnectionCompany.Open()
					' A failing warehouse query is logged and only that company is left out. A
					' failure in the Open above is not caught here and ends the whole method with
					' False.
					Try
						SQL = "SELECT COUNT(*) FROM an_magazzini WHERE LETTORE = 1;"
						Command = New OdbcCommand(SQL, ConnectionCompany)
						' ExecuteScalar returns an Object, so this comparison relies on late
						' binding. A company with zero reader warehouses is not listed.
						If Command.ExecuteScalar > 0 Then
							Dim c As New TelnoVanWS.Access.CompanyDescription
							c.Key = i
							c.Code = vAZIENDA.Codice
							c.Description = vAZIENDA.Descrizione
							c.Color = vAZIENDA.ColoreAzienda
							ObjLogin.CompanyList.Add(c)
							i = i + 1
						End If
					Catch ex As Exception
						Log(ex)
					End Try
					ConnectionCompany.Close()
				End If
			Next
			Connection.Close()

			Return True

		Catch ex As Exception

			Log(ex)
			Return False

		Finally

			' The Finally block closes whichever connections an exception left open, covering both
			' the success path and the failure path.
			If Connection.State <> ConnectionState.Closed Then Connection.Close()

			If ConnectionCompany.State <> ConnectionState.Closed Then
				ConnectionCompany.Close()
			End If

		End Try

	End Function
#End Region

#Region "Access"
	''' <summary>
	''' Reports the state of the caller's access request as a status code, the number of attempts
	''' left and the user's e-mail. Applications that need no approval are always reported as
	''' approved.
	''' </summary>
	Public Function getAccessRequest() As GetResult(Of TelnoVanWS.Access.AccessRequestStatus) Implements IAccess.getAccessRequest
		Dim vConnection As New OdbcConnection

		Try

			' A missing header becomes an empty string. The request passes when it matches either
			' the None or the Standalone scheme.
			Dim authorization As String = If(TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "Authorization"), "")
			If Not TelnoVanWS.TelnoVanWS.CheckAuthentication(TelnoVanWS.TelnoVanWS.AuthSchema.None, authorization) AndAlso Not TelnoVanWS.TelnoVanWS.CheckAuthentication(TelnoVanWS.TelnoVanWS.AuthSchema.Standalone, authorization) Then
				Throw New WSDescException(HttpStatusCode.Unauthorized, "Autorizzazione applicazione non valida", Generic.EX_RequestUnauthorized, TelnoVan.TelnoVan.LogLevel.DEBUG, String.Empty)
			End If

			Dim emailUtente As String = If(TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "pw-email"), "")
			Dim deviceId As String = If(TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "pw-device"), "")
			Dim deviceIdV2 As String = If(TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "pw-device-v2"), "")
			Dim applicazione As String = If(TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "pw-application"), "")
			' An absent or legacy "pegaso" application name is mapped to "PEGASOAPP"; the same
			' mapping is applied in requireAccess and requireNewAccess.
			If applicazione.IsEmpty OrElse applicazione = "pegaso" Then applicazione = "PEGASOAPP"

			'default result
			Dim statoUtente As TelnoVanWS.Access.AccessRequestStatus.AccessStatus = TelnoVanWS.Access.AccessRequestStatus.AccessStatus.NO_REQUEST
			'default max attempt
			Dim fnWS As New PWKernel.FunzioniWS(PWLogin)
			' Starts at the configured maximum and is later reduced by the attempts already
			' recorded on the request.
			Dim tentativiMassimi As Integer = fnWS.MAX_ATTEMPTS

			vConnection.ConnectionString = PWLogin.DBString
			vConnection.Open()

			'recupero applicazione, tentativi ancora possibili e 
			Dim vApplicazione As PWApplication = Nothing
			' The application lookup uses its own short-lived connection, separate from
			' vConnection. ERR becomes a generic error and NOREC becomes 404.
			Using vConnectionDB As New OdbcConnection(PWLogin.DBString)
				vConnectionDB.Open()
				Select Case fnWS.RecuperaApplicazione(vConnectionDB, Nothing, applicazione, vApplicazione)
					Case TelnoVan.TelnoVan.stResult.ERR
						Throw WSDescException.GenericError("er_RecuperaApplicazione_{0}", applicazione)
					Case TelnoVan.TelnoVan.stResult.NOREC
						Throw New WSDescException(HttpStatusCode.NotFound, Generic.EX_ApplicationNotFound, Generic.EX_ApplicationNotFound, TelnoVan.TelnoVan.LogLevel.DEBUG, applicazione)
				End Select
			End Using

			'se l'approvazione non è richiesta ritorno subito
			If vApplicazione.ApprovalType = ApprovalType.NoApproval Then
				' For NoApproval applications the answer is APPROVED_REQUEST with 0 attempts, and
				' the stored request is never read.
				ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK
				Dim d As New TelnoVanWS.Access.AccessRequestStatus(TelnoVanWS.Access.AccessRequestStatus.AccessStatus.APPROVED_REQUEST, 0, emailUtente)
				Return New GetResult(Of TelnoVanWS.Access.AccessRequestStatus)(d, "")
			End If

			'recupero richiesta accesso
			Dim vRichiesta = fnWS.RecuperaRichiestaAccesso(vConnection, emailUtente, deviceId, applicazione)
			' A Nothing tuple means the lookup itself failed, which is answered with 401. A tuple
			' whose items are Nothing is a normal "nothing found" case handled below.
			If vRichiesta Is Nothing Then
				Throw New WSDescException(HttpStatusCode.Unauthorized, "er_RecuperaRichiestaAccesso Email: '{0}' Device: '{1}' App: '{2}'", Generic.EX_AccessRequestNotFound, emailUtente, deviceId, applicazione)
			End If

			' sovrascrive l'elemento utente con quello nuovo
			Dim newRichiesta As Tuple(Of MobileUser, MobileDevice, MobileRequest) = Nothing
			' The v2 result replaces the whole tuple, so every decision below is based on the v2
			' device's records.
			If deviceIdV2.IsNotEmpty Then
				newRichiesta = RecuperaRichiestaV2(vConnection, deviceIdV2, emailUtente, applicazione, vRichiesta)
				vRichiesta = newRichiesta
			End If
			'get info from data requeste
			Dim vUtente = vRichiesta.Item1
			Dim vDevice = vRichiesta.Item2
			Dim vAccessoApprovazione = vRichiesta.Item3

			Dim emailRisultato As String = ""
			' Without an e-mail header, a device and a request, the result stays NO_REQUEST with
			' an empty e-mail and the full attempt count.
			If Not String.IsNullOrEmpty(emailUtente) AndAlso vDevice IsNot Nothing AndAlso vAccessoApprovazione IsNot Nothing Then
				' Order matters: a locked user wins over a locked device. A locked device is
				' ignored for InternalApproval applications.
				If vUtente IsNot Nothing AndAlso vUtente.bloccato Then
					statoUtente = TelnoVanWS.Access.AccessRequestStatus.AccessStatus.USER_LOCKED
					emailRisultato = vUtente.email
				ElseIf vDevice.bloccato AndAlso vApplicazione.ApprovalType <> ApprovalType.InternalApproval Then
					statoUtente = TelnoVanWS.Access.AccessRequestStatus.AccessStatus.DEVICE_LOCKED
				ElseIf vUtente Is Nothing Then
					statoUtente = TelnoVanWS.Access.AccessRequestStatus.AccessStatus.NO_REQUEST
				Else
					emailRisultato = vUtente.email

					' Worked case: with MAX_ATTEMPTS 5 and 2 recorded attempts, 3 is reported.
					tentativiMassimi = tentativiMassimi - vAccessoApprovazione.tentativi
					' A final decision (rejected or approved) is reported as is. Any other state
					' is first mapped from the approval recipient; a recipient other than AZIENDA
					' or MANAGER leaves NO_REQUEST.
					Select Case vAccessoApprovazione.statoApprovazione
						Case TelnoVan.TelnoVan.StatoApprovazioneDoc.Rifiutata
							statoUtente = TelnoVanWS.Access.AccessRequestStatus.AccessStatus.DENIED_REQUEST
						Case TelnoVan.TelnoVan.StatoApprovazioneDoc.Approvata
							statoUtente = TelnoVanWS.Access.AccessRequestStatus.AccessStatus.APPROVED_REQUEST
						Case Else
							Select Case vAccessoApprovazione.utenteApprovazione
								Case MobileRequest.DestinatarioApprovazione.AZIENDA
									statoUtente = TelnoVanWS.Access.AccessRequestStatus.AccessStatus.WAITING_APPROVAL_COMPANY
								Case MobileRequest.DestinatarioApprovazione.MANAGER
									statoUtente = TelnoVanWS.Access.AccessRequestStatus.AccessStatus.WAITING_APPROVAL_MANAGER
							End Select
							' These checks override the waiting state. An unverified user e-mail
							' comes first, then a missing or invalid manager e-mail.
							If Utility.IsEMail(vUtente.email) AndAlso Not vUtente.verificato Then
								statoUtente = TelnoVanWS.Access.AccessRequestStatus.AccessStatus.CONFIRMATION_AWAITED
							ElseIf Not Utility.IsEMail(vAccessoApprovazione.emailResponsabile) Then
								' manca il responsabile
								statoUtente = TelnoVanWS.Access.AccessRequestStatus.AccessStatus.CONFIRMATION_MANAGER
							End If
					End Select
				End If
			End If

			vConnection.Close()

			ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK
			Dim c As New TelnoVanWS.Access.AccessRequestStatus(statoUtente, tentativiMassimi, emailRisultato)
			Return New GetResult(Of TelnoVanWS.Access.AccessRequestStatus)(c, "")

		Catch ex As Exception

			Log(ex)
			' ex.StatusCode and ex.Description supply the HTTP status and message for any
			' exception type, so WSDescException details reach the client.
			ctx.OutgoingResponse.StatusCode = ex.StatusCode
			Return New GetResult(Of TelnoVanWS.Access.AccessRequestStatus)(Nothing, ex.Description)

		Finally
			If vConnection.State <> ConnectionState.Closed Then vConnection.Close()
		End Try

	End Function

	Public Function changeAccessUser() As GetResult(Of Boolean) Implements IAccess.changeAccessUser
		Dim result = New GetResult(Of Boolean)(True, "")
		Return result
	End Function

	''' <summary>
	''' Creates or updates the access request for the posted user and device, then either sends a
	''' confirmation e-mail or hands the request to the portal or dashboard approval flow. Returns
	''' True only after the transaction commits.
	''' </summary>
	Public Function requireAccess(accessData As PWKernel.FunzioniWS.AccessRequest) As GetResult(Of Boolean) Implements IAccess.requireAccess
		Dim vConnection As New OdbcConnection
		Dim Transaction As OdbcTransaction = Nothing

		Try

			Dim authorization As String = If(TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "Authorization"), "")
			' Unlike the other endpoints, this one also accepts any of the external authentication
			' schemes.
			If Not TelnoVanWS.TelnoVanWS.CheckAuthentication(TelnoVanWS.TelnoVanWS.AuthSchema.None, authorization) AndAlso Not TelnoVanWS.TelnoVanWS.CheckAuthentication(TelnoVanWS.TelnoVanWS.AuthSchema.Standalone, authorization) AndAlso TelnoVanWS.TelnoVanWS.ExtAuthSchemas.All(Function(ad) Not TelnoVanWS.TelnoVanWS.CheckAuthentication(ad, authorization)) Then
				Throw New WSDescException(HttpStatusCode.Unauthorized, "Autorizzazione applicazione non valida", Generic.EX_RequestUnauthorized, TelnoVan.TelnoVan.LogLevel.DEBUG, String.Empty)
			End If

			Dim EMailUtente As String = If(TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "pw-email"), "")
			Dim DeviceId As String = If(TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "pw-device"), "")
			Dim deviceIdV2 As String = If(TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "pw-device-v2"), "")
			' The v2 device id overwrites the posted device id before validation, so a v2 header
			' satisfies the Device ID check.
			If deviceIdV2.IsNotEmpty Then
				DeviceId = deviceIdV2
				accessData.deviceId = deviceIdV2
			End If

			' Checks run in order name, surname, e-mail (which must also look like an e-mail),
			' device id, and the first failure is reported.
			If String.IsNullOrEmpty(accessData.name) Then Throw WSDescException.MissingValue("Name")
			If String.IsNullOrEmpty(accessData.surname) Then Throw WSDescException.MissingValue("Surname")
			If String.IsNullOrEmpty(accessData.email) OrElse Not Utility.IsEMail(accessData.email) Then Throw WSDescException.MissingValue("Email")
			If String.IsNullOrEmpty(accessData.deviceId) Then Throw WSDescException.MissingValue("Device ID")

			If accessData.application.IsEmpty OrElse accessData.application = "pegaso" Then accessData.application = "PEGASOAPP"
			If String.IsNullOrEmpty(accessData.application) Then Throw WSDescException.MissingValue("Application")

			'recupero applicazione
			Dim vApplicazione As PWApplication = Nothing
			Using vConnectionDB As New OdbcConnection(PWLogin.DBString)
				vConnectionDB.Open()
				Select Case FunzioniWS.RecuperaApplicazione(vConnectionDB, Nothing, accessData.application, vApplicazione)
					Case TelnoVan.TelnoVan.stResult.ERR
						Throw WSDescException.GenericError("er_RecuperaApplicazione_{0}", accessData.application)
					Case TelnoVan.TelnoVan.stResult.NOREC
						Throw New WSDescException(HttpStatusCode.NotFound, Generic.EX_ApplicationNotFound, Generic.EX_ApplicationNotFound, TelnoVan.TelnoVan.LogLevel.DEBUG, accessData.application)
				End Select
			End Using

			'se l'approvazione non è richiesta ritorno subito
			If vApplicazione.ApprovalType = ApprovalType.NoApproval Then
				' Applications with no approval step reject this request with 400, without
				' logging.
				Throw WSDescException.NoLog(HttpStatusCode.BadRequest, Generic.EX_NoAuthRequired)
			End If

			' Timestamp, salt and token are filled in before any lookup, so the insert or update
			' calls below store them.
			accessData.dateTime = DateTime.Now
			accessData.salt = CreateSalt()
			accessData.authToken = FunzioniWS.CryptToken(accessData.authData)

			vConnection.ConnectionString = PWLogin.DBString
			vConnection.Open()

			' This first lookup uses the posted e-mail. The v2 lookup below passes the pw-email
			' header value instead.
			Dim vRichiesta = FunzioniWS.RecuperaRichiestaAccesso(vConnection, accessData.email, accessData.deviceId, accessData.application)
			If vRichiesta Is Nothing Then
				Throw New WSDescException(HttpStatusCode.Unauthorized, "er_RecuperaRichiestaAccesso Email: '{0}' Device: '{1}' App: '{2}'", Generic.EX_AccessRequestNotFound, accessData.email, accessData.deviceId, accessData.application)
			End If

			Dim newRichiesta As Tuple(Of MobileUser, MobileDevice, MobileRequest) = Nothing
			If deviceIdV2.IsNotEmpty Then
				newRichiesta = RecuperaRichiestaV2(vConnection, deviceIdV2, EMailUtente, accessData.application, vRichiesta)
				vRichiesta = newRichiesta
				accessData.deviceId = deviceIdV2
			End If

			' se un utente  ha fatto gia una richiesta di accesso
			' che ha gia' ricevuto approvazione e non cello vuole ripetere per nessun motivo
			' in questi casi si consente di essere ridiretti negli switch machine 
			If (vApplicazione.ApprovalType = ApprovalType.InternalApproval OrElse vApplicazione.ApprovalType = ApprovalType.InternalApprovalNUV) AndAlso
			   (vRichiesta.Item3 IsNot Nothing) AndAlso (vRichiesta.Item3.statoApprovazione = TelnoVan.TelnoVan.StatoApprovazioneDoc.Approvata OrElse vRichiesta.Item3.statoApprovazione = TelnoVan.TelnoVan.StatoApprovazioneDoc.Rifiutata) Then
				' For internal-approval applications a request that is already approved or
				' rejected cannot be resubmitted. The 403 message tells which of the two it was.
				Throw WSDescException.NoLog(HttpStatusCode.Forbidden, If(vRichiesta.Item3.statoApprovazione = TelnoVan.TelnoVan.StatoApprovazioneDoc.Approvata, Generic.EX_AccessAlreadyApproved, Generic.EX_AccessAlreadyDenied))
			End If

			'stabilire se deve aggiornare la richiesta 
			'il controllo serve per verificare se si è TRIAL e quindi e' nessario non aggiornare il vecchio per sporcare la cronologia
			Dim AggiornaUtente As AzioneAccessi = AzioneAccessi.Inserisci
			' No stored user means Inserisci. An existing user becomes Aggiorna when CheckAggiorna
			' reports a change, otherwise Nessuno. A locked user or device stops the request with
			' 403.
			If vRichiesta.Item1 IsNot Nothing Then
				AggiornaUtente = If(vRichiesta.Item1.CheckAggiorna(accessData), AzioneAccessi.Aggiorna, AzioneAccessi.Nessuno)
				If vRichiesta.Item1.bloccato Then
					Throw WSDescException.NoLog(HttpStatusCode.Forbidden, Generic.IN_LockedUser)
				End If
			End If
			Dim AggiornaDevice As AzioneAccessi = AzioneAccessi.Inserisci
			If vRichiesta.Item2 IsNot Nothing Then
				AggiornaDevice = If(vRichiesta.Item2.CheckAggiorna(accessData), AzioneAccessi.Aggiorna, AzioneAccessi.Nessuno)
				If vRichiesta.Item2.bloccato Then
					Throw WSDescException.NoLog(HttpStatusCode.Forbidden, Generic.IN_LockedDevice)
				End If
			End If

			'recupera ultima richiesta
			Dim lastRequest As Tuple(Of MobileUser, MobileRequest) = FunzioniWS.RecuperaUltimaRichiestaAccessoResponsabileDaEmail(vConnection, accessData.email, accessData.application)

			' The latest manager request for this e-mail is read just above, before the
			' transaction starts, so it reflects committed data only.
			Transaction = vConnection.BeginTransaction()

			Dim vLingua As String = "IT"
			' A new user gets the current UI culture's two-letter language when it is among the
			' keys of the PWNET/LINGUE parameters, or among EN and IT when none are configured.
			' Otherwise the user gets EN; for example fr-FR with no parameters yields "EN".
			If AggiornaUtente = AzioneAccessi.Inserisci Then
				Dim vDicLingue = Utility.GetParameters("PWNET", "LINGUE", False)
				Dim vLingueConsentite As List(Of String) = Nothing
				If vDicLingue Is Nothing OrElse vDicLingue.Count <= 0 Then
					vLingueConsentite = New List(Of String) From {"EN", "IT"}
				Else
					vLingueConsentite = vDicLingue.Keys.ToList
				End If

				Dim vCultureInfo As System.Globalization.CultureInfo = System.Threading.Thread.CurrentThread.CurrentUICulture

				If Not vLingueConsentite.Contains(vCultureInfo.TwoLetterISOLanguageName.ToUpper) Then
					vLingua = "EN"
				Else
					vLingua = vCultureInfo.TwoLetterISOLanguageName.ToUpper
				End If
			Else
				' Item1 cannot be Nothing here, because AggiornaUtente stays Inserisci whenever no
				' user was found.
				vLingua = vRichiesta.Item1.lingua
			End If

			' per le applicazioni con approvazione interna e per DashBoard la resubmission funziona come una resend di una e-mail
			If (vApplicazione.ApprovalType = ApprovalType.InternalApproval OrElse vApplicazione.ApprovalType = ApprovalType.InternalApprovalNUV) AndAlso lastRequest IsNot Nothing AndAlso lastRequest.Item1 IsNot Nothing AndAlso lastRequest.Item1.verificato AndAlso lastRequest.Item2 IsNot Nothing Then
				' Internal-approval resubmissions are refused while the last request of a verified
				' user is approved or still pending. Any other state falls through to a normal
				' resubmission.
				If lastRequest.Item2.statoApprovazione = TelnoVan.TelnoVan.StatoApprovazioneDoc.Approvata Then
					Throw WSDescException.NoLog(HttpStatusCode.Forbidden, If(lastRequest.Item2.statoApprovazione = TelnoVan.TelnoVan.StatoApprovazioneDoc.Approvata, Generic.EX_AccessAlreadyApproved, Generic.EX_AccessAlreadyDenied))
				ElseIf lastRequest.Item2.statoApprovazione = TelnoVan.TelnoVan.StatoApprovazioneDoc.DaApprovare Then
					Throw WSDescException.NoLog(HttpStatusCode.Forbidden, Generic.EX_AccessWaiting)
				End If
			End If

			' A stored request with a non-empty device id is updated in place; otherwise a new
			' request row is inserted.
			If vRichiesta.Item3 IsNot Nothing AndAlso vRichiesta.Item3.deviceId <> "" Then
				'aggiorna la richiesta esistente
				Dim accessStatus As MobileRequest.DestinatarioApprovazione = vRichiesta.Item3.utenteApprovazione

				' For applications without internal approval, an approved current request with an
				' earlier manager request is routed to the manager again. Otherwise the stored
				' recipient is kept.
				If vApplicazione.ApprovalType <> ApprovalType.InternalApproval AndAlso vApplicazione.ApprovalType <> ApprovalType.InternalApprovalNUV Then
					If lastRequest IsNot Nothing AndAlso vRichiesta.Item3.statoApprovazione = TelnoVan.TelnoVan.StatoApprovazioneDoc.Approvata Then
						accessStatus = MobileRequest.DestinatarioApprovazione.MANAGER
					End If
				End If

				If Not FunzioniWS.AggiornaRichiestaAccesso(vConnection, Transaction, accessData, AggiornaUtente, AggiornaDevice, accessStatus, vLingua) Then
					Throw WSDescException.GenericError("er_AggiornaRichiestaAccesso Email: '{0}' App: '{1}'", accessData.email, accessData.application)
				End If
			Else
				'inserisce una nuova richiesta
				Dim accessStatus As MobileRequest.DestinatarioApprovazione = MobileRequest.DestinatarioApprovazione.AZIENDA
				' New requests go to the company, except for applications without internal
				' approval whose last request was approved; those go to the manager.
				If vApplicazione.ApprovalType <> ApprovalType.InternalApproval AndAlso vApplicazione.ApprovalType <> ApprovalType.InternalApprovalNUV Then
					If lastRequest IsNot Nothing Then
						'ultima richiesta
						If lastRequest.Item2 IsNot Nothing AndAlso lastRequest.Item2.statoApprovazione = TelnoVan.TelnoVan.StatoApprovazioneDoc.Approvata Then
							accessStatus = MobileRequest.DestinatarioApprovazione.MANAGER
						End If
					End If
				End If
				If Not FunzioniWS.InserisciRichiestaAccesso(vConnection, Transaction, accessData, AggiornaUtente, AggiornaDevice, accessStatus, vLingua) Then
					Throw WSDescException.GenericError("er_er_InserisciRichiestaAccesso Email: '{0}' App: '{1}'", accessData.email, accessData.application)
				End If
			End If

			'Solo per l'utente demo invia la mail di conferma non invia email ma segna l'utente come confermato
			If accessData.email.Equals("demo@company.example") Then
				' The demo account is marked as verified inside the transaction, and no
				' confirmation mail is sent for it.
				If Not FunzioniWS.VerificaEmail(vConnection, Transaction, accessData.email) Then
					Throw WSDescException.GenericError("er_VerificaEmail Email: '{0}'", accessData.email)
				End If
			End If

			If Not accessData.email.Equals("demo@company.example") Then
				' A confirmation mail is sent when there is no earlier request, user or
				' verification. Already verified users go straight to the portal or dashboard
				' flow, and other approval types do nothing further.
				If lastRequest Is Nothing OrElse lastRequest.Item1 Is Nothing OrElse (lastRequest.Item1 IsNot Nothing AndAlso Not lastRequest.Item1.verificato) Then
					'invia la mail di conferma
					FunzioniWS.InviaConfermaEmail(accessData, vApplicazione, vLingua)
				Else

					' These handlers share the open transaction, so their writes commit or roll
					' back together with the request row. The confirmation mail above is sent
					' before Commit.
					If vApplicazione.ApprovalType = ApprovalType.InternalApproval Then
						GestisciRichiestaPortale(vConnection, Transaction, vRichiesta.Item1.email, vLingua)
					ElseIf vApplicazione.ApprovalType = ApprovalType.InternalApprovalNUV Then
						GestisciRichiestaDashboard(vConnection, Transaction, vRichiesta.Item1.email, vLingua)
					End If

				End If

			End If
			Transaction.Commit()

			vConnection.Close()
			ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK
			Dim result = New GetResult(Of Boolean)(True, "")
			Return result

		Catch ex As Exception

			Log(ex)
			' Rollback runs only when the transaction was started; failures during validation or
			' lookup have nothing to undo.
			If Transaction IsNot Nothing Then Transaction.Rollback()
			ctx.OutgoingResponse.StatusCode = ex.StatusCode
			Return New GetResult(Of Boolean)(False, ex.Description)

		Finally

			If vConnection.State <> ConnectionState.Closed Then
				vConnection.Close()
			End If

		End Try

	End Function
	''' <summary>
	''' Marks the caller's existing access request as needing new manager data. The request is found
	''' from the pw-email, pw-device (or pw-device-v2) and pw-application headers.
	''' </summary>
	Public Function requireNewAccess() As GetResult(Of Boolean) Implements IAccess.requireNewAccess
		Dim vConnection As New OdbcConnection
		Dim Transaction As OdbcTransaction = Nothing

		Try

			Dim authorization As String = If(TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "Authorization"), "")
			If Not TelnoVanWS.TelnoVanWS.CheckAuthentication(TelnoVanWS.TelnoVanWS.AuthSchema.None, authorization) AndAlso Not TelnoVanWS.TelnoVanWS.CheckAuthentication(TelnoVanWS.TelnoVanWS.AuthSchema.Standalone, authorization) Then
				Throw New WSDescException(HttpStatusCode.Unauthorized, "Autorizzazione applicazione non valida", Generic.EX_RequestUnauthorized, TelnoVan.TelnoVan.LogLevel.DEBUG, String.Empty)
			End If

			Dim EMailUtente As String = If(TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "pw-email"), "")
			Dim DeviceId As String = If(TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "pw-device"), "")
			Dim applicazione As String = If(TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "pw-application"), "")
			If applicazione.IsEmpty OrElse applicazione = "pegaso" Then applicazione = "PEGASOAPP"
			Dim deviceIdV2 As String = If(TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "pw-device-v2"), "")
			' Here the v2 id is used directly as the lookup key, with no separate v2 resolution
			' step.
			If deviceIdV2.IsNotEmpty Then
				DeviceId = deviceIdV2
			End If

			' An invalid e-mail is a 400 without logging; a missing device header is reported as a
			' missing header.
			If String.IsNullOrEmpty(EMailUtente) OrElse Not Utility.IsEMail(EMailUtente) Then Throw WSDescException.NoLog(HttpStatusCode.BadRequest, Generic.EX_InvalidEmail)
			If String.IsNullOrEmpty(DeviceId) Then Throw WSDescException.MissingHeader("pw-device")

			vConnection.ConnectionString = PWLogin.DBString
			vConnection.Open()

			Dim vRichiesta = FunzioniWS.RecuperaRichiestaAccesso(vConnection, EMailUtente, DeviceId, applicazione)
			If vRichiesta Is Nothing Then
				' Unlike the other endpoints, a failed lookup is answered here with 500.
				Throw New WSDescException(HttpStatusCode.InternalServerError, "er_RecuperaRichiestaAccesso Email: '{0}' Device: '{1}' App: '{2}'", Generic.EX_AccessRequestNotFound, EMailUtente, DeviceId, applicazione)
			End If

			Transaction = vConnection.BeginTransaction()

			' Only a stored request that has a device id can be renewed; otherwise the answer is
			' 404.
			If vRichiesta.Item3 IsNot Nothing AndAlso vRichiesta.Item3.deviceId <> "" Then
				' The identifiers come from the stored request, not from the headers. The manager
				' e-mail is cleared and no date is set.
				Dim accessData As New ApprovalData() With {
					.userEmail = vRichiesta.Item3.emailUtente,
					.deviceId = vRichiesta.Item3.deviceId,
					.email = "",
					.dateTime = Nothing,
					.application = applicazione
				}
				' The call runs inside the transaction, and a False result becomes a generic error
				' that triggers the rollback in the catch.
				If Not FunzioniWS.AggiornaDatiManagerRichiestaAccesso(vConnection, Transaction, accessData, True) Then
					Throw WSDescException.GenericError("er_AggiornaDatiManagerRichiestaAccesso Device:'{0}' App: '{1}'", accessData.deviceId, accessData.application)
				End If
			Else
				Throw WSDescException.NoLog(HttpStatusCode.NotFound, Generic.EX_AccessRequestNotFound)
			End If

			Transaction.Commit()

			vConnection.Close()
			ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK
			Dim result = New GetResult(Of Boolean)(True, "")
			Return result

		Catch ex As Exception

			Log(ex)
			If Transaction IsNot Nothing Then Transaction.Rollback()
			ctx.OutgoingResponse.StatusCode = ex.StatusCode
			Return New GetResult(Of Boolean)(False, ex.Description)

		Finally

			If vConnection.State <> ConnectionState.Closed Then
				vConnection.Close()
			End If

		End Try

	End Function

#End Region

End Class
