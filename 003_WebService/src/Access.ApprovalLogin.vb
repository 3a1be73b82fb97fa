' Handles the access side of the mobile web service. It confirms or refuses a device's pending
' access request from an emailed token, returns the app configuration once a request is approved,
' re-sends the approval mail, and logs a user in with username and password. Each public function
' checks the Authorization header first, then opens its own ODBC connection from PWLogin.DBString
' and closes it in its Finally block. Errors are raised as exceptions, and the Catch blocks copy
' their status and description into the response. The state that approveAccess writes is the one
' getConfiguration later requires to be APPROVATO.
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports TelnoVanWS
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions
Imports TelnoVanWS.Access
Imports System.Data.Odbc
Imports PWKernel.FunzioniPegasoWeb
Imports PWPasswordManager.PWPasswordManager
Imports PWKernel.FunzioniWS
Imports System.Net

Partial Public Class Access
    Implements TelnoVanWS.Access.IAccess

    ''' <summary>
    ''' Called from the approval link. The token carries the user email, device, application, a
    ''' timestamp and the approve/deny choice, and no headers other than Authorization are read.
    ''' </summary>
    Public Function approveAccess(token As String) As TelnoVanWS.GetResult(Of TelnoVan.TelnoVan.StatoApprovazioneDoc) Implements TelnoVanWS.Access.IAccess.approveAccess
        Dim odbcConn As New OdbcConnection
        Dim odbcTrans As OdbcTransaction = Nothing

        Try
            ' A missing header becomes an empty string, so CheckAuthentication always gets a
            ' string. Here only the BASIC schema is accepted.
            Dim auth_header_val As String = If(TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "Authorization"), "")
            If Not TelnoVanWS.TelnoVanWS.CheckAuthentication(TelnoVanWS.TelnoVanWS.AuthSchema.BASIC, auth_header_val) Then
                Throw New WSDescException(HttpStatusCode.Unauthorized, "Autorizzazione applicazione non valida", WebService.Resources.Generic.EX_RequestUnauthorized, TelnoVan.TelnoVan.LogLevel.ERRORE, String.Empty)
            End If

            If String.IsNullOrEmpty(token) Then
                Throw WSDescException.MissingValue("Token")
            End If
            ' The decrypted token is split on ApprovalData.dataSperarator, and the parts are
            ' handed to ApprovalData, which exposes them as named fields.
            Dim approvalData As New PWKernel.FunzioniWS.ApprovalData(Me.Utility.SplitToStrings(FunzioniWS.DecryptToken(token), PWKernel.FunzioniWS.ApprovalData.dataSperarator))
            If approvalData.userEmail = "" Then Throw WSDescException.NoLog(HttpStatusCode.BadRequest, WebService.Resources.Generic.EX_InvalidToken)
            If approvalData.deviceId = "" Then Throw WSDescException.NoLog(HttpStatusCode.BadRequest, WebService.Resources.Generic.EX_InvalidToken)
            ' The link expires once the token's timestamp plus ScadenzaTokenApprovazione is
            ' reached. For example, with a 24-hour validity, a token stamped at 10:00 is refused
            ' from exactly 10:00 the next day onward, because the test uses <=.
            If approvalData.dateTime.Add(ScadenzaTokenApprovazione) <= Date.Now Then Throw WSDescException.NoLog(HttpStatusCode.BadRequest, WebService.Resources.Generic.EX_ExpiredLink)

            odbcConn.ConnectionString = PWLogin.DBString
            odbcConn.Open()

            ' An empty application or "pegaso" is mapped to "PEGASOAPP", the same way the other
            ' three functions do. Without this, the lookup would search under a different
            ' application key.
            If approvalData.application.IsEmpty OrElse approvalData.application = "pegaso" Then approvalData.application = "PEGASOAPP"

            ' A Nothing tuple means the lookup itself found nothing at all. A tuple whose third
            ' item is Nothing means there is no request for that email, device and application,
            ' which is reported as an expired authorisation rather than a missing one.
            Dim result As Tuple(Of MobileUser, MobileDevice, MobileRequest) = FunzioniWS.RecuperaRichiestaAccesso(odbcConn, approvalData.userEmail, approvalData.deviceId, approvalData.application)
            If result Is Nothing Then Throw New WSDescException(HttpStatusCode.NotFound, "er_RecuperaRichiestaAccesso Email: '{0}' Device: '{1}' App: '{2}'", WebService.Resources.Generic.EX_AccessRequestNotFound, approvalData.userEmail, approvalData.deviceId, approvalData.application)
            If result.Item3 Is Nothing Then Throw WSDescException.NoLog(HttpStatusCode.NotFound, WebService.Resources.Generic.EX_AuthExpired, approvalData.userEmail, approvalData.deviceId, approvalData.application)

            ' The transaction is started before the state is checked. The "already decided"
            ' branches throw with it open, so the Catch rolls it back.
            odbcTrans = odbcConn.BeginTransaction

            ' Only a request that is neither APPROVATO nor RIFIUTATO can change. A decision is
            ' therefore final, and clicking the link again does not flip it.
            Select Case result.Item3.statoApprovazione
                Case TelnoVan.TelnoVan.StatoApprovazioneDoc.APPROVATO
                    ' Status 202 is used even though this leaves through the exception path. The
                    ' caller receives Nothing as the result, plus the "already approved" text.
                    Throw WSDescException.NoLog(HttpStatusCode.Accepted, WebService.Resources.Generic.EX_AccessAlreadyApproved)

                Case TelnoVan.TelnoVan.StatoApprovazioneDoc.RIFIUTATO
                    Throw WSDescException.NoLog(HttpStatusCode.Accepted, WebService.Resources.Generic.EX_AccessAlreadyDenied)

                Case Else
                    ' The approve/deny flag from the token picks the new state.
                    Dim statoNuovo = If(approvalData.approved, TelnoVan.TelnoVan.StatoApprovazioneDoc.APPROVATO, TelnoVan.TelnoVan.StatoApprovazioneDoc.RIFIUTATO)
                    If Not FunzioniWS.CambiaStatoApprovazioneAccesso(odbcConn, odbcTrans, approvalData.userEmail, approvalData.deviceId, approvalData.application, statoNuovo) Then Throw WSDescException.GenericError("er_CambiaStatoApprovazioneAccesso Email: '{0}' Device: '{1}' App: '{2}'", approvalData.userEmail, approvalData.deviceId, approvalData.application)

                    ' The transaction is committed and cleared, and the connection is closed,
                    ' before the mail is sent. If sending then throws, the Catch finds no
                    ' transaction to roll back, so the state change is kept.
                    odbcTrans.Commit()
                    odbcTrans = Nothing
                    odbcConn.Close()
                    ' The outcome mail uses the stored request and the user's language from the
                    ' lookup, not values from the token.
                    Me.FunzioniWS.InviaEmailEsitoApprovazione(statoNuovo, result.Item3, result.Item1.lingua)
                    ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK
                    Return New TelnoVanWS.GetResult(Of TelnoVan.TelnoVan.StatoApprovazioneDoc)(statoNuovo, "")
            End Select
        Catch ex As Exception
            Log(ex)

            ' This rollback only runs while a transaction is still open. That is the case after
            ' BeginTransaction and before the commit.
            If odbcTrans IsNot Nothing Then odbcTrans.Rollback()
            ctx.OutgoingResponse.StatusCode = ex.StatusCode
            Return New TelnoVanWS.GetResult(Of TelnoVan.TelnoVan.StatoApprovazioneDoc)(Nothing, ex.Description)

        Finally
            ' Each function closes in Finally only if the connection is still open. The earlier
            ' explicit Close calls therefore do not cause a second close.
            If odbcConn.State <> ConnectionState.Closed Then odbcConn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the configuration tied to the approving person of an approved request. This function
    ''' only reads, so it opens no transaction.
    ''' </summary>
    Public Function getConfiguration() As TelnoVanWS.GetResult(Of PWKernel.FunzioniWS.AppConfiguration) Implements TelnoVanWS.Access.IAccess.getConfiguration
        Dim odbcConn As New OdbcConnection
        Try
            Dim auth_header_val As String = If(TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "Authorization"), "")
            ' Either a BASIC or an SSO Authorization value is accepted.
            If Not (TelnoVanWS.TelnoVanWS.CheckAuthentication(TelnoVanWS.TelnoVanWS.AuthSchema.BASIC, auth_header_val) OrElse TelnoVanWS.TelnoVanWS.CheckAuthentication(TelnoVanWS.TelnoVanWS.AuthSchema.SSO, auth_header_val)) Then
                Throw New WSDescException(HttpStatusCode.Unauthorized, "Autorizzazione applicazione non valida", WebService.Resources.Generic.EX_RequestUnauthorized, TelnoVan.TelnoVan.LogLevel.ERRORE, String.Empty)
            End If

            Dim utentePwEmail = If(TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "pw-email"), "")
            Dim pWDevice = If(TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "pw-device"), "")
            Dim pWApplication As String = If(TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "pw-application"), "")
            ' The identity comes from custom headers rather than a token. Missing headers become
            ' empty strings and are still passed on to the lookup.
            If pWApplication.IsEmpty OrElse pWApplication = "pegaso" Then pWApplication = "PEGASOAPP"

            'La versione 2 dell'header device è più limpia permette caratteri come :@#
            Dim pWDeviceV2 As String = If(TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "pw-device-v2"), "")
            ' pw-device-v2 wins over pw-device whenever it is non-empty. If both are sent, the v2
            ' value is the one looked up.
            If pWDeviceV2.IsNotEmpty Then
                pWDevice = pWDeviceV2
            End If

            odbcConn.ConnectionString = PWLogin.DBString
            odbcConn.Open()
            ' The checks below run in a fixed order: user, then device, then request. The first
            ' failure decides the status (400 for missing, 403 for blocked), so a blocked user is
            ' reported before any device problem.
            Dim result As Tuple(Of MobileUser, MobileDevice, MobileRequest) = FunzioniWS.RecuperaRichiestaAccesso(odbcConn, utentePwEmail, pWDevice, pWApplication)
            If result Is Nothing Then Throw New WSDescException(HttpStatusCode.NotFound, "er_RecuperaRichiestaAccesso Email: '{0}' Device: '{1}' App: '{2}'", WebService.Resources.Generic.EX_AccessRequestNotFound, utentePwEmail, pWDevice, pWApplication)
            If result.Item1 Is Nothing Then Throw WSDescException.NoLog(HttpStatusCode.BadRequest, WebService.Resources.Generic.IN_UserNotRegistered)
            If result.Item1.bloccato Then Throw WSDescException.NoLog(HttpStatusCode.Forbidden, WebService.Resources.Generic.IN_LockedUser)
            If result.Item2 Is Nothing Then Throw WSDescException.NoLog(HttpStatusCode.BadRequest, WebService.Resources.Generic.IN_DeviceNotRegistered)
            If result.Item2.bloccato Then Throw WSDescException.NoLog(HttpStatusCode.Forbidden, WebService.Resources.Generic.IN_LockedDevice)
            If result.Item3 Is Nothing Then Throw WSDescException.NoLog(HttpStatusCode.BadRequest, WebService.Resources.Generic.EX_AccessRequestNotFound)
            ' Anything other than APPROVATO, including a still-pending request, gets 401. This is
            ' why a client can only fetch its configuration after approveAccess has stored
            ' APPROVATO.
            If result.Item3.statoApprovazione <> TelnoVan.TelnoVan.StatoApprovazioneDoc.APPROVATO Then Throw WSDescException.NoLog(HttpStatusCode.Unauthorized, WebService.Resources.Generic.EX_RequestUnauthorized)
            ' The configuration is looked up by the request's emailResponsabile, not by the
            ' caller's own email.
            Dim ritorno As PWKernel.FunzioniWS.AppConfiguration = FunzioniWS.RecuperaConfigurazione(odbcConn, result.Item3.emailResponsabile)
            If ritorno Is Nothing Then Throw WSDescException.NoLog(HttpStatusCode.NotFound, WebService.Resources.Generic.EX_NoConfiguraztionFound)
            odbcConn.Close()

            ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK
            Return New TelnoVanWS.GetResult(Of PWKernel.FunzioniWS.AppConfiguration)(ritorno, "")
        Catch ex As Exception
            Log(ex)

            ctx.OutgoingResponse.StatusCode = ex.StatusCode
            Return New TelnoVanWS.GetResult(Of PWKernel.FunzioniWS.AppConfiguration)(Nothing, ex.Description)
        Finally
            If odbcConn.State <> ConnectionState.Closed Then odbcConn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sends a new approval email for an existing request. Identity comes from the same headers as
    ''' getConfiguration, with the same device-v2 override and application defaulting.
    ''' </summary>
    Public Function resendAccessApproval() As TelnoVanWS.GetResult(Of Boolean) Implements TelnoVanWS.Access.IAccess.resendAccessApproval
        Dim odbcConn As New OdbcConnection
        Dim odbcTrans As OdbcTransaction = Nothing
        Dim http_status As HttpStatusCode = HttpStatusCode.InternalServerError
        Try

            Dim auth_header_val As String = If(TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "Authorization"), "")
            If Not (TelnoVanWS.TelnoVanWS.CheckAuthentication(TelnoVanWS.TelnoVanWS.AuthSchema.BASIC, auth_header_val) OrElse TelnoVanWS.TelnoVanWS.CheckAuthentication(TelnoVanWS.TelnoVanWS.AuthSchema.SSO, auth_header_val)) Then
                Throw New WSDescException(HttpStatusCode.Unauthorized, "Autorizzazione applicazione non valida", WebService.Resources.Generic.EX_RequestUnauthorized, TelnoVan.TelnoVan.LogLevel.ERRORE, String.Empty)
            End If

            Dim userEmail = If(TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "pw-email"), "")
            Dim pWDevice = If(TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "pw-device"), "")
            Dim pWApplication As String = If(TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "pw-application"), "")
            If pWApplication.IsEmpty OrElse pWApplication = "pegaso" Then pWApplication = "PEGASOAPP"

            'La versione 2 dell'header device è più limpia permette caratteri come :@#
            Dim pWDeviceV2 As String = If(TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "pw-device-v2"), "")
            If pWDeviceV2.IsNotEmpty Then
                pWDevice = pWDeviceV2
            End If

            odbcConn.ConnectionString = PWLogin.DBString
            odbcConn.Open()
            ' Unlike approveAccess, this function opens the transaction before the lookup, and the
            ' lookup runs inside it.
            odbcTrans = odbcConn.BeginTransaction

            Dim result As Tuple(Of MobileUser, MobileDevice, MobileRequest) = FunzioniWS.RecuperaRichiestaAccesso(odbcConn, odbcTrans, userEmail, pWDevice, pWApplication)
            If result Is Nothing Then Throw New WSDescException(HttpStatusCode.NotFound, "er_RecuperaRichiestaAccesso Email: '{0}' Device: '{1}' App: '{2}'", WebService.Resources.Generic.EX_AccessRequestNotFound, userEmail, pWDevice, pWApplication)
            ' A request must exist; user and device entries are passed to the mail without further
            ' checks here.
            If result.Item3 Is Nothing Then Throw WSDescException.NoLog(HttpStatusCode.NotFound, WebService.Resources.Generic.EX_AccessRequestNotFound)

            ' The new ApprovalData is stamped with Date.Now. approveAccess measures expiry from
            ' the timestamp it reads back out of a token, so a fresh timestamp starts a new
            ' validity window.
            Dim approvalUrlData As New PWKernel.FunzioniWS.ApprovalData(result.Item3.emailResponsabile, userEmail, pWDevice, Date.Now, pWApplication)
            FunzioniWS.InviaApprovazioneEmail(approvalUrlData, result.Item1, result.Item2, result.Item3, approvalUrlData.dateTime, approvalUrlData.email, result.Item1.lingua)

            ' The commit comes after the mail call. If that call throws, the Catch rolls the
            ' transaction back and the caller gets False with the error text.
            odbcTrans.Commit()
            odbcConn.Close()

            ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK
            Return New TelnoVanWS.GetResult(Of Boolean)(True, "")
        Catch ex As Exception
            Log(ex)

            If odbcTrans IsNot Nothing Then odbcTrans.Rollback()
            ctx.OutgoingResponse.StatusCode = ex.StatusCode
            Return New TelnoVanWS.GetResult(Of Boolean)(False, ex.Description)
        Finally
            If odbcConn.State <> ConnectionState.Closed Then odbcConn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Authenticates a user by username and password. On success it creates an access token,
    ''' records it for the device and application, and returns the user with the companies loaded by
    ''' LoadCompanies.
    ''' </summary>
    Public Function login(ByVal credentials As TelnoVanWS.Access.LoginCredentials) As TelnoVanWS.GetResult(Of TelnoVanWS.Access.User) Implements TelnoVanWS.Access.IAccess.login
        Dim odbcConn As New OdbcConnection
        Dim odbcTrans As OdbcTransaction = Nothing
        Try
            Dim auth_header_val As String = TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "Authorization")
            ' The request is refused only when BASIC, SSO and every schema in ExtAuthSchemas all
            ' fail. Any single match lets it through.
            If Not TelnoVanWS.TelnoVanWS.CheckAuthentication(TelnoVanWS.TelnoVanWS.AuthSchema.BASIC, auth_header_val) AndAlso Not TelnoVanWS.TelnoVanWS.CheckAuthentication(TelnoVanWS.TelnoVanWS.AuthSchema.SSO, auth_header_val) AndAlso TelnoVanWS.TelnoVanWS.ExtAuthSchemas.All(Function(auth_schema As TelnoVanWS.TelnoVanWS.AuthSchema) Not TelnoVanWS.TelnoVanWS.CheckAuthentication(auth_schema, auth_header_val)) Then
                Throw New WSDescException(HttpStatusCode.Unauthorized, "Autorizzazione applicazione non valida", WebService.Resources.Generic.EX_RequestUnauthorized, TelnoVan.TelnoVan.LogLevel.ERRORE, String.Empty)
            End If

            Dim pWDevice As String = TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "pw-device")
            ' pw-device is mandatory here because it is stored with the new access record. A value
            ' made only of spaces counts as missing.
            If If(pWDevice, "").Trim = "" Then Throw WSDescException.MissingHeader("pw-device")

            odbcConn.ConnectionString = PWLogin.DBString
            odbcConn.Open()

            If credentials.application.IsEmpty OrElse credentials.application = "pegaso" Then credentials.application = "PEGASOAPP"
            If credentials.application.IsEmpty Then Throw WSDescException.MissingValue("application")

            Dim apps As PWKernel.FunzioniWS.PWApplication = Nothing
            ' ERRORI becomes 500 and OK_NESSUN_DATO becomes 404. Any other result lets the login
            ' continue with apps filled in.
            Select Case FunzioniWS.RecuperaApplicazione(odbcConn, Nothing, credentials.application, apps)
                Case TelnoVan.TelnoVan.stResult.ERRORI
                    Throw New WSDescException(HttpStatusCode.InternalServerError, "er_RecuperaApplicazione_{0}", WebService.Resources.Generic.EX_LoadingAppInfo, credentials.application)

                Case TelnoVan.TelnoVan.stResult.OK_NESSUN_DATO
                    Throw New WSDescException(HttpStatusCode.NotFound, WebService.Resources.Generic.EX_ApplicationNotFound, WebService.Resources.Generic.EX_ApplicationNotFound, TelnoVan.TelnoVan.LogLevel.ERRORE, credentials.application)

                Case Else
                    Select Case apps.ApprovalType
                        Case PWKernel.FunzioniWS.ApprovalType.NoApproval
                        Case PWKernel.FunzioniWS.ApprovalType.ApprovalRequired
                        Case PWKernel.FunzioniWS.ApprovalType.DenyRequired
                    End Select
            End Select

            ' logg starts from PWLogin. Username, password, company, group and login type are then
            ' set for the user being checked.
            Dim logg As TelnoVan.TelnoVan.StrutturaLogin = PWLogin
            logg.Username = If(credentials.username, "").Trim
            ' The password goes through PWPassMan.EncryptPWD before GetLogin sees it, so GetLogin
            ' receives it in that encrypted form.
            logg.Password = PWPassMan.EncryptPWD(credentials.password, True, PWLogin.Username)
            logg.Azienda = ""
            logg.Gruppo = ""
            logg.TipoLogin = TelnoVan.TelnoVan.TipologiaLogin.USER_PWD

            Dim loginResult As TelnoVan.TelnoVan.StrutturaLogin = Nothing
            ' GetLogin reports its verdict as an EsitoLogin and may also return a filled login
            ' structure through loginResult. When it does, that structure replaces logg, so later
            ' code reads Utente, NomeUtente and so on from it.
            Dim LoginStatus As PWKernel.FunzioniPegasoWeb.EsitoLogin = Me.FunzioniPegasoWeb.GetLogin(logg, Me.GetRequestIP(), loginResult)

            If LoginStatus = PWKernel.FunzioniPegasoWeb.EsitoLogin.ERRORE Then Throw WSDescException.GenericError("er_GetLogin IP: '{0}' Usern: '{1}'", GetRequestIP(), credentials.username)
            If loginResult IsNot Nothing Then logg = loginResult

            Dim ris As TelnoVanWS.Access.User = Nothing
            Dim SetError As String
            Select Case LoginStatus

                ' The user exists but is not allowed the user/password login type. The message
                ' lists the methods the user may use instead.
                Case PWKernel.FunzioniPegasoWeb.EsitoLogin.ABILITAZIONE_NON_ABILITATA

                    ctx.OutgoingResponse.StatusCode = HttpStatusCode.Unauthorized

                    Dim methodsList = ""
                    ' An empty Utente with this verdict is logged as an inconsistency. The user
                    ' gets the generic login error instead of a method list.
                    If logg.Utente.IsEmpty Then
                        'L'utente non esiste nel db PwNet. Esito non compatibile
                        'Tengo le due casistiche distinte anche se è un caso impossibile, potrebbe dare una diverso messaggio di login
                        Utility.LogRecord("LOGIN PWNET", $"No user ma esito = LoginNonAbilitato Usrn: '{logg.Username}'", LogLevel.ERRORE, "LOGIN PWNET")
                        SetError = WebService.Resources.Generic.IN_ErrorLogin
                    Else

                        Dim strutturaUtente = Me.FunzioniPegasoWeb.RecuperaUtente(logg.Utente)
                        If strutturaUtente.Codice.IsEmpty Then Throw New Exception($"er_RecuperaUtente_{logg.Utente}")
                        Dim tipiLogin As TelnoVan.TelnoVan.TipologiaLogin = strutturaUtente.TipoLoginAbilitati

                        ' Int32.MaxValue on the user means "not restricted at user level". If the
                        ' user belongs to a company group, the group's DefLoginAbilitati is used
                        ' instead.
                        If tipiLogin = Int32.MaxValue AndAlso strutturaUtente.GruppoAziende.IsNotEmpty Then
                            Dim strGruppo As PWKernel.FunzioniPegasoWeb.StrutturaGruppoAzienda = FunzioniPegasoWeb.RecuperaGruppoAzienda(strutturaUtente.GruppoAziende)
                            If strGruppo.Codice.IsEmpty Then Throw WSDescException.GenericError("er_RecuperaGruppoAzienda {0}", strutturaUtente.GruppoAziende)
                            tipiLogin = strGruppo.DefLoginAbilitati
                        End If

                        ' If the value is still Int32.MaxValue, methodsList stays empty, so
                        ' IN_AccessRefused is formatted with an empty list.
                        If tipiLogin = Int32.MaxValue Then
                            'Niente da fare, es. utente admin (root), tutti gli accessi sono ammessi
                        Else
                            Dim stringaMetodiAbilitati = ""
                            Dim bMethodSupported As Boolean = False
                            ' Every enabled method is put in the message, in the order
                            ' user/password, SSO, bypass. For example, USER_PWD together with
                            ' SINGLE_SIGN_ON yields LT_UserPsw and LT_SSO.
                            If tipiLogin.HasFlag(TelnoVan.TelnoVan.TipologiaLogin.USER_PWD) Then
                                bMethodSupported = True
                                stringaMetodiAbilitati &= WebService.Resources.Generic.LT_UserPsw & ", "
                            End If
                            If tipiLogin.HasFlag(TelnoVan.TelnoVan.TipologiaLogin.SINGLE_SIGN_ON) Then
                                bMethodSupported = True
                                stringaMetodiAbilitati &= WebService.Resources.Generic.LT_SSO & ", "
                            End If
                            If tipiLogin.HasFlag(TelnoVan.TelnoVan.TipologiaLogin.USER_PWD_NO_CHECK) Then
                                'Se previsto anche il bypass lo segnalo
                                bMethodSupported = True
                                stringaMetodiAbilitati &= WebService.Resources.Generic.LT_Bypass & ", "
                            End If

                            ' TrimEnd removes the trailing ", " left by the last appended method.
                            ' For example, "A, B, " becomes "A, B". When no flag matched, the list
                            ' stays empty.
                            If bMethodSupported Then
                                stringaMetodiAbilitati = stringaMetodiAbilitati.TrimEnd(","c, " "c)
                                methodsList &= stringaMetodiAbilitati
                            End If
                        End If

                        ' The resulting list, possibly empty, is placed into the IN_AccessRefused
                        ' template as its first argument.
                        SetError = String.Format(WebService.Resources.Generic.IN_AccessRefused, methodsList)
                    End If


                ' Disabled, unmapped and team-disabled users share one 401 message. A user
                ' disabled for external access gets 403 instead.
                Case PWKernel.FunzioniPegasoWeb.EsitoLogin.UTENTE_DISABILITATO,
                     PWKernel.FunzioniPegasoWeb.EsitoLogin.UTENTE_NON_MAPPATO,
                     PWKernel.FunzioniPegasoWeb.EsitoLogin.TEAM_DISABILITATO

                    ctx.OutgoingResponse.StatusCode = HttpStatusCode.Unauthorized
                    SetError = WebService.Resources.Generic.IN_UserNotEnabled

                Case PWKernel.FunzioniPegasoWeb.EsitoLogin.UTENTE_DISABILITATO_PER_ESTERNI

                    ctx.OutgoingResponse.StatusCode = HttpStatusCode.Forbidden
                    SetError = WebService.Resources.Generic.IN_UserNotEnabledForExternal

                Case PWKernel.FunzioniPegasoWeb.EsitoLogin.PASSWORD_ERRATA, PWKernel.FunzioniPegasoWeb.EsitoLogin.USER_NON_TROVATO

                    ctx.OutgoingResponse.StatusCode = HttpStatusCode.Unauthorized
                    SetError = WebService.Resources.Generic.IN_NoLogin

                ' The NONE_ERROR, UTENTE_BLOCCATO and PASSWORD_SCADUTA verdicts set neither a
                ' status nor an error here. They are completed by the If block below.
                Case PWKernel.FunzioniPegasoWeb.EsitoLogin.NONE_ERROR ' login ok

                Case PWKernel.FunzioniPegasoWeb.EsitoLogin.UTENTE_BLOCCATO, PWKernel.FunzioniPegasoWeb.EsitoLogin.PASSWORD_SCADUTA

                Case Else
                    ctx.OutgoingResponse.StatusCode = HttpStatusCode.Unauthorized
                    SetError = WebService.Resources.Generic.IN_ErrorLogin
            End Select

            ' A successful login, a locked user and an expired password all get a User object.
            ' Only the two flags below tell them apart, and only NONE_ERROR gets a token and
            ' companies.
            If LoginStatus = PWKernel.FunzioniPegasoWeb.EsitoLogin.NONE_ERROR OrElse
                LoginStatus = PWKernel.FunzioniPegasoWeb.EsitoLogin.UTENTE_BLOCCATO OrElse
                LoginStatus = PWKernel.FunzioniPegasoWeb.EsitoLogin.PASSWORD_SCADUTA Then

                ris = New TelnoVanWS.Access.User
                ' The defaults below are what locked or expired users receive: an empty token and
                ' an empty company list. Only color and language are then overwritten from the
                ' user record.
                ris.userLocked = LoginStatus = PWKernel.FunzioniPegasoWeb.EsitoLogin.UTENTE_BLOCCATO
                ris.code = If(logg.Utente, "")
                ris.username = If(logg.Username, "")
                ris.name = If(logg.NomeUtente, "")
                ris.surname = If(logg.CognomeUtente, "")
                ris.passwordExpired = LoginStatus = PWKernel.FunzioniPegasoWeb.EsitoLogin.PASSWORD_SCADUTA
                ris.color = "#000000"
                ris.companies = New List(Of TelnoVanWS.Access.AccessCompany) ' Simulates getCompanies when used on Pegaso app
                ris.webServiceVersion = Me.Version
                ris.activeAccess = New UserAccess With {.token = ""}

                ' The full user record is read on the open connection to fetch the color and
                ' language. A blank Codice means the user could not be loaded, and that is
                ' reported as a 500.
                Dim strutturaUtente As PWKernel.FunzioniPegasoWeb.StrutturaUtente = Me.FunzioniPegasoWeb.RecuperaUtente(odbcConn, If(logg.Utente, ""))
                If If(strutturaUtente.Codice, "").Trim() = "" Then Throw New WSDescException(HttpStatusCode.InternalServerError, "er_RecuperaUtente_{0}", WebService.Resources.Generic.EX_LoadingUser, logg.Utente)

                ris.color = strutturaUtente.Colore
                ' An empty or missing language falls back to "EN".
                ris.language = If(If(strutturaUtente.Lingua, "") <> "", strutturaUtente.Lingua, "EN")

                ' Only a fully successful login reaches the token and access-record steps. The
                ' response status is not changed on this path.
                If LoginStatus = PWKernel.FunzioniPegasoWeb.EsitoLogin.NONE_ERROR Then

                    ' The token is created before any transaction is opened. LoadCompanies
                    ' returning Nothing aborts the login with a 500.
                    ris.activeAccess = New UserAccess With {.token = PWKernel.FunzioniWS.MobileAccess.CreateAccessToken(Utility, odbcConn)}
                    ris.companies = Me.LoadCompanies(odbcConn, logg.Utente)
                    If ris.companies Is Nothing Then Throw New WSDescException(HttpStatusCode.InternalServerError, "er_LoadCompanies_{0}", WebService.Resources.Generic.EX_loadingAccess, logg.Utente)

                    ' The access record ties the token to the user code, device and application,
                    ' with login type USER_PWD. If the insert fails, the exception path rolls the
                    ' transaction back.
                    odbcTrans = odbcConn.BeginTransaction
                    If Not Me.FunzioniAccessiWS.InserisciAccesso(odbcConn, odbcTrans, ris.activeAccess.token, "", "", ris.code, pWDevice, credentials.application, TelnoVan.TelnoVan.TipologiaLogin.USER_PWD) Then Throw New WSDescException(HttpStatusCode.InternalServerError, "er_InserisciAccesso {0} {1} {2}", WebService.Resources.Generic.EX_AccessCreation, logg.Utente, pWDevice, credentials.application)
                    odbcTrans.Commit()

                    SetError = ""
                ElseIf LoginStatus = PWKernel.FunzioniPegasoWeb.EsitoLogin.PASSWORD_SCADUTA Then
                    ' Expired-password and locked users receive 401 together with their User
                    ' object, which has passwordExpired or userLocked set.
                    ctx.OutgoingResponse.StatusCode = HttpStatusCode.Unauthorized
                    SetError = WebService.Resources.Generic.IN_PasswordExpired
                ElseIf LoginStatus = PWKernel.FunzioniPegasoWeb.EsitoLogin.UTENTE_BLOCCATO Then
                    ' Utente bloccato ' succede perchè nel login inserisco controllo tentativi successivi.
                    ctx.OutgoingResponse.StatusCode = HttpStatusCode.Unauthorized
                    SetError = WebService.Resources.Generic.IN_LockedUser
                Else
                    ctx.OutgoingResponse.StatusCode = HttpStatusCode.InternalServerError
                    SetError = WebService.Resources.Generic.DE_InternalServerError
                End If
            End If

            Return New TelnoVanWS.GetResult(Of TelnoVanWS.Access.User)(ris, SetError)
        Catch ex As Exception
            ' Unlike the other Catch blocks, this one rolls back before logging. The result is
            ' still Nothing with the exception's description.
            If odbcTrans IsNot Nothing Then odbcTrans.Rollback()
            ctx.OutgoingResponse.StatusCode = ex.StatusCode
            Log(ex)
            Return New TelnoVanWS.GetResult(Of TelnoVanWS.Access.User)(Nothing, ex.Description)
        Finally
            ' Every exit path, including the early throws before Open, ends here. The state check
            ' avoids closing a connection that was never opened.
            If odbcConn.State <> ConnectionState.Closed Then odbcConn.Close()
        End Try
    End Function
End Class
