' Implements the service's access operations: a single sign-on login from a bearer id token, a
' re-login from an access token the service already issued, and a switch of the active company and
' group. Each public operation opens its own ODBC connection from PWLogin.DBString and closes it
' in Finally on every path. Each one turns any exception into a GetResult with no payload, using
' the exception's status code and description, and logs it. All three rely on class members such
' as ctx, PWLogin, Utility, FunzioniPegasoWeb and FunzioniAccessiWS. The login paths run GetLogin
' and map its outcome to an HTTP status and a localized message. LoadCompanies builds the company
' and group tree that is returned with a logged-in user.
Imports System.ServiceModel.Web
Imports System.Web
Imports TelnoVanWS
Imports TelnoVan.Extensions

Partial Public Class Access
    Implements TelnoVanWS.Access.IAccess

    ''' <summary>
    ''' Questa procedura permette di validare un login utente via SSO tramite token di Azure
    ''' </summary>
    ''' <returns>Dati Utente associato al SSO, API eseguite, Azienda default dell'utente</returns>
    Public Function loginSSO() As GetResult(Of TelnoVanWS.Access.User) Implements TelnoVanWS.Access.IAccess.LoginSSO
        ' The connection is opened only after the headers are checked, and the Finally block
        ' closes it whatever happens.
        Dim DBSys As New Odbc.OdbcConnection
        ' trans stays Nothing until the Valido branch begins a transaction, so the Catch block
        ' rolls back only when a transaction was started.
        Dim trans As Odbc.OdbcTransaction = Nothing
        Dim user As TelnoVanWS.Access.User
        Dim message As String
        Try
            ' When the SSO utilities are not initialized, the request fails with 403 before any
            ' header is read or the database is touched.
            If ObnoNo.Utils.Initialized = False Then
                Throw WSDescException.NoLog(Net.HttpStatusCode.Forbidden, Resources.Generic.EX_SSO_CONFIG)
            End If

            ' The Authorization header is expected in the form "Bearer <id token>". Only the
            ' parameter part is used, and the scheme is never compared.
            Dim mshToken As String = TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "Authorization")
            If mshToken.IsEmpty Then
                Throw WSDescException.MissingHeader("Authorization")
            End If
            Dim mshTokenHeader As Net.Http.Headers.AuthenticationHeaderValue = Nothing
            ' TryParse leaves mshTokenHeader as Nothing when the header cannot be parsed, so the
            ' next check answers with 400 instead of throwing.
            Net.Http.Headers.AuthenticationHeaderValue.TryParse(mshToken, mshTokenHeader)
            If mshTokenHeader Is Nothing OrElse mshTokenHeader.Parameter.IsEmpty Then
                Throw WSDescException.NoLog(Net.HttpStatusCode.BadRequest, Resources.Generic.EX_NoAuth)
            End If
            Dim id_token As String = mshTokenHeader.Parameter

            ' The pw-device value is stored later with the access record, so a missing header
            ' stops the login with a missing-header error.
            Dim device As String = TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "pw-device")
            If device.IsEmpty Then
                Throw WSDescException.MissingHeader("pw-device")
            End If

            ' If() turns a missing header into "", and both a missing header and "pegaso" are
            ' mapped to the application code PEGASOAPP. Any other value is used as it was sent,
            ' for example "crm" stays "crm".
            Dim applicazione As String = If(TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "pw-application"), "")
            If applicazione.IsEmpty OrElse applicazione = "pegaso" Then
                applicazione = "PEGASOAPP"
            End If
            If applicazione.IsEmpty Then
                Throw WSDescException.MissingHeader("pw-application")
            End If

            'PASSO 1
            'apro connesioni DB
            DBSys.ConnectionString = PWLogin.DBString
            ' One connection serves the application lookup, the user lookup and creation, the
            ' companies load and the access transaction.
            DBSys.Open()

            'PASSO 2
            '1. VERIFICO SE SERVE l'INSERIMENTO DI UNA RICHIESTA DI SBLOCCO
            Dim accessStatus As TelnoVanWS.Access.AccessRequestStatus.AccessStatus = Nothing

            ' MAX_ATTEMPTS is read into maxFailTenta, but nothing below uses it.
            Dim FunzioniWS As New PWKernel.FunzioniWS(PWLogin)
            Dim maxFailTenta As Integer = FunzioniWS.MAX_ATTEMPTS

            Dim app As PWKernel.FunzioniWS.PWApplication = Nothing
            ' Only a generic error (500) and not-found (404) stop the login here. Any other result
            ' continues with app as filled in by RecuperaApplicazione.
            Select Case FunzioniWS.RecuperaApplicazione(DBSys, Nothing, applicazione, app)
                Case Utility.stResult.ER_GENERICO
                    Throw New WSDescException(Net.HttpStatusCode.InternalServerError,
                                              "er_RecuperaApplicazione_{0}",
                                              Resources.Generic.EX_LoadingAppInfo,
                                              applicazione)
                Case Utility.stResult.NON_TROVATO
                    Throw New WSDescException(System.Net.HttpStatusCode.NotFound,
                                                Resources.Generic.EX_ApplicationNotFound,
                                                Resources.Generic.EX_ApplicationNotFound,
                                                TelnoVan.TelnoVan.LogLevel.ERROR,
                                                applicazione)
            End Select

            ' All three approval types fall through, so the application's approval type does not
            ' change the SSO flow.
            Select Case app.ApprovalType
                'entrambi i casi non necessitano di operazioni di verifica di sblocco utenze
                Case PWKernel.FunzioniWS.ApprovalType.Automatic
                    'do nothing
                Case PWKernel.FunzioniWS.ApprovalType.Manual
                    'do nothing
                Case PWKernel.FunzioniWS.ApprovalType.UserRequested
                    'do nothing
            End Select

            'recupero i dati dell'utente partendo dal token SSO
            If Not ObnoNo.Utils.ValidateIdToken(id_token, Utility) Then
                ' The token is validated before it is decoded, so the oid claim read below comes
                ' only from a token that passed ValidateIdToken.
                Throw WSDescException.GenericError("er_token_MS {0}", id_token)
            End If

            'decodifico idtoken
            Dim jwt As ObnoNo.PWJWT = New ObnoNo.PWJWT(id_token)
            ' The token's oid claim is the key used to find the user in the database. An empty oid
            ' answers with 400 without logging.
            Dim codiceUtente As String = jwt.oid
            If codiceUtente.IsEmpty() Then
                Throw WSDescException.NoLog(Net.HttpStatusCode.BadRequest, "Invalid user id")
            End If

            'recupera access_token per le API
            Dim MSToken As TelnoVan.IMSTokenHelper = ObnoNo.MSTokenHelper.FromAccessTokenOBO(
                                                    New String() {"https://graph.microsoft.com/.default"},
                                                    id_token)

            'lookup su DB
            Dim utente As New PWKernel.FunzioniPegasoWeb.StrutturaUtente
            With utente

                'RecuperaUtenteDaIdMicrosoft --> create or edit user if account is found
                With FunzioniPegasoWeb

                    Dim CreazioneUtenteMicrosoft As PWKernel.FunzioniPegasoWeb.RecuperoUtenteDaMSDelegate
                    ' The callback takes FunzioniPegasoWeb and the Graph token, so
                    ' RecuperaUtenteDaIDMicrosoft can use them when it needs to create or update
                    ' the account.
                    CreazioneUtenteMicrosoft = ObnoNo.Utils.CostruisciCallBackRecuperoUtente(FunzioniPegasoWeb, MSToken)

                    ' OK continues, NON_TROVATO answers with 404 without logging, and every other
                    ' result is a logged generic error that names the user id.
                    Select Case .RecuperaUtenteDaIDMicrosoft(DBSys, trans, codiceUtente, utente, CreazioneUtenteMicrosoft)
                        Case Utility.stResult.OK
                        Case Utility.stResult.NON_TROVATO
                            Throw WSDescException.NoLog(Net.HttpStatusCode.NotFound, "User not found")
                        Case Else
                            Throw WSDescException.GenericError("er_RecuperaUtenteDaIDMicrosoft {0}", codiceUtente)
                    End Select
                End With

                'Login
                Dim PWLoginObj As TelnoVan.TelnoVan.StrutturaLogin = PWLogin
                ' The stored username and password of the user found by oid are fed to GetLogin,
                ' with login type SSO so that the enabled-login-types check applies to SSO.
                PWLoginObj.Username = utente.UserName
                PWLoginObj.Password = utente.Password
                PWLoginObj.Azienda = "" 'non servono nell'ambito degli accessi
                PWLoginObj.Gruppo = "" 'non servono nell'ambito degli accessi
                PWLoginObj.TipoLogin = TelnoVan.TelnoVan.TipologiaLogin.LoginSSO   'dichiaro che sono in sso

                'dichiaro che sono in sso
                Dim _LoginOut As TelnoVan.TelnoVan.StrutturaLogin = Nothing
                ' GetLogin receives the caller's IP. Its output login replaces PWLoginObj unless
                ' the outcome is Errore or no output came back, so the fields read below come from
                ' it when available.
                Dim Login As PWKernel.FunzioniPegasoWeb.EsitoLogin = FunzioniPegasoWeb.GetLogin(PWLoginObj, GetRequestIP(), _LoginOut)
                If Login <> PWKernel.FunzioniPegasoWeb.EsitoLogin.Errore AndAlso _LoginOut IsNot Nothing Then
                    PWLoginObj = _LoginOut
                End If
                'valuto il login
                If Login = PWKernel.FunzioniPegasoWeb.EsitoLogin.Errore Then
                    Throw WSDescException.GenericError("er_GetLogin IP: '{0}' Usern: '{1}' Tipo: '{2}'",
                                                       GetRequestIP(), utente.UserName, PWLoginObj.TipoLogin)
                End If

                ' At this point Login can be any outcome except Errore. These flags feed the user
                ' object both for a valid login and for a refused one.
                Dim UtenteBloccato As Boolean = (Login = PWKernel.FunzioniPegasoWeb.EsitoLogin.UtenteBloccato)
                Dim PasswordScaduta As Boolean = (Login = PWKernel.FunzioniPegasoWeb.EsitoLogin.PasswordScaduta)
                user = Nothing
                ' LoginNonValido answers with 404 and IN_NoLogin. Every other outcome builds a
                ' user object, so a refused login still returns the user's details and flags.
                If Login <> PWKernel.FunzioniPegasoWeb.EsitoLogin.LoginNonValido Then

                    user = New TelnoVanWS.Access.User
                    user.userLocked = UtenteBloccato
                    user.code = If(PWLoginObj.Utente, "")
                    user.username = If(PWLoginObj.Username, "")
                    user.name = If(PWLoginObj.NomeUtente, "")
                    user.surname = If(PWLoginObj.CognomeUtente, "")
                    user.passwordExpired = PasswordScaduta
                    user.color = "#000000"
                    user.companies = New List(Of TelnoVanWS.Access.AccessCompany)
                    user.webServiceVersion = Version
                    ' activeAccess starts with an empty token and companies starts empty. Refused
                    ' outcomes return the user in that state, and only Valido fills both.
                    user.activeAccess = New TelnoVanWS.Access.UserAccess With {.token = ""}
                    user.color = utente.Colore
                    ' Language falls back to "EN" when utente.Lingua is Nothing or empty.
                    user.language = If(If(utente.Lingua, "") = "", "EN", utente.Lingua)

                    If Login = PWKernel.FunzioniPegasoWeb.EsitoLogin.Valido Then
                        'login OK
                        'genera token
                        user.activeAccess = New TelnoVanWS.Access.UserAccess With {.token = PWKernel.FunzioniWS.MobileAccess.CreateAccessToken(Utility, DBSys)}
                        user.companies = LoadCompanies(DBSys, PWLoginObj.Utente)
                        ' LoadCompanies returns Nothing on any failure, and that becomes a 500
                        ' with EX_loadingAccess for this user.
                        If user.companies Is Nothing Then Throw New WSDescException(Net.HttpStatusCode.InternalServerError, "er_LoadCompanies_{0}", Resources.Generic.EX_loadingAccess, PWLoginObj.Utente)

                        ' The access insert and the last-access update share one transaction, so
                        ' either both are committed or the Catch block rolls both back.
                        trans = DBSys.BeginTransaction()
                        ' The access row stores the new token with the user code, device and
                        ' application, and the login type SSO. The two empty arguments are passed
                        ' as they stand.
                        If Not FunzioniAccessiWS.InserisciAccesso(DBSys, trans, user.activeAccess.token, "", "", user.code, device, applicazione, TelnoVan.TelnoVan.TipologiaLogin.LoginSSO) Then
                            Throw New WSDescException(Net.HttpStatusCode.InternalServerError, "er_InserisciAccesso {0} {1} {2}", Resources.Generic.EX_AccessCreation, PWLoginObj.Utente, device, applicazione)
                        End If
                        If Not FunzioniPegasoWeb.ModificaUltimoAccessoUtente(DBSys, trans, user.code, applicazione, TelnoVan.TelnoVan.TipologiaLogin.LoginSSO, Nothing) Then
                            Throw WSDescException.GenericError("Err ModificaUltimoAccessoUtente  Utente: '{0}' Applicazione: '{1}'",
                                               user.code, applicazione)
                        End If

                        'Aggiunge il token alla tabella dei MSToken
                        PWKernel.FunzioniMicrosoft.AddMSToken(user.activeAccess.token, MSToken)

                        trans.Commit()
                    Else
                        ' Each refused outcome sets its own HTTP status and message. The response
                        ' then carries the partial user with status other than 200, and the OK
                        ' status at the end is reached only through the Valido branch.
                        Select Case Login
                            Case PWKernel.FunzioniPegasoWeb.EsitoLogin.LoginNonAbilitato
                                ctx.OutgoingResponse.StatusCode = System.Net.HttpStatusCode.Unauthorized
                                Dim LoginStr As String = ""
                                ' Integer.MaxValue in TipoLoginAbilitati means the user defines no
                                ' login types. The default of the user's company group is then
                                ' used, and a group that cannot be found is an error.
                                Dim TipoLoginUtente As TelnoVan.TelnoVan.TipologiaLogin = utente.TipoLoginAbilitati
                                If TipoLoginUtente = Integer.MaxValue AndAlso utente.GruppoAziende.IsNotEmpty Then
                                    Dim gruppo_aziende As PWKernel.FunzioniPegasoWeb.StrutturaGruppoAzienda = FunzioniPegasoWeb.RecuperaGruppoAzienda(utente.GruppoAziende)
                                    If gruppo_aziende.Codice.IsEmpty() Then
                                        Throw WSDescException.GenericError("er_RecuperaGruppoAzienda {0}", utente.GruppoAziende)
                                    End If
                                    TipoLoginUtente = gruppo_aziende.DefLoginAbilitati
                                End If
                                ' When neither the user nor the group defines login types,
                                ' LoginStr stays empty and the refusal message names no allowed
                                ' types.
                                If TipoLoginUtente = Integer.MaxValue Then
                                    'lista tipi di accesso non definita nè sull'utente nè sul gruppo!
                                Else
                                    Dim tipi As String = ""
                                    Dim found As Boolean = False
                                    'IF PER VERIFICARE SE C'E' E COSA C'E'
                                    If TipoLoginUtente.HasFlag(TelnoVan.TelnoVan.TipologiaLogin.LoginUserPass) Then
                                        found = True
                                        tipi &= Resources.Generic.LT_UserPsw & ", "
                                    End If
                                    If TipoLoginUtente.HasFlag(TelnoVan.TelnoVan.TipologiaLogin.LoginSSO) Then
                                        found = True
                                        tipi &= Resources.Generic.LT_SSO & ", "
                                    End If
                                    If TipoLoginUtente.HasFlag(TelnoVan.TelnoVan.TipologiaLogin.LoginByPass) Then
                                        found = True
                                        tipi &= Resources.Generic.LT_Bypass & ", "
                                    End If
                                    If found Then
                                        ' TrimEnd drops every trailing comma and space, which
                                        ' removes the last separator, along with any that end the
                                        ' label text itself.
                                        tipi = tipi.TrimEnd(","c, " "c)
                                        LoginStr &= tipi
                                    End If
                                End If
                                ' IN_AccessRefused is filled with the list of allowed login types,
                                ' which may be an empty string.
                                message = String.Format(Resources.Generic.IN_AccessRefused, LoginStr)
                            Case PWKernel.FunzioniPegasoWeb.EsitoLogin.LoginNonValidoEsterno1,
                                 PWKernel.FunzioniPegasoWeb.EsitoLogin.LoginNonValidoEsterno2,
                                 PWKernel.FunzioniPegasoWeb.EsitoLogin.UtenteNonValido
                                ctx.OutgoingResponse.StatusCode = System.Net.HttpStatusCode.Unauthorized
                                message = Resources.Generic.IN_UserNotEnabled
                            Case PWKernel.FunzioniPegasoWeb.EsitoLogin.LoginNonValidoEsterno
                                ctx.OutgoingResponse.StatusCode = System.Net.HttpStatusCode.Forbidden
                                message = Resources.Generic.IN_UserNotEnabledForExternal
                            Case PWKernel.FunzioniPegasoWeb.EsitoLogin.LoginNonValido,
                                 PWKernel.FunzioniPegasoWeb.EsitoLogin.UtenteInesistente
                                ctx.OutgoingResponse.StatusCode = System.Net.HttpStatusCode.Unauthorized
                                message = Resources.Generic.IN_NoLogin
                            Case PWKernel.FunzioniPegasoWeb.EsitoLogin.UtenteBloccato
                                ctx.OutgoingResponse.StatusCode = System.Net.HttpStatusCode.Unauthorized
                                message = Resources.Generic.IN_LockedUser
                            Case PWKernel.FunzioniPegasoWeb.EsitoLogin.PasswordScaduta
                                ctx.OutgoingResponse.StatusCode = System.Net.HttpStatusCode.Unauthorized
                                message = Resources.Generic.IN_PasswordExpired
                            Case Else
                                ctx.OutgoingResponse.StatusCode = System.Net.HttpStatusCode.Unauthorized
                                message = Resources.Generic.IN_ErrorLogin
                        End Select

                        ' The result carries both the user and the message, so a client gets the
                        ' lock and expiry flags along with the reason.
                        Return New GetResult(Of TelnoVanWS.Access.User)(user, message)
                    End If
                Else
                    Throw WSDescException.NoLog(Net.HttpStatusCode.NotFound, Resources.Generic.IN_NoLogin)
                End If

            End With
            ' Only a Valido login reaches this point, with a token, companies and a committed
            ' access record.
            ctx.OutgoingResponse.StatusCode = System.Net.HttpStatusCode.OK
            Return New GetResult(Of TelnoVanWS.Access.User)(user)

        Catch ex As Exception
            ' Rollback runs only when the Valido branch began a transaction. Errors raised before
            ' that point leave nothing to undo.
            If trans IsNot Nothing Then trans.Rollback()
            ' The HTTP status and the returned description both come from the exception, so a
            ' WSDescException's chosen status reaches the client.
            ctx.OutgoingResponse.StatusCode = ex.StatusCode()
            Log(ex)
            Return New GetResult(Of TelnoVanWS.Access.User)(Nothing, ex.Description())
        Finally
            ' The Finally block closes the connection on every path, including the early Return of
            ' a refused login.
            If Not DBSys.State = ConnectionState.Closed Then DBSys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Re-authenticates the holder of an access token this service issued, and returns the user
    ''' with the access tied to that token's company and group.
    ''' </summary>
    Public Function tokenLogin() As GetResult(Of TelnoVanWS.Access.User) Implements TelnoVanWS.Access.IAccess.TokenLogin
        Dim DBSys As New Odbc.OdbcConnection
        Dim trans As Odbc.OdbcTransaction = Nothing
        Dim user As TelnoVanWS.Access.User

        Try
            DBSys.ConnectionString = PWLogin.DBString
            DBSys.Open()

            ' ValidaRequest reads the access token from the request context and returns the stored
            ' access, including the user code, login type, company and group.
            Dim token As PWKernel.FunzioniWS.MobileAccess = FunzioniAccessiWS.ValidaRequest(DBSys, ctx, Nothing)

            Dim utente As PWKernel.FunzioniPegasoWeb.StrutturaUtente
            utente = FunzioniPegasoWeb.RecuperaUtente(DBSys, token.Utente)                        'Recupero Utente
            ' A user code that is missing or blank after trimming means the token's user no longer
            ' exists, and this is a logged generic error.
            If If(utente.Codice, "").Trim = "" Then Throw WSDescException.GenericError("er_RecuperaUtente_{0}", token.Utente)

            Dim PWLoginObj As TelnoVan.TelnoVan.StrutturaLogin = PWLogin

            PWLoginObj.Username = utente.UserName
            PWLoginObj.Password = utente.Password
            PWLoginObj.Azienda = ""  'non servono nell'ambito degli accessi
            PWLoginObj.Gruppo = ""   'non servono nell'ambito degli accessi
            ' The login type comes from the stored access, so a token created by SSO is checked
            ' again as an SSO login.
            PWLoginObj.TipoLogin = token.TipoLogin
            Dim _LoginOut As TelnoVan.TelnoVan.StrutturaLogin = Nothing

            ' GetLogin gets the fixed address "::1" here, while the error message below still
            ' reports the real request IP.
            Dim Login As PWKernel.FunzioniPegasoWeb.EsitoLogin = FunzioniPegasoWeb.GetLogin(PWLoginObj, "::1", _LoginOut)
            If Login <> PWKernel.FunzioniPegasoWeb.EsitoLogin.Errore AndAlso _LoginOut IsNot Nothing Then
                PWLoginObj = _LoginOut
            End If
            If Login = PWKernel.FunzioniPegasoWeb.EsitoLogin.Errore Then
                Throw WSDescException.GenericError("er_GetLogin IP: '{0}' Usern: '{1}' Tipo: '{2}'",
                                                   GetRequestIP(), utente.UserName, PWLoginObj.TipoLogin)
            End If


            Dim UtenteBloccato As Boolean = (Login = PWKernel.FunzioniPegasoWeb.EsitoLogin.UtenteBloccato)
            Dim PasswordScaduta As Boolean = (Login = PWKernel.FunzioniPegasoWeb.EsitoLogin.PasswordScaduta)
            user = Nothing

            ' Locked (403) and expired password (401) answer at once with no user. Unlike
            ' loginSSO, these outcomes return no partial user.
            If UtenteBloccato Then
                ctx.OutgoingResponse.StatusCode = System.Net.HttpStatusCode.Forbidden
                Return New GetResult(Of TelnoVanWS.Access.User)(user, Resources.Generic.IN_LockedUser)
            Else
                If PasswordScaduta Then
                    ctx.OutgoingResponse.StatusCode = System.Net.HttpStatusCode.Unauthorized
                    Return New GetResult(Of TelnoVanWS.Access.User)(user, Resources.Generic.IN_PasswordExpired)
                End If
            End If

            ' Success is decided by the returned login having a non-empty user code and password,
            ' not by the Login value itself.
            If PWLoginObj IsNot Nothing AndAlso PWLoginObj.Utente <> "" AndAlso PWLoginObj.Password <> "" Then  'Se il login e' OK
                'Costruisce informazioni utente
                user = New TelnoVanWS.Access.User
                user.userLocked = UtenteBloccato
                If PWLoginObj IsNot Nothing Then
                    user.code = PWLoginObj.Utente
                    user.username = PWLoginObj.Username
                    user.name = PWLoginObj.NomeUtente
                    user.surname = PWLoginObj.CognomeUtente
                    user.color = utente.Colore
                    user.passwordExpired = PasswordScaduta
                    ' Language is read from PWLogin.Lingua, with "EN" when it is empty.
                    user.language = If(PWLogin.Lingua = "", "EN", PWLogin.Lingua)
                    ' LoadAccess restores the access for the token's own company and group, so the
                    ' active access matches what the token was issued for.
                    user.activeAccess = LoadAccess(DBSys, trans, token, token.Azienda, token.Gruppo)  'T07:SC-777
                    user.webServiceVersion = Version
                    user.companies = LoadCompanies(DBSys, PWLoginObj.Utente)
                    ' A Nothing result from LoadCompanies means the load failed, and the request
                    ' fails with 500.
                    If user.companies Is Nothing Then Throw New WSDescException(Net.HttpStatusCode.InternalServerError, "er_LoadCompanies_{0}", Resources.Generic.EX_loadingAccess, PWLoginObj.Utente)
                End If
            Else
                Dim message As String
                Select Case Login
                    Case PWKernel.FunzioniPegasoWeb.EsitoLogin.LoginNonAbilitato
                        ctx.OutgoingResponse.StatusCode = System.Net.HttpStatusCode.Unauthorized
                        Dim LoginStr As String = ""
                        ' An empty user code paired with LoginNonAbilitato is logged as an error
                        ' and answered with the generic login message.
                        If PWLoginObj.Utente.IsEmpty Then
                            Utility.LogRecord("LOGIN PWNET", String.Format("No user ma esito = LoginNonAbilitato Usrn: '{0}'", PWLoginObj.Username), TelnoVan.TelnoVan.LogLevel.ERROR, "LOGIN PWNET")
                            message = Resources.Generic.IN_ErrorLogin
                        Else
                            ' The enabled login types are read again from the user record, with
                            ' the same fallback to the group default as in loginSSO.
                            Dim utenteLogin As PWKernel.FunzioniPegasoWeb.StrutturaUtente = FunzioniPegasoWeb.RecuperaUtente(PWLoginObj.Utente)
                            If utenteLogin.Codice.IsEmpty Then
                                Throw New Exception("er_RecuperaUtente_" & PWLoginObj.Utente)
                            End If
                            Dim TipoLoginUtente As TelnoVan.TelnoVan.TipologiaLogin = utenteLogin.TipoLoginAbilitati
                            If TipoLoginUtente = Integer.MaxValue AndAlso utenteLogin.GruppoAziende.IsNotEmpty Then
                                Dim gruppo_aziende As PWKernel.FunzioniPegasoWeb.StrutturaGruppoAzienda = FunzioniPegasoWeb.RecuperaGruppoAzienda(utenteLogin.GruppoAziende)
                                If gruppo_aziende.Codice.IsEmpty() Then
                                    Throw WSDescException.GenericError("er_RecuperaGruppoAzienda {0}", utenteLogin.GruppoAziende)
                                End If
                                TipoLoginUtente = gruppo_aziende.DefLoginAbilitati
                            End If

                            ' Neither the user nor the group defines login types, so the message
                            ' lists none.
                            If TipoLoginUtente = Integer.MaxValue Then
                                'lista tipi di accesso non definita nè sull'utente nè sul gruppo!
                            Else
                                Dim tipi As String = ""
                                Dim found As Boolean = False
                                'IF PER VERIFICARE SE C'E' E COSA C'E'
                                If TipoLoginUtente.HasFlag(TelnoVan.TelnoVan.TipologiaLogin.LoginUserPass) Then
                                    found = True
                                    tipi &= Resources.Generic.LT_UserPsw & ", "
                                End If
                                If TipoLoginUtente.HasFlag(TelnoVan.TelnoVan.TipologiaLogin.LoginSSO) Then
                                    found = True
                                    tipi &= Resources.Generic.LT_SSO & ", "
                                End If
                                If TipoLoginUtente.HasFlag(TelnoVan.TelnoVan.TipologiaLogin.LoginByPass) Then
                                    found = True
                                    tipi &= Resources.Generic.LT_Bypass & ", "
                                End If

                                ' Only when at least one flag matched is the trailing separator
                                ' trimmed and the list added to LoginStr.
                                If found Then
                                    tipi = tipi.TrimEnd(","c, " "c)
                                    LoginStr &= tipi
                                End If
                            End If
                        End If

                        message = String.Format(Resources.Generic.IN_AccessRefused, LoginStr)
                    Case PWKernel.FunzioniPegasoWeb.EsitoLogin.LoginNonValidoEsterno1, PWKernel.FunzioniPegasoWeb.EsitoLogin.LoginNonValidoEsterno2, PWKernel.FunzioniPegasoWeb.EsitoLogin.UtenteNonValido
                        ctx.OutgoingResponse.StatusCode = System.Net.HttpStatusCode.Unauthorized
                        message = Resources.Generic.IN_UserNotEnabled
                    Case PWKernel.FunzioniPegasoWeb.EsitoLogin.LoginNonValidoEsterno
                        ctx.OutgoingResponse.StatusCode = System.Net.HttpStatusCode.Forbidden
                        message = Resources.Generic.IN_UserNotEnabledForExternal
                    Case PWKernel.FunzioniPegasoWeb.EsitoLogin.LoginNonValido, PWKernel.FunzioniPegasoWeb.EsitoLogin.UtenteInesistente
                        ctx.OutgoingResponse.StatusCode = System.Net.HttpStatusCode.Unauthorized
                        message = Resources.Generic.IN_NoLogin
                    Case PWKernel.FunzioniPegasoWeb.EsitoLogin.UtenteBloccato
                        ctx.OutgoingResponse.StatusCode = System.Net.HttpStatusCode.Unauthorized
                        message = Resources.Generic.IN_LockedUser
                    Case PWKernel.FunzioniPegasoWeb.EsitoLogin.PasswordScaduta
                        ctx.OutgoingResponse.StatusCode = System.Net.HttpStatusCode.Unauthorized
                        message = Resources.Generic.IN_PasswordExpired
                    Case Else
                        ctx.OutgoingResponse.StatusCode = System.Net.HttpStatusCode.Unauthorized
                        message = Resources.Generic.IN_ErrorLogin
                End Select
                ' Throws with the status already set, and the Catch block then builds the result
                ' from it, so every refused token login returns no user.
                Throw WSDescException.NoLog(ctx.OutgoingResponse.StatusCode, message)
            End If

            ctx.OutgoingResponse.StatusCode = System.Net.HttpStatusCode.OK
            Return New GetResult(Of TelnoVanWS.Access.User)(user)

        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            ctx.OutgoingResponse.StatusCode = ex.StatusCode()
            Log(ex)
            Return New GetResult(Of TelnoVanWS.Access.User)(Nothing, ex.Description())

        Finally
            If Not DBSys.State = ConnectionState.Closed Then DBSys.Close()
        End Try

    End Function

    ''' <summary>
    ''' Groups the user's access rows by company. Each company and each group is fetched once and
    ''' cached in a dictionary, so that repeated codes reuse the same object.
    ''' </summary>
    Private Function LoadCompanies(ByRef DBSys As Odbc.OdbcConnection, userName As String) As List(Of TelnoVanWS.Access.AccessCompany)
        Try
            Dim dc_gruppi As New Dictionary(Of String, PWKernel.FunzioniPegasoWeb.StrutturaGruppo)
            Dim gruppo As New PWKernel.FunzioniPegasoWeb.StrutturaGruppo
            ' A Nothing list means the lookup failed and is turned into an error. An empty list
            ' gives an empty company list.
            Dim alAccessi As ArrayList = FunzioniPegasoWeb.RecuperaListaAccessiUtente(DBSys, userName)
            If alAccessi Is Nothing Then
                Throw WSDescException.GenericError("er_RecuperaListaAccessiUtente Username: '{0}'", userName)
            End If
            Dim dcAccessi As New Dictionary(Of String, TelnoVanWS.Access.AccessCompany)
            ' For example, rows (A,G1), (A,G2), (B,G1) give company A with groups G1 and G2 and
            ' company B with G1. Company A is read once and group G1 is read once.
            For Each objAccesso As Object In alAccessi
                Dim accesso As PWKernel.FunzioniPegasoWeb.StrutturaAccesso = objAccesso
                Dim azienda As TelnoVanWS.Access.AccessCompany = Nothing
                If dcAccessi.ContainsKey(accesso.Azienda) Then
                    azienda = dcAccessi.Item(accesso.Azienda)
                Else
                    Dim companyObj As PWKernel.FunzioniPegasoWeb.StrutturaAzienda = FunzioniPegasoWeb.RecuperaAzienda(DBSys, accesso.Azienda)
                    ' A company code that cannot be resolved fails the whole load instead of being
                    ' skipped.
                    If If(companyObj.Codice, "") = "" Then
                        Throw WSDescException.GenericError("er_RecuperaAzienda Azienda: '{0}'",
                                                           accesso.Azienda)
                    End If
                    'Se la Company non è presente sul Dictionary aggiunge la Company
                    azienda = New TelnoVanWS.Access.AccessCompany
                    azienda.code = companyObj.Codice
                    azienda.description = companyObj.Descrizione
                    azienda.color = companyObj.ColoreAzienda
                    azienda.groups = New List(Of TelnoVanWS.Access.AccessGroup)
                    dcAccessi.Add(accesso.Azienda, azienda)
                End If
                ' Group lookups are cached in dc_gruppi, but new entries are stored under the code
                ' the record returns and looked up by the access row's group code.
                If Not (dc_gruppi.TryGetValue(accesso.Gruppo, gruppo)) Then
                    gruppo = FunzioniPegasoWeb.RecuperaGruppo(DBSys, accesso.Gruppo)
                    If If(gruppo.Codice, "") = "" Then
                        Throw WSDescException.GenericError("er_RecuperaGruppo Gruppo: '{0}'",
                                                           accesso.Gruppo)
                    End If
                    dc_gruppi.Add(gruppo.Codice, gruppo)
                End If
                Dim access As New TelnoVanWS.Access.AccessGroup
                access.code = gruppo.Codice
                access.description = gruppo.Descrizione
                ' The default flag comes from each access row, so the same group can be default
                ' under one company and not under another.
                access.[default] = accesso.Predefinito
                azienda.groups.Add(access)
                dcAccessi(accesso.Azienda) = azienda
            Next

            ' The list is built from the dictionary values, so it holds one entry for each
            ' distinct company code.
            Return New List(Of TelnoVanWS.Access.AccessCompany)(dcAccessi.Values)

        Catch ex As Exception
            Log(ex)
            ' Every failure is logged here and reported as Nothing. Callers check for Nothing and
            ' answer with 500.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Switches the active access of a valid token to the company and group in credentials, and
    ''' returns the access LoadAccess builds.
    ''' </summary>
    Public Function access(credentials As TelnoVanWS.Access.AccessCredentials) As GetResult(Of TelnoVanWS.Access.UserAccess) Implements TelnoVanWS.Access.IAccess.Access
        Dim DBSys As New Odbc.OdbcConnection
        Dim trans As Odbc.OdbcTransaction = Nothing
        Try
            DBSys.ConnectionString = PWLogin.DBString
            DBSys.Open()

            ' ValidaRequest runs first, so the company and group are applied only to the access of
            ' a token that has been validated.
            Dim token As PWKernel.FunzioniWS.MobileAccess = FunzioniAccessiWS.ValidaRequest(DBSys, ctx, Nothing)
            Dim userAccess As TelnoVanWS.Access.UserAccess = LoadAccess(DBSys, trans, token, credentials.company, credentials.group)

            ' The connection is closed before returning, and the Finally check then skips it
            ' because its state is already Closed.
            DBSys.Close()

            ' On success no status code is set here, and the response keeps whatever status it
            ' already had.
            Return New GetResult(Of TelnoVanWS.Access.UserAccess)(userAccess)

        Catch ex As Exception
            ' Only LoadAccess could have set trans, so Rollback runs only if it did.
            If trans IsNot Nothing Then trans.Rollback()
            Log(ex)
            ctx.OutgoingResponse.StatusCode = ex.StatusCode()
            Return New GetResult(Of TelnoVanWS.Access.UserAccess)(Nothing, ex.Description())

        Finally
            If Not DBSys.State = ConnectionState.Closed Then DBSys.Close()
        End Try

    End Function

End Class
