' Handles email verification and manager approval for mobile access requests, working on the
' authentication database over ODBC. resendVerification builds a fresh verification token for a
' stored request and mails it. verifyEmail decrypts such a token, marks the user's email verified,
' then processes that user's pending portal and dashboard requests inside the same authentication
' transaction. requireApproval records the manager's email on a request and mails the manager, or
' auto-approves for one fixed demo address. The three public methods share a pattern: check the
' Authorization header, work in a transaction, then either set 200 and return True, or log, roll
' back, copy the exception's status code onto the shared ctx response and return False with its
' description.
Imports TelnoVan.TelnoVan
Imports PWKernel.FunzioniPegasoWeb
Imports PWKernel.FunzioniWS
Imports TelnoVan.TelnoVan.Cifratura
Imports TelnoVanWS.TelnoVanWS
Imports System.Data.Odbc
Imports System.Globalization
Imports System.Net
Imports System.ServiceModel.Web
Imports System.IO
Imports PWKernel
Imports TelnoVanWS.Access
Imports TelnoVanWS
Imports PWPasswordManager.PasswordManager


Partial Public Class Access
    Implements IAccess


#Region "Account management"


    ''' <summary>
    ''' Gestione del reinvio di una mail di verifica
    ''' </summary>
    ''' <param name="resend">indirizzo email e applicazione a cui reinviare la mail di verifica</param>
    ''' <returns></returns>
    Public Function resendVerification(resend As FunzioniWS.AccessRequest) As GetResult(Of Boolean) Implements IAccess.resendVerification
        ' Created without a connection string so the Finally block can test its State even when a
        ' failure happens before it is opened.
        Dim DBAuth As New System.Data.Odbc.OdbcConnection()
        Dim DBAuthTran As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            ' Either the XAuth or the AuthorizationWeb scheme is accepted here; verifyEmail
            ' instead accepts only SysAuth.
            Dim Authorization = If(TelnoVanWS.GetDataFromHeaders(ctx, "Authorization"), "")
            ' Nella richiesta deve avere un header 'Authorization" coerente con l'applicazione in uso
            If (CheckAuthentication(AuthSchema.XAuth, Authorization) OrElse CheckAuthentication(AuthSchema.AuthorizationWeb, Authorization)) = False Then
                Throw New WSDescException(HttpStatusCode.Unauthorized, "Autorizzazione applicazione non valida", Global.WebService.Resources.Generic.EX_RequestUnauthorized, LogLevel.Warning, String.Empty)
            End If

            ' The email and device identify the request and come only from headers; the body is
            ' used just for the application code.
            Dim Email = If(TelnoVanWS.GetDataFromHeaders(ctx, "pw-email"), "")
            Dim Device = If(TelnoVanWS.GetDataFromHeaders(ctx, "pw-device"), "")
            Dim DeviceV2 = If(TelnoVanWS.GetDataFromHeaders(ctx, "pw-device-v2"), "")
            ' A non-empty pw-device-v2 header replaces pw-device, so newer clients are matched on
            ' the v2 identifier.
            If DeviceV2.IsNotEmpty Then Device = DeviceV2

            DBAuth.ConnectionString = PWLogin.DBString
            DBAuth.Open()
            ' A missing body is tolerated by substituting an empty request, which then falls into
            ' the default application below.
            If resend Is Nothing Then
                resend = New AccessRequest()
            End If
            ' An empty code or the alias "pegaso" is normalised to "PEGASOAPP", so both spellings
            ' find the same stored request.
            If (resend.application.IsEmpty OrElse resend.application = "pegaso") Then
                resend.application = "PEGASOAPP"
            End If

            'recupero app
            Dim App As PWApplication = Nothing
            ' The application is read on its own short-lived connection closed by Using; App is
            ' kept for the confirmation mail. KO becomes a generic error, NoData a 404.
            Using DBApp As New System.Data.Odbc.OdbcConnection(PWLogin.DBString)
                DBApp.Open()
                Dim resApp = FunzioniWS.RecuperaApplicazione(DBApp, Nothing, resend.application, App)
                Select Case resApp
                    Case stResult.KO
                        Throw (WSDescException.GenericError("er_RecuperaApplicazione_{0}", resend.application))
                    Case stResult.NoData
                        Throw New WSDescException(HttpStatusCode.NotFound, Global.WebService.Resources.Generic.EX_ApplicationNotFound, Global.WebService.Resources.Generic.EX_ApplicationNotFound, LogLevel.Warning, resend.application)
                    Case Else
                        ' Procedi con la compilazione
                End Select
            End Using

            ' Rich is a three-item tuple used to rebuild the request; Item1 also supplies the
            ' language of the mail.
            Dim Rich = FunzioniWS.RecuperaRichiestaAccesso(DBAuth, Email, Device, resend.application)
            If Rich Is Nothing Then Throw New WSDescException(HttpStatusCode.NotFound, "er_RecuperaRichiestaAccesso Email: '{0}' Device: '{1}' App: '{2}'", Global.WebService.Resources.Generic.EX_AccessRequestNotFound, LogLevel.Warning, Email, Device, resend.application)

            ' Each resend gets the current time and a new salt before the token is encrypted from
            ' authData. Random.Next excludes its upper bound, so the salt lies between 10000 and
            ' 99998.
            Dim VerifyRequest As New AccessRequest(Rich.Item1, Rich.Item2, Rich.Item3)
            VerifyRequest.dateTime = Date.Now
            VerifyRequest.salt = New Random().Next(10000, 99999)
            VerifyRequest.authToken = FunzioniWS.CryptToken(VerifyRequest.authData)
            ' The transaction covers only the update of the stored verification data.
            DBAuthTran = DBAuth.BeginTransaction
            If FunzioniWS.AggiornaDatiVerificaEmail(DBAuth, DBAuthTran, VerifyRequest) = False Then Throw WSDescException.GenericError("er_AggiornaDatiVerificaEmail Device:'{0}' Mail: '{1}' App: '{2}'", VerifyRequest.deviceId, VerifyRequest.email, VerifyRequest.application)

            DBAuthTran.Commit()
            ' Cleared after commit so the catch block will not try to roll back work already
            ' committed.
            DBAuthTran = Nothing

            DBAuth.Close()

            ' The mail is sent only after commit and close; if sending throws, the new token stays
            ' stored and the caller still receives False with the error status.
            FunzioniWS.InviaConfermaEmail(VerifyRequest, App, Rich.Item1.lingua)
            ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK
            Return New GetResult(Of Boolean)(True, "")

        Catch ex As Exception
            Log(ex)
            ' Rollback happens only while a transaction is still open, i.e. when the update itself
            ' failed.
            If DBAuthTran IsNot Nothing Then DBAuthTran.Rollback()
            ctx.OutgoingResponse.StatusCode = ex.StatusCode
            Return New GetResult(Of Boolean)(False, ex.Description)
        Finally
            ' ConnectionState.Closed is 0, so any other state converts to True and the connection
            ' is closed.
            If DBAuth.State Then DBAuth.Close()
        End Try
    End Function

    ''' <summary>
    ''' Verifica del token passato e risposta all'utente
    ''' </summary>
    ''' <param name="token">token cifrato</param>
    ''' <returns>risultato della verifica: success in caso di verifica 'application/json;charset=utf-8'</returns>
    Public Function verifyEmail(token As String) As GetResult(Of Boolean) Implements IAccess.verifyEmail
        ' Created unopened so the Finally block can safely check its State on every exit path.
        Dim DBAuth As New System.Data.Odbc.OdbcConnection()
        Dim DBTran As OdbcTransaction = Nothing
        Dim DBAuthTran As OdbcTransaction = Nothing
        Try
            ' Controllo sull'applicazione chiamante
            Dim Authorization = If(TelnoVanWS.GetDataFromHeaders(ctx, "Authorization"), "")
            ' Nella richiesta deve avere un header 'Authorization" coerente con l'applicazione in uso
            If Not CheckAuthentication(AuthSchema.SysAuth, Authorization) Then
                Throw New WSDescException(HttpStatusCode.Unauthorized, "Autorizzazione applicazione non valida", Global.WebService.Resources.Generic.EX_RequestUnauthorized, LogLevel.Warning, String.Empty)
            End If

            ' A null or empty token is rejected as a missing value before any decryption.
            If String.IsNullOrEmpty(token) Then Throw WSDescException.MissingValue("token")
            ' recupero dell'utente
            Dim Rich As New FunzioniWS.AccessRequest(Utility.SplitToStrings(FunzioniWS.DecryptToken(token), FunzioniWS.AccessRequest.dataSeparator))
            ' An empty deviceId means the token did not decrypt into valid request data, reported
            ' as 400 without logging.
            If Rich.deviceId = "" Then Throw WSDescException.NoLog(HttpStatusCode.BadRequest, Global.WebService.Resources.Generic.EX_InvalidToken)
            ' Expiry is inclusive: with a two-hour span, a token stamped at 09:00 is rejected from
            ' 11:00 on, 11:00 itself included.
            If (Rich.dateTime.Add(ScadenzaTokenApprovazione) <= Now) Then Throw WSDescException.NoLog(HttpStatusCode.BadRequest, Global.WebService.Resources.Generic.EX_ExpiredLink)
            DBAuth.ConnectionString = PWLogin.DBString
            DBAuth.Open()
            ' One transaction spans the user lookup, verification and both request handlers, so a
            ' failure in either handler also undoes the verification. Updates the handlers make
            ' through their own connections are not covered by it.
            DBAuthTran = DBAuth.BeginTransaction
            Dim User = FunzioniWS.RecuperaUtenteDaTokenVerifica(DBAuth, DBAuthTran, token)
            If User Is Nothing Then Throw WSDescException.GenericError("er_RecuperaUtenteDaTokenVerifica Token: {0}", token)
            ' A user row without an email is reported as an expired verification (404).
            If String.IsNullOrEmpty(User.email) Then Throw WSDescException.NoLog(HttpStatusCode.NotFound, Global.WebService.Resources.Generic.EX_VerificationExpired)
            ' An already verified user ends on the exception path, so the response carries status
            ' 202 but returns False with the informational message.
            If User.verificato = True Then Throw WSDescException.NoLog(HttpStatusCode.Accepted, Global.WebService.Resources.Generic.IN_EmailAlreadyVerified)
            If Not FunzioniWS.VerificaEmail(DBAuth, DBAuthTran, User.email) Then Throw WSDescException.GenericError("er_VerificaEmail Email: {0}", User.email)
            ' Portal requests are processed before dashboard requests; both read through this
            ' connection and transaction.
            GestisciRichiestaPortale(DBAuth, DBAuthTran, User.email, User.lingua)
            GestisciRichiestaDashboard(DBAuth, DBAuthTran, User.email, User.lingua)
            DBAuthTran.Commit()
            DBAuth.Close()
            ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK
            Return New GetResult(Of Boolean)(True, "")
        Catch ex As Exception
            Log(ex)
            ' A failing rollback is swallowed so the original exception's status and description
            ' still reach the caller.
            Try
                If DBAuthTran IsNot Nothing Then DBAuthTran.Rollback()
            Catch exx As Exception
            End Try
            ctx.OutgoingResponse.StatusCode = ex.StatusCode
            Return New GetResult(Of Boolean)(False, ex.Description)
        Finally
            ' ConnectionState.Closed is 0; any other state counts as True and is closed.
            If DBAuth.State Then DBAuth.Close()
        End Try
    End Function

    ''' <summary>
    ''' Verifica se esistono richieste sul portale non fliustrate e  le gestisce, invia e-mail richiesta caricamento voci
    ''' </summary>
    ''' <param name="DBAuth">connessione letta</param>
    ''' <param name="DBAuthTran">transazione</param>
    ''' <param name="Email">email da verificare</param>
    ''' <param name="Lingua">lingua del messaggio</param>
    ''' <remarks></remarks>
    Private Sub GestisciRichiestaPortale(ByVal DBAuth As OdbcConnection, ByVal DBAuthTran As OdbcTransaction, ByVal Email As String, ByVal Lingua As String)
        '1- filtro sullo stato in attesa di approvazione o in attesa di verifica (lascio in sospeso le altre)
        Dim strReq = "SELECT * FROM dt_mobile_richieste WHERE EMAILRESPONSABILE = '' AND EMAILUTENTE = '" & Utility.ValidateString(Email, MatchType.ExactMatch) & "' AND STATOAPPROVAZIONE IN (" & stAccessRequest.InAttesaVerificaEmail & "," & stAccessRequest.InAttesaApprovazioneManager & ") AND APPLICAZIONE IN (SELECT APP.CODICE FROM pw_app_info APP WHERE APP.TIPOFLUSSO = " & FunzioniWS.TipoFlussoApplicazione.Portale & ")  ORDER BY DATARICHIESTA DESC"

        ' Reads within the caller's transaction only requests without a manager email that are
        ' still waiting for email verification or manager approval, for portal-type applications,
        ' newest first, so the first row is the most recent one.
        Dim iRichieste = Utility.GetIEnumerator(DBAuth, DBAuthTran, strReq, Nothing)
        ' DBSys and DBData both open the company database; DBAuthUp is a second authentication
        ' connection used for flag updates outside the caller's transaction.
        Using DBSys As New System.Data.Odbc.OdbcConnection(PWLogin.DBAziendaString)
            Using DBData As New System.Data.Odbc.OdbcConnection(PWLogin.DBAziendaString)
                Using DBAuthUp As New System.Data.Odbc.OdbcConnection(PWLogin.DBString)
                    DBSys.Open()
                    DBData.Open()
                    DBAuthUp.Open()
                    Dim DBDataTran As System.Data.Odbc.OdbcTransaction = Nothing
                    ' Only the newest request is turned into a ticket; every later, older row gets
                    ' STATO 'A'. Example: rows R3, R2, R1 (newest first) give a ticket for R3, and
                    ' R2 and R1 are flagged.
                    Dim Validato As Boolean = False
                    Try
                        While iRichieste.MoveNext
                            If Validato Then
                                Dim C As New System.Collections.Specialized.StringCollection
                                C.Add("EMAILUTENTE = '" & Utility.ValidateString(iRichieste.Current.Item("EMAILUTENTE"), MatchType.ExactMatch) & "'")
                                C.Add("IDDISPOSITIVO = '" & Utility.ValidateString(iRichieste.Current.Item("IDDISPOSITIVO"), MatchType.ExactMatch) & "'")
                                C.Add("APPLICAZIONE = '" & Utility.ValidateString(iRichieste.Current.Item("APPLICAZIONE"), MatchType.ExactMatch) & "'")
                                ' SetFlag runs on DBAuthUp with no transaction, so these flags
                                ' persist even if verifyEmail later rolls back.
                                If Utility.SetFlag(DBAuthUp, Nothing, "dt_mobile_richieste", "A", "STATO", C) <> stResult.OK Then Throw WSDescException.GenericError("er_SetFlag dt_mobile_richieste {0} {1} {2}", iRichieste.Current.Item("EMAILUTENTE"), iRichieste.Current.Item("IDDISPOSITIVO"), iRichieste.Current.Item("APPLICAZIONE"))
                                Continue While
                            End If

                            '2- presa del più recente per utente e dispositivo && stato in attesa di approvazione o in attesa di verifica
                            DBDataTran = DBSys.BeginTransaction

                            Dim RichiestaCorrente As New FunzioniWS.MobileRequest(iRichieste)

                            ' Device and user are read through the caller's connection and
                            ' transaction; an empty id or email aborts the whole loop.
                            Dim DispositivoCorrente = FunzioniWS.RecuperaDispositivo(DBAuth, DBAuthTran, RichiestaCorrente.deviceId)
                            If DispositivoCorrente.id.IsEmpty Then Throw WSDescException.GenericError("er_RecuperaDispositivo {0}", RichiestaCorrente.deviceId)

                            Dim UtenteCorrente = FunzioniWS.RecuperaUtente(DBAuth, DBAuthTran, RichiestaCorrente.emailUtente)
                            If UtenteCorrente.email.IsEmpty Then Throw WSDescException.GenericError("er_RecuperaUtente {0}", RichiestaCorrente.deviceId)

                            ' Arguments shift against the parameter names: DBAuthUp fills DBSys,
                            ' DBSys fills DBData, and DBData fills DBDataRead.
                            CreaRichiestaPortale(DBAuthUp, DBSys, DBDataTran, DBData, DBAuth, DBAuthTran, RichiestaCorrente, DispositivoCorrente, UtenteCorrente, Lingua)
                            ' Set before commit, so if the commit throws, the catch still sees the
                            ' flag, and all following rows would have been treated as older ones.
                            Validato = True
                            DBDataTran.Commit()
                            '5- chiusura transazione
                        End While
                    Catch ex As Exception
                        Log(ex)
                        Try
                            ' The inner try absorbs a rollback failure, for example when no
                            ' company transaction was begun and DBDataTran is still Nothing, and
                            ' then rethrows so verifyEmail rolls back its own transaction.
                            DBDataTran.Rollback()
                        Catch exx As Exception
                        End Try
                        Throw
                    End Try
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Creazione della richiesta per il portale e invio e-mail
    ''' </summary>
    ''' <param name="DBSys">connessione aperta alla tabella ENTI </param>
    ''' <param name="DBData">connessione aperta inclusa la transazione DBDataTran</param>
    ''' <param name="DBDataTran">transazione per inserimento nuova ente</param>
    ''' <param name="DBDataRead">connessione aperte per la lettura dei dati in altro thread</param>
    ''' <param name="DBAuth">connessione aperta inclusa la transazione se specificata in DBAuthTran</param>
    ''' <param name="DBAuthTran">transazione per inserimento utente se indicata</param>
    ''' <param name="Richiesta">oggetto con i dati della richiesta di accesso</param>
    ''' <param name="Dispositivo">oggetto con i dati del dispositivo</param>
    ''' <param name="Utente">oggetto con i dati dell'utente su DB</param>
    ''' <remarks></remarks>
    Private Sub CreaRichiestaPortale(ByVal DBSys As System.Data.Odbc.OdbcConnection, ByVal DBData As System.Data.Odbc.OdbcConnection, ByVal DBDataTran As System.Data.Odbc.OdbcTransaction, ByVal DBDataRead As System.Data.Odbc.OdbcConnection, ByVal DBAuth As System.Data.Odbc.OdbcConnection, ByVal DBAuthTran As System.Data.Odbc.OdbcTransaction, ByVal Richiesta As FunzioniWS.MobileRequest, ByVal Dispositivo As FunzioniWS.MobileDevice, ByVal Utente As FunzioniWS.MobileUser, ByVal lingua As String)
        ' The DBSys parameter here is the caller's authentication connection DBAuthUp, so the
        ' application and the company list are read from the authentication database.
        Dim App As PWApplication = Nothing
        Dim resApp = FunzioniWS.RecuperaApplicazione(DBSys, Nothing, Richiesta.Applicazione, App)
        Select Case resApp
            Case stResult.KO
                Throw (WSDescException.GenericError("er_RecuperaApplicazione_{0}", Richiesta.Applicazione))
            Case stResult.NoData
                Throw New WSDescException(HttpStatusCode.NotFound, Global.WebService.Resources.Generic.EX_ApplicationNotFound, Global.WebService.Resources.Generic.EX_ApplicationNotFound, LogLevel.Warning, Richiesta.Applicazione)
            Case Else
                ' Procedi con la compilazione
        End Select

        ' Loads the GestionePegasoWeb parameter group, which supplies the company filter below and
        ' is passed on to ticket creation.
        Dim ConfigPw = Utility.GetParameters("GestionePegasoWeb", "", True)

        '1- recuperare l'elenco degli enti su tabella 
        ' se specificati in parametri cerca solo in questi enti
        Dim prmEnti() = If(ConfigPw.ContainsKey("AZIENDEENTITA"), ConfigPw("AZIENDEENTITA"), "").Split({","c}, StringSplitOptions.RemoveEmptyEntries)
        Dim Clienti = FunzioniPegasoWeb.RecuperaAziende(DBSys, prmEnti)

        '2- ciclare su tutti gli enti verificando se è presente partita iva indicata in entrata, tramite connessione aperta caricata con la stringa 
        Dim ValidClienti = False
        ' Counts active client rows (STATO null or empty) that are their own billing client and
        ' whose PARTITAIVA equals the request's deviceId.
        Dim SQL As String =
            "SELECT COALESCE(COUNT(*),0) FROM an_enti " &
            " WHERE (STATO IS NULL OR STATO = '') AND TIPO = 'CLIENTE' AND CODICE = CLIENTEFATTURAZIONE " &
            " AND PARTITAIVA = '" & Utility.ValidateString(Richiesta.deviceId, MatchType.ExactMatch) & "'"
        ' Each company database is opened with its decrypted connection string, and the search
        ' stops at the first database with a positive count.
        For Each C In Clienti.Values
            Using DBGlobal As New OdbcConnection(Utility.DecryptData(C.DBGlobalString))
                DBGlobal.Open()
                Dim cmd As New System.Data.Odbc.OdbcCommand(SQL, DBGlobal)
                ' The scalar result is implicitly converted to Integer; COALESCE makes the count 0
                ' rather than null when nothing matches.
                Dim Res As Integer = cmd.ExecuteScalar()
                If Res > 0 Then
                    '3- se trovati vicino iva in almeno un database, creare richiesta di accesso in stato Vuota 
                    ValidClienti = True
                    Exit For
                End If
            End Using
        Next
        ' With no match in any database, the request is marked Rejected in the caller's
        ' authentication transaction and an informational mail is sent.
        If ValidClienti = False Then
            '4- se non trovata corrispondenza con nessuna partita iva, generare una e-mail di informazione
            If FunzioniWS.CambiaStatoApprovazioneAccesso(DBAuth, DBAuthTran, Richiesta.emailUtente, Richiesta.deviceId, Richiesta.Applicazione, StatoApprovazioneDoc.Rifiutata) = False Then Throw WSDescException.GenericError("er_CambiaStatoApprovazioneAccesso Device:'{0}' Email: '{1}' App: '{2}'", Richiesta.deviceId, Richiesta.emailUtente, Richiesta.Applicazione)
            FunzioniWS.InviaMailNessunaCorrispondenza(Richiesta, App, lingua)
        Else
            ' With a match, a portal access ticket is created using the company transaction and
            ' the authentication transaction, then an acknowledgement mail is sent.
            FunzioniWS.CreaTicketAccessoPortale(DBSys, DBDataRead, DBData, DBDataTran, DBAuth, DBAuthTran, Richiesta, Dispositivo, Utente, App, ConfigPw)
            FunzioniWS.InviaMailPresaInCaricoRichiestaAccesso(Richiesta, Dispositivo, App, lingua)
        End If
    End Sub


    ''' <summary>
    ''' Same selection and loop as GestisciRichiestaPortale, but only for dashboard-type
    ''' applications, and each newest request is handled by CreaRichiestaDashBoard.
    ''' </summary>
    Private Sub GestisciRichiestaDashboard(ByVal DBAuth As OdbcConnection, ByVal DBAuthTran As OdbcTransaction, ByVal Email As String, ByVal Lingua As String)
        '1- filtro sullo stato in attesa di approvazione o in attesa di verifica (lascio in sospeso le altre)
        Dim strReq = "SELECT * FROM dt_mobile_richieste WHERE EMAILRESPONSABILE = '' AND EMAILUTENTE = '" & Utility.ValidateString(Email, MatchType.ExactMatch) & "' AND STATOAPPROVAZIONE IN (" & stAccessRequest.InAttesaVerificaEmail & "," & stAccessRequest.InAttesaApprovazioneManager & ") AND APPLICAZIONE IN (SELECT APP.CODICE FROM pw_app_info APP WHERE APP.TIPOFLUSSO = " & FunzioniWS.TipoFlussoApplicazione.Dashboard & ")  ORDER BY DATARICHIESTA DESC"

        Dim iRichieste = Utility.GetIEnumerator(DBAuth, DBAuthTran, strReq, Nothing)
        Using DBSys As New System.Data.Odbc.OdbcConnection(PWLogin.DBAziendaString)
            Using DBData As New System.Data.Odbc.OdbcConnection(PWLogin.DBAziendaString)
                ' DBAuthUp again carries the SetFlag updates for older requests outside the
                ' caller's transaction, so those flags persist after a rollback.
                Using DBAuthUp As New System.Data.Odbc.OdbcConnection(PWLogin.DBString)
                    DBSys.Open()
                    DBData.Open()
                    DBAuthUp.Open()
                    Dim DBDataTran As System.Data.Odbc.OdbcTransaction = Nothing
                    Dim Validato As Boolean = False
                    Try
                        ' Rows arrive newest first: the first is ticketed, and each later row for
                        ' the same email, device and application is flagged with STATO 'A'.
                        While iRichieste.MoveNext
                            If Validato Then
                                Dim C As New System.Collections.Specialized.StringCollection
                                C.Add("EMAILUTENTE = '" & Utility.ValidateString(iRichieste.Current.Item("EMAILUTENTE"), MatchType.ExactMatch) & "'")
                                C.Add("IDDISPOSITIVO = '" & Utility.ValidateString(iRichieste.Current.Item("IDDISPOSITIVO"), MatchType.ExactMatch) & "'")
                                C.Add("APPLICAZIONE = '" & Utility.ValidateString(iRichieste.Current.Item("APPLICAZIONE"), MatchType.ExactMatch) & "'")
                                If Utility.SetFlag(DBAuthUp, Nothing, "dt_mobile_richieste", "A", "STATO", C) <> stResult.OK Then Throw WSDescException.GenericError("er_SetFlag dt_mobile_richieste {0} {1} {2}", iRichieste.Current.Item("EMAILUTENTE"), iRichieste.Current.Item("IDDISPOSITIVO"), iRichieste.Current.Item("APPLICAZIONE"))
                                Continue While
                            End If

                            '2- presa del più recente per utente e dispositivo && stato in attesa di approvazione o in attesa di verifica
                            DBDataTran = DBSys.BeginTransaction

                            Dim RichiestaCorrente As New FunzioniWS.MobileRequest(iRichieste)

                            Dim DispositivoCorrente = FunzioniWS.RecuperaDispositivo(DBAuth, DBAuthTran, RichiestaCorrente.deviceId)
                            If DispositivoCorrente.id.IsEmpty Then Throw WSDescException.GenericError("er_RecuperaDispositivo {0}", RichiestaCorrente.deviceId)

                            Dim UtenteCorrente = FunzioniWS.RecuperaUtente(DBAuth, DBAuthTran, RichiestaCorrente.emailUtente)
                            If UtenteCorrente.email.IsEmpty Then Throw WSDescException.GenericError("er_RecuperaUtente {0}", RichiestaCorrente.deviceId)

                            ' The arguments shift the same way as in the portal loop: DBAuthUp,
                            ' DBSys and DBData fill the DBSys, DBData and DBDataRead parameters.
                            CreaRichiestaDashBoard(DBAuthUp, DBSys, DBDataTran, DBData, DBAuth, DBAuthTran, RichiestaCorrente, DispositivoCorrente, UtenteCorrente, Lingua)
                            Validato = True
                            DBDataTran.Commit()
                            '5- chiusura transazione
                        End While
                    Catch ex As Exception
                        Log(ex)
                        Try
                            ' Swallows a rollback failure, such as when DBDataTran is still
                            ' Nothing, then rethrows so the verification transaction is rolled
                            ' back.
                            DBDataTran.Rollback()
                        Catch exx As Exception
                        End Try
                        Throw
                    End Try
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Unlike the portal path there is no VAT-number search: once the application resolves, a
    ''' dashboard ticket is always created and the acknowledgement mail sent.
    ''' </summary>
    Private Sub CreaRichiestaDashBoard(ByVal DBSys As System.Data.Odbc.OdbcConnection, ByVal DBData As System.Data.Odbc.OdbcConnection, ByVal DBDataTran As System.Data.Odbc.OdbcTransaction, ByVal DBDataRead As System.Data.Odbc.OdbcConnection, ByVal DBAuth As System.Data.Odbc.OdbcConnection, ByVal DBAuthTran As System.Data.Odbc.OdbcTransaction, ByVal Richiesta As FunzioniWS.MobileRequest, ByVal Dispositivo As FunzioniWS.MobileDevice, ByVal Utente As FunzioniWS.MobileUser, ByVal lingua As String)
        Dim App As PWApplication = Nothing
        Dim resApp = FunzioniWS.RecuperaApplicazione(DBSys, Nothing, Richiesta.Applicazione, App)
        Select Case resApp
            Case stResult.KO
                Throw (WSDescException.GenericError("er_RecuperaApplicazione_{0}", Richiesta.Applicazione))
            Case stResult.NoData
                Throw New WSDescException(HttpStatusCode.NotFound, Global.WebService.Resources.Generic.EX_ApplicationNotFound, Global.WebService.Resources.Generic.EX_ApplicationNotFound, LogLevel.Warning, Richiesta.Applicazione)
            Case Else
                ' Procedi con la compilazione
        End Select

        Dim ConfigPw = Utility.GetParameters("GestionePegasoWeb", "", True)
        FunzioniWS.CreaTicketAccessoDashboard(DBSys, DBDataRead, DBData, DBDataTran, DBAuth, DBAuthTran, Richiesta, Dispositivo, Utente, App, ConfigPw)
        FunzioniWS.InviaMailPresaInCaricoRichiestaAccesso(Richiesta, Dispositivo, App, lingua)
    End Sub

#End Region

#Region "Approvazione"


    ''' <summary>
    ''' Metodo per la rischiesta di approvazione di un manager per una certa richiesta di accesso
    ''' </summary>
    ''' <param name="approvalData">dati di richiesta (richiede specificata l'e-mail del responsabile)</param>
    Public Function requireApproval(approvalData As FunzioniWS.ApprovalData) As GetResult(Of Boolean) Implements IAccess.requireApproval
        ' Created unopened so the Finally block can safely check its State on every exit path.
        Dim DBAuth As New System.Data.Odbc.OdbcConnection()
        Dim DBAuthTran As System.Data.Odbc.OdbcTransaction = Nothing
        Try

            ' Controllo sull'applicazione chiamante
            Dim Authorization = If(TelnoVanWS.GetDataFromHeaders(ctx, "Authorization"), "")
            ' Nella richiesta deve avere un header 'Authorization" coerente con l'applicazione in uso
            If (CheckAuthentication(AuthSchema.XAuth, Authorization) OrElse CheckAuthentication(AuthSchema.AuthorizationWeb, Authorization)) = False Then
                Throw New WSDescException(HttpStatusCode.Unauthorized, "Autorizzazione applicazione non valida", Global.WebService.Resources.Generic.EX_RequestUnauthorized, LogLevel.Warning, String.Empty)
            End If

            ' Header values overwrite whatever the body carried for user email, device and
            ' application, and dateTime is stamped with the current time.
            approvalData.dateTime = Date.Now
            approvalData.userEmail = If(TelnoVanWS.GetDataFromHeaders(ctx, "pw-email"), "")
            approvalData.deviceId = If(TelnoVanWS.GetDataFromHeaders(ctx, "pw-device"), "")
            approvalData.application = If(TelnoVanWS.GetDataFromHeaders(ctx, "pw-application"), "")
            ' An empty code or the alias "pegaso" is normalised to "PEGASOAPP", matching how
            ' resendVerification identifies requests.
            If (approvalData.application.IsEmpty OrElse approvalData.application = "pegaso") Then
                approvalData.application = "PEGASOAPP"
            End If
            Dim DeviceV2 = If(TelnoVanWS.GetDataFromHeaders(ctx, "pw-device-v2"), "")
            ' A non-empty pw-device-v2 header replaces the pw-device value.
            If DeviceV2.IsNotEmpty Then approvalData.deviceId = DeviceV2

            'verifico la presenza dell'email del manager
            If (String.IsNullOrEmpty(approvalData.email) OrElse Not Utility.IsEMail(approvalData.email)) Then Throw WSDescException.NoLog(HttpStatusCode.BadRequest, Global.WebService.Resources.Generic.EX_ManagerEmailNotSet)

            If String.IsNullOrEmpty(approvalData.userEmail) Then Throw WSDescException.MissingValue("User email")
            If String.IsNullOrEmpty(approvalData.deviceId) Then Throw WSDescException.MissingValue("Device ID")
            If String.IsNullOrEmpty(approvalData.application) Then Throw WSDescException.MissingValue("Application")

            ' apertura connessione
            DBAuth.ConnectionString = PWLogin.DBString
            DBAuth.Open()
            ' recupero della richiesta per creare il testo della mail
            Dim Richiesta = FunzioniWS.RecuperaRichiestaAccesso(DBAuth, approvalData.userEmail, approvalData.deviceId, approvalData.application)
            If Richiesta Is Nothing Then Throw New WSDescException(HttpStatusCode.NotFound, "er_RecuperaRichiestaAccesso Email: '{0}' Device: '{1}' App: '{2}'", Global.WebService.Resources.Generic.EX_AccessRequestNotFound, LogLevel.Warning, approvalData.userEmail, approvalData.deviceId, approvalData.application)

            ' recupero della configurazione della mail configurata come manager
            Dim Config = FunzioniWS.RecuperaConfigurazione(DBAuth, approvalData.email)
            ' verifica della presenza del manager
            If Config Is Nothing Then Throw WSDescException.GenericError("er_RecuperaConfigurazione Mail: '{0}'", approvalData.email)

            ' gestione del caso manager corrente vuoto
            If String.IsNullOrEmpty(Config.manager) Then
                'ritorno di eccezione dopo aver aggiornato i dati in tabella
                DBAuthTran = DBAuth.BeginTransaction
                If FunzioniWS.AggiornaTentativiDevice(DBAuth, DBAuthTran, approvalData.deviceId) = False Then Throw WSDescException.GenericError("er_AggiornaTentativiDevice Device: '{0}'", approvalData.deviceId)
                DBAuthTran.Commit()
                DBAuthTran = Nothing
                Throw WSDescException.NoLog(HttpStatusCode.NotFound, Global.WebService.Resources.Generic.EX_ManagerNotFound)
            End If

            ' The manager data update, and the demo auto-approval when it applies, are committed
            ' together.
            DBAuthTran = DBAuth.BeginTransaction
            ' aggiornamento dei dati nella tabella
            If FunzioniWS.AggiornaDatiManagerRichiestaAccesso(DBAuth, DBAuthTran, approvalData, False) = False Then Throw WSDescException.GenericError("er_AggiornaDatiManagerRichiestaAccesso Device:'{0}' Email: '{1}' App: '{2}'", approvalData.deviceId, approvalData.userEmail, approvalData.application)
            'APPROVA UTENTE DEMO
            If (approvalData.email.Equals("demo@vendor.example")) Then
                If FunzioniWS.CambiaStatoApprovazioneAccesso(DBAuth, DBAuthTran, approvalData.userEmail, approvalData.deviceId, approvalData.application, StatoApprovazioneDoc.Approvata) = False Then Throw WSDescException.GenericError("er_CambiaStatoApprovazioneAccesso Device:'{0}' Email: '{1}' App: '{2}'", approvalData.deviceId, approvalData.userEmail, approvalData.application)
            End If
            DBAuthTran.Commit()
            DBAuthTran = Nothing
            ' The connection is closed before the language lookup and mail sending, which do not
            ' use it.
            DBAuth.Close()

            ' The language is the current UI culture's two-letter code if it is a configured
            ' PWNET/LINGUE key, otherwise EN; with no keys configured, EN and IT are allowed.
            ' Example: it-IT gives IT and de-DE gives EN, so the initial "IT" is always
            ' overwritten.
            Dim Lingua As String = "IT"
            Dim SelectedCulture As CultureInfo = Threading.Thread.CurrentThread.CurrentUICulture
            Dim paramLingue = Utility.GetParameters("PWNET", "LINGUE", False)
            Dim l As List(Of String) = Nothing
            If paramLingue Is Nothing OrElse paramLingue.Count <= 0 Then
                l = New List(Of String)({"EN", "IT"})
            Else
                l = paramLingue.Keys.ToList
            End If
            If Not l.Contains(SelectedCulture.TwoLetterISOLanguageName.ToUpper) Then
                Lingua = "EN"
            Else
                Lingua = SelectedCulture.TwoLetterISOLanguageName.ToUpper
            End If

            '2- creare la mail
            If (Not approvalData.email.Equals("demo@vendor.example")) Then
                ' The mail uses the three items of the stored request and the dateTime stamped on
                ' entry.
                FunzioniWS.InviaApprovazioneEmail(approvalData, Richiesta.Item1, Richiesta.Item2, Richiesta.Item3, approvalData.dateTime, approvalData.email, Lingua)
            End If
            ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK
            Return New GetResult(Of Boolean)(True, "")

        Catch ex As Exception
            Log(ex)
            ' Rollback happens only while a transaction is open, i.e. when the manager update or
            ' the demo approval failed.
            If DBAuthTran IsNot Nothing Then DBAuthTran.Rollback()
            ctx.OutgoingResponse.StatusCode = ex.StatusCode

            Return New GetResult(Of Boolean)(False, ex.Description)
        Finally
            ' ConnectionState.Closed is 0; any other state counts as True and the connection is
            ' closed.
            If DBAuth.State Then DBAuth.Close()
        End Try
    End Function

#End Region

End Class
