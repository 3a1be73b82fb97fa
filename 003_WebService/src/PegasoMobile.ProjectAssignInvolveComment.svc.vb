' Implements the project endpoints of the mobile web service: reading one project, listing its
' activities, assigning it, involving a user and adding a comment. Every method follows the same
' path: intercept the request, validate the token against the "pw-user" header, copy the identity
' into the shared Login, rebuild Utility, then open a second connection for company data. Users
' and groups are read through the token connection, while tickets are read through the company
' connection. The write methods run inside one transaction, re-read the project before committing,
' and roll back on any exception. Failures return a GetResult carrying the exception message, and
' an HTTP status chosen in the catch block.
Imports TelnoVanWS.PegasoMobile
Imports TelnoVanWS.HumanResources
Imports TelnoVanWS
Imports TelnoVanWS.ComplaintPortal
Imports TelnoVanWS.ActivityReport
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.Net.Http
Imports System.Linq
Imports System.Net
Imports TelnoVan.FunzioniDatabase
Imports TelnoVan
Imports PWKernel

Partial Public Class PegasoMobile
    Implements ICommercialComplaintsAPI, IActivityReport, IHumanResourcesAPI, IPegasoMobile

#Region "Interfaccia-IPegasoMobile"

#Region "Projects"

    ''' <summary>
    ''' Returns one project by key. It reads through the company connection with no transaction,
    ''' which is why Nothing is passed as the transaction to recuperaProject.
    ''' </summary>
    Public Function getProject(ByVal Key As Integer) As GetResult(Of TelnoVanWS.PegasoMobile.Progetto) Implements IPegasoMobile.getProject
        ' Each failure path sets oStatusCode before throwing. Staying at OK means the exception
        ' came from a called routine, so the catch block then takes ex.StatusCode instead.
        Dim oStatusCode As HttpStatusCode = HttpStatusCode.OK
        Dim DB As New Odbc.OdbcConnection

        Dim DBToken As Odbc.OdbcConnection = New Odbc.OdbcConnection

        Try
            ' The interception runs before any validation, so it sees every request, including
            ' ones rejected just below.
            FunzioniWS.InterceptRequest(ctx)

            ' Here the key is checked before any connection opens, so a zero or negative key fails
            ' without touching the database.
            If Key <= 0 Then
                oStatusCode = HttpStatusCode.BadRequest
                Throw New Exception("Project id not provided")
            End If

            DBToken.ConnectionString = Login.DBString
            DBToken.Open()

            ' The token is validated against the login database connection. A Nothing result is
            ' not rejected here: the code below then trusts the header user alone.
            Dim Token As PWKernel.FunzioniWS.MobileAccess = FunzioniWS.ValidaRequest(DBToken, ctx, Login)

            Dim lUser As String = TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "pw-user")

            If lUser Is Nothing OrElse lUser.Trim = "" Then
                oStatusCode = HttpStatusCode.BadRequest
                Throw New Exception("User not provided")
            End If

            ' The token owner must match the header user, ignoring case. For example, a token for
            ' "User1" with header "user1" passes, while a token for "user2" gets 400.
            If Token IsNot Nothing AndAlso Not Token.Utente.Equals(lUser, StringComparison.InvariantCultureIgnoreCase) Then
                oStatusCode = HttpStatusCode.BadRequest
                Throw New Exception("Token not valid")
            End If

            ' Login is instance state shared by the later calls. With a token, company, group and
            ' user all come from the token. Without one, only Utente changes, so Azienda and
            ' Gruppo keep whatever Login already held.
            If Token IsNot Nothing Then
                Login.Azienda = Token.Azienda
                Login.Gruppo = Token.Gruppo
                Login.Utente = Token.Utente
            Else
                Login.Utente = lUser
            End If

            ' Utility is rebuilt after Login changes so that it works with the identity set just
            ' above.
            Utility = New TelnoVan.TelnoVan(Login)

            ' The company connection string is read only now, because it depends on the Azienda
            ' just copied into Login.
            DB.ConnectionString = Login.DBAziendaString
            DB.Open()

            Dim ff As FunzioniTicket = New FunzioniTicket(Login)
            Dim ffpw As FunzioniPegasoWeb = New FunzioniPegasoWeb(Login)

            ' The user and group dictionaries come from the login database, not the company one.
            ' They are used to turn user and group codes into the structures of the returned
            ' project.
            Dim hashUtenti As Dictionary(Of String, FunzioniPegasoWeb.StrutturaUtente) = ffpw.RecuperaHashUtenti(DBToken)

            If hashUtenti Is Nothing Then
                oStatusCode = HttpStatusCode.InternalServerError
                Throw New Exception("Error on users retrieval")
            End If

            Dim hashGruppi As Dictionary(Of String, FunzioniPegasoWeb.StrutturaGruppo) = ffpw.RecuperaHashGruppi(DBToken)

            If hashGruppi Is Nothing Then
                oStatusCode = HttpStatusCode.InternalServerError
                Throw New Exception("Error on groups retrieval")
            End If

            ' A Nothing project is reported as a 500, not a 404, and the message refers to status
            ' retrieval.
            Dim lProgetto As Progetto = recuperaProject(DB, Nothing, Key, hashUtenti, hashGruppi)

            If lProgetto Is Nothing Then
                oStatusCode = HttpStatusCode.InternalServerError
                Throw New Exception("Error on updated status retrieval")
            End If

            ' The connections are closed explicitly on success. The Finally block checks State, so
            ' it does not close them a second time.
            DB.Close()
            DBToken.Close()

            ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK

            Return New GetResult(Of Progetto)(lProgetto, "")

        Catch ex As Exception
            Log(ex)
            ' When oStatusCode is still OK, the failure did not come from the checks in this
            ' method, and the status carried by ex.StatusCode is used instead.
            ctx.OutgoingResponse.StatusCode = If(oStatusCode = HttpStatusCode.OK, ex.StatusCode, oStatusCode)
            Return New GetResult(Of TelnoVanWS.PegasoMobile.Progetto)(Nothing, ex.Message)
        Finally
            ' The cleanup runs on both success and failure, so connections opened before an
            ' exception are not left open.
            If Not DB.State = ConnectionState.Closed Then DB.Close()
            If Not DBToken.State = ConnectionState.Closed Then DBToken.Close()
        End Try
    End Function

    ''' <summary>
    ''' Lists the activities of a project. The optional "pw-max-elements" header limits the result,
    ''' and "pw-total-elements" reports the full count when the list was cut.
    ''' </summary>
    Public Function getProjectActivities(ByVal Project As Integer) As GetResult(Of List(Of Attivita)) Implements IPegasoMobile.getProjectActivities
        Dim oStatusCode As HttpStatusCode = HttpStatusCode.OK
        Dim DB As New Odbc.OdbcConnection

        Dim DBToken As Odbc.OdbcConnection = New Odbc.OdbcConnection

        Try
            FunzioniWS.InterceptRequest(ctx)

            If Project <= 0 Then
                oStatusCode = HttpStatusCode.BadRequest
                Throw New Exception("Project id not provided")
            End If

            DBToken.ConnectionString = Login.DBString
            DBToken.Open()

            Dim Token As PWKernel.FunzioniWS.MobileAccess = FunzioniWS.ValidaRequest(DBToken, ctx, Login)

            Dim lUser As String = TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "pw-user")

            If lUser Is Nothing OrElse lUser.Trim = "" Then
                oStatusCode = HttpStatusCode.BadRequest
                Throw New Exception("User not provided")
            End If

            If Token IsNot Nothing AndAlso Not Token.Utente.Equals(lUser, StringComparison.InvariantCultureIgnoreCase) Then
                oStatusCode = HttpStatusCode.BadRequest
                Throw New Exception("Token not valid")
            End If

            ' A value of 0 means no limit was requested, and the response header below is then
            ' never added.
            Dim maxElements As Integer = 0
            Dim pwMaxElements As String = TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "pw-max-elements")

            ' Missing, empty or non-numeric headers leave maxElements at 0. Math.Max clamps
            ' negative numbers, so "-5" gives 0, while "20" gives 20.
            If pwMaxElements IsNot Nothing AndAlso pwMaxElements <> "" AndAlso Integer.TryParse(pwMaxElements, Nothing) Then
                maxElements = Math.Max(maxElements, Integer.Parse(pwMaxElements))
            End If

            If Token IsNot Nothing Then
                Login.Azienda = Token.Azienda
                Login.Gruppo = Token.Gruppo
                Login.Utente = Token.Utente
            Else
                Login.Utente = lUser
            End If

            Utility = New TelnoVan.TelnoVan(Login)

            DB.ConnectionString = Login.DBAziendaString
            DB.Open()

            Dim ff As FunzioniTicket = New FunzioniTicket(Login)
            Dim ffpw As FunzioniPegasoWeb = New FunzioniPegasoWeb(Login)

            Dim hashUtenti As Dictionary(Of String, FunzioniPegasoWeb.StrutturaUtente) = ffpw.RecuperaHashUtenti(DBToken)

            If hashUtenti Is Nothing Then
                oStatusCode = HttpStatusCode.InternalServerError
                Throw New Exception("Error on users retrieval")
            End If

            Dim hashGruppi As Dictionary(Of String, FunzioniPegasoWeb.StrutturaGruppo) = ffpw.RecuperaHashGruppi(DBToken)

            If hashGruppi Is Nothing Then
                oStatusCode = HttpStatusCode.InternalServerError
                Throw New Exception("Error on groups retrieval")
            End If

            Dim lUtentePerStati As String = Utility.ValidateString(If(lUser, "").Trim())

            Dim totalCount As Integer = 0

            ' totalCount is passed by reference and filled with the full number of activities,
            ' which can exceed the number returned when maxElements is set.
            Dim oListaAttivita As List(Of FunzioniTicket.AttivitaTicket) = recuperaAttivitaProject(DB, Nothing, Project, maxElements, totalCount)

            If oListaAttivita Is Nothing Then
                oStatusCode = HttpStatusCode.InternalServerError
                Throw New Exception("Error on activities retrieval")
            End If

            ' The ticket activities are converted to the mobile Attivita type, using the user and
            ' group dictionaries to resolve codes.
            Dim lListaAttivita As List(Of Attivita) = Attivita.CreaListaAttivita(oListaAttivita, hashUtenti, hashGruppi)

            DB.Close()
            DBToken.Close()

            Dim lHeaders As New Dictionary(Of String, String)

            ' The total header is sent only when the list was cut. For example, with maxElements
            ' 20 and 57 activities, "pw-total-elements: 57" is added. With 15 activities, or with
            ' no limit, nothing is added.
            If maxElements > 0 AndAlso totalCount > maxElements Then
                lHeaders.Add("pw-total-elements", totalCount.ToString)
            End If

            ' The extra headers are passed to the response interception before the status is set,
            ' so the client can read the total alongside the list.
            TelnoVanWS.TelnoVanWS.InterceptResponse(ctx, lHeaders)

            ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK

            Return New GetResult(Of List(Of Attivita))(lListaAttivita, "")

        Catch ex As Exception
            Log(ex)
            ctx.OutgoingResponse.StatusCode = If(oStatusCode = HttpStatusCode.OK, ex.StatusCode, oStatusCode)
            Return New GetResult(Of List(Of Attivita))(Nothing, ex.Message)
        Finally
            If Not DB.State = ConnectionState.Closed Then DB.Close()
            If Not DBToken.State = ConnectionState.Closed Then DBToken.Close()
        End Try
    End Function

    ''' <summary>
    ''' Assigns a project to a user. It sets the assignment and a new status in one transaction,
    ''' keeps the existing involved users, and returns the re-read project.
    ''' </summary>
    Public Function assignProject(assign As OperazioneAssegna) As GetResult(Of Progetto) Implements IPegasoMobile.assignProject
        Dim oStatusCode As HttpStatusCode = HttpStatusCode.OK
        Dim DBToken As New Odbc.OdbcConnection
        Dim DB As New Odbc.OdbcConnection
        Dim tr As Odbc.OdbcTransaction = Nothing

        Try
            FunzioniWS.InterceptRequest(ctx)

            DBToken.ConnectionString = Login.DBString
            DBToken.Open()

            Dim Token As PWKernel.FunzioniWS.MobileAccess = FunzioniWS.ValidaRequest(DBToken, ctx, Login)

            Dim lUser As String = TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "pw-user")

            If lUser Is Nothing OrElse lUser.Trim = "" Then
                oStatusCode = HttpStatusCode.BadRequest
                Throw New Exception("User not provided")
            End If

            If Token IsNot Nothing AndAlso Not Token.Utente.Equals(lUser, StringComparison.InvariantCultureIgnoreCase) Then
                oStatusCode = HttpStatusCode.BadRequest
                Throw New Exception("Token not valid")
            End If

            If Token IsNot Nothing Then
                Login.Azienda = Token.Azienda
                Login.Gruppo = Token.Gruppo
                Login.Utente = Token.Utente
            Else
                Login.Utente = lUser
            End If

            Utility = New TelnoVan.TelnoVan(Login)

            DB.ConnectionString = Login.DBAziendaString
            DB.Open()
            ' Every read and write below goes through this transaction, including the final
            ' re-read. The returned project therefore shows the change before it is committed.
            tr = DB.BeginTransaction

            Dim ff As FunzioniTicket = New FunzioniTicket(Login)
            Dim ffpw As FunzioniPegasoWeb = New FunzioniPegasoWeb(Login)

            ' Permission checking is active only when the GESTISCITICKET function is "True".
            ' Boolean.Parse throws on any other text than True/False, and that failure reaches the
            ' catch block with oStatusCode still OK.
            Dim hColonneGestioneTicket As Dictionary(Of String, String) = Utility.GetFunctions("GestioneTicket", "", True, False)
            Dim parametriGestioneTicket As Dictionary(Of String, String) = Utility.GetParameters("GestioneTicket", "", True)
            Dim controllaAbilitazione As Boolean = False
            ' When the key is absent, controllaAbilitazione stays False and is passed that way to
            ' the permission check.
            If (hColonneGestioneTicket.ContainsKey("GESTISCITICKET")) Then
                If Boolean.Parse(hColonneGestioneTicket("GESTISCITICKET")) Then controllaAbilitazione = True
            End If
            Dim hashUtenti As Dictionary(Of String, FunzioniPegasoWeb.StrutturaUtente) = ffpw.RecuperaHashUtenti(DBToken)

            If hashUtenti Is Nothing Then
                oStatusCode = HttpStatusCode.InternalServerError
                Throw New Exception("Error on users retrieval")
            End If

            Dim hashGruppi As Dictionary(Of String, FunzioniPegasoWeb.StrutturaGruppo) = ffpw.RecuperaHashGruppi(DBToken)

            If hashGruppi Is Nothing Then
                oStatusCode = HttpStatusCode.InternalServerError
                Throw New Exception("Error on groups retrieval")
            End If

            ' Unlike the read methods, the key is checked only after both connections are open and
            ' the dictionaries are loaded.
            If assign.key <= 0 Then
                oStatusCode = HttpStatusCode.BadRequest
                Throw New Exception("Project id not valid")
            End If

            ' The assignee is trimmed and must be a key of the user dictionary. Empty, blank or
            ' unknown codes get 400.
            If If(assign.assignedUser, "").Trim = "" OrElse Not hashUtenti.ContainsKey(If(assign.assignedUser, "").Trim) Then
                oStatusCode = HttpStatusCode.BadRequest
                Throw New Exception("Assigned user not valid or not set")
            End If

            ' A ticket whose Chiave is not positive is treated as not found, so RecuperaTicket is
            ' expected to return an empty ticket rather than Nothing.
            Dim lTicket As FunzioniTicket.Ticket = ff.RecuperaTicket(DB, tr, assign.key)

            If Not lTicket.Chiave > 0 Then
                oStatusCode = HttpStatusCode.NotFound
                Throw New Exception("Project not found")
            End If

            ' The permission check comes before the closed-state check. A denied user therefore
            ' gets "Operation denied" even on a closed project, and both cases answer 401.
            If Not controllaAbilitazioneTicket(OperazioniMobile.ASSEGNA, parametriGestioneTicket, controllaAbilitazione, lTicket, lUser, hashUtenti) Then
                oStatusCode = HttpStatusCode.Unauthorized
                Throw New Exception("Operation denied")
            End If

            ' Closed projects cannot be assigned. Only the base status is compared, so any custom
            ' status mapped to CHIUSO blocks the operation.
            If lTicket.StatoTicket.StatoBase = FunzioniTicket.StatoBaseTicket.CHIUSO Then
                oStatusCode = HttpStatusCode.Unauthorized
                Throw New Exception("Operation denied - Project is closed")
            End If

            ' The status profile depends on the ticket's Argomento and Tipo, so different project
            ' kinds can map assignment to different status codes.
            Dim lProfiloTicket As FunzioniTicket.ConfDefStati = ff.StatiDefTicket(lTicket.Argomento, lTicket.Tipo)

            Dim lStatoPrj As FunzioniTicket.StatoPrj = lProfiloTicket.Assegnato

            ' Self-assignment jumps straight to the in-progress status. The comparison is trimmed
            ' but case-sensitive, so "user1" assigning to "user1" gets InCorso, while "User1"
            ' assigning to "user1" gets Assegnato.
            If If(assign.assignedUser, "").Trim = If(lUser, "").Trim Then lStatoPrj = lProfiloTicket.InCorso

            ' An empty status code means the profile defines no status for this step. The
            ' operation then stops with 500 instead of writing a blank status.
            If If(lStatoPrj.Codice, "").Trim = "" Then
                oStatusCode = HttpStatusCode.InternalServerError
                Throw New Exception("Error on new status")
            End If

            ' The current involved users are passed back as split from the comma list, so
            ' assigning does not drop them. An empty list yields a single empty string from Split.
            If Not ff.AssegnaECoinvolgiSuTicket(DB, tr, CStr(lTicket.Chiave), assign.assignedUser, "", lTicket.UtentiCoinvolti.Split(","c),
                                                lStatoPrj, False, New String() {}, "", Nothing, Nothing) Then
                oStatusCode = HttpStatusCode.InternalServerError
                Throw New Exception("Error on project assign operation")
            End If

            ' The project is re-read inside the same transaction, so it includes the new
            ' assignment and status. A failure here still rolls everything back.
            Dim lProgetto As Progetto = recuperaProject(DB, tr, lTicket.Chiave, hashUtenti, hashGruppi)

            If lProgetto Is Nothing Then
                oStatusCode = HttpStatusCode.InternalServerError
                Throw New Exception("Error on updated status retrieval")
            End If

            ' The commit happens only after every step, including the re-read, has succeeded.
            tr.Commit()

            DB.Close()
            DBToken.Close()

            ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK

            Return New GetResult(Of Progetto)(lProgetto, "")

        Catch ex As Exception
            Log(ex)
            ctx.OutgoingResponse.StatusCode = If(oStatusCode = HttpStatusCode.OK, ex.StatusCode, oStatusCode)
            ' The rollback runs only if the transaction was started. Errors before
            ' BeginTransaction leave tr as Nothing.
            If tr IsNot Nothing Then tr.Rollback()
            Return New GetResult(Of Progetto)(Nothing, ex.Message)
        Finally
            If Not DB.State = ConnectionState.Closed Then DB.Close()
            If Not DBToken.State = ConnectionState.Closed Then DBToken.Close()
        End Try
    End Function

    ''' <summary>
    ''' Adds a user to the involved users of a project. It uses the same identity, permission and
    ''' closed-state checks as assignProject, and the same transaction handling.
    ''' </summary>
    Public Function involveUser(involve As OperazioneCoinvolgi) As GetResult(Of Progetto) Implements IPegasoMobile.involveUser
        Dim oStatusCode As HttpStatusCode = HttpStatusCode.OK
        Dim DBToken As New Odbc.OdbcConnection
        Dim DB As New Odbc.OdbcConnection
        Dim tr As Odbc.OdbcTransaction = Nothing

        Try
            FunzioniWS.InterceptRequest(ctx)

            DBToken.ConnectionString = Login.DBString
            DBToken.Open()

            Dim Token As PWKernel.FunzioniWS.MobileAccess = FunzioniWS.ValidaRequest(DBToken, ctx, Login)

            Dim lUser As String = TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "pw-user")

            If lUser Is Nothing OrElse lUser.Trim = "" Then
                oStatusCode = HttpStatusCode.BadRequest
                Throw New Exception("User not provided")
            End If

            If Token IsNot Nothing AndAlso Not Token.Utente.Equals(lUser, StringComparison.InvariantCultureIgnoreCase) Then
                oStatusCode = HttpStatusCode.BadRequest
                Throw New Exception("Token not valid")
            End If

            If Token IsNot Nothing Then
                Login.Azienda = Token.Azienda
                Login.Gruppo = Token.Gruppo
                Login.Utente = Token.Utente
            Else
                Login.Utente = lUser
            End If

            Utility = New TelnoVan.TelnoVan(Login)

            DB.ConnectionString = Login.DBAziendaString
            DB.Open()
            tr = DB.BeginTransaction

            Dim ff As FunzioniTicket = New FunzioniTicket(Login)
            Dim ffpw As FunzioniPegasoWeb = New FunzioniPegasoWeb(Login)

            Dim hColonneGestioneTicket As Dictionary(Of String, String) = Utility.GetFunctions("GestioneTicket", "", True, False)
            Dim parametriGestioneTicket As Dictionary(Of String, String) = Utility.GetParameters("GestioneTicket", "", True)
            Dim controllaAbilitazione As Boolean = False
            If (hColonneGestioneTicket.ContainsKey("GESTISCITICKET")) Then
                If Boolean.Parse(hColonneGestioneTicket("GESTISCITICKET")) Then controllaAbilitazione = True
            End If

            Dim hashUtenti As Dictionary(Of String, FunzioniPegasoWeb.StrutturaUtente) = ffpw.RecuperaHashUtenti(DBToken)

            If hashUtenti Is Nothing Then
                oStatusCode = HttpStatusCode.InternalServerError
                Throw New Exception("Error on users retrieval")
            End If

            Dim hashGruppi As Dictionary(Of String, FunzioniPegasoWeb.StrutturaGruppo) = ffpw.RecuperaHashGruppi(DBToken)

            If hashGruppi Is Nothing Then
                oStatusCode = HttpStatusCode.InternalServerError
                Throw New Exception("Error on groups retrieval")
            End If

            ' The key is validated here, after the connections and dictionaries have been set up.
            If involve.key <= 0 Then
                oStatusCode = HttpStatusCode.BadRequest
                Throw New Exception("Project id not valid")
            End If

            ' The involved user must be non-blank and present in the user dictionary once trimmed.
            ' Otherwise the request gets 400.
            If If(involve.involvedUser, "").Trim = "" OrElse Not hashUtenti.ContainsKey(If(involve.involvedUser, "").Trim) Then
                oStatusCode = HttpStatusCode.BadRequest
                Throw New Exception("Involved user not valid or not set")
            End If

            Dim lTicket As FunzioniTicket.Ticket = ff.RecuperaTicket(DB, tr, involve.key)

            If Not lTicket.Chiave > 0 Then
                oStatusCode = HttpStatusCode.NotFound
                Throw New Exception("Project not found")
            End If

            If Not controllaAbilitazioneTicket(OperazioniMobile.COINVOLGI, parametriGestioneTicket, controllaAbilitazione, lTicket, lUser, hashUtenti) Then
                oStatusCode = HttpStatusCode.Unauthorized
                Throw New Exception("Operation denied")
            End If

            If lTicket.StatoTicket.StatoBase = FunzioniTicket.StatoBaseTicket.CHIUSO Then
                oStatusCode = HttpStatusCode.Unauthorized
                Throw New Exception("Operation denied - Project is closed")
            End If

            ' The stored involved users are a comma-separated string, turned into a list here. The
            ' Contains test is case-sensitive and does not trim.
            Dim lUtentiCoinvolti As List(Of String) = New List(Of String)(lTicket.UtentiCoinvolti.Split(","c))

            If Not lUtentiCoinvolti.Contains(involve.involvedUser) Then lUtentiCoinvolti.Add(involve.involvedUser)

            ' Only the new user is passed as the user to add, with an empty array as the second
            ' list and the ticket parameters forwarded. A False result becomes a 500.
            If Not ff.CambiaCoinvoltiSuTicket(DB, tr, lTicket.Chiave, New String() {involve.involvedUser}, New String() {}, False, New String() {}, parametriGestioneTicket, Nothing) Then
                oStatusCode = HttpStatusCode.InternalServerError
                Throw New Exception("Error on project assign operation")
            End If

            Dim lProgetto As Progetto = recuperaProject(DB, tr, lTicket.Chiave, hashUtenti, hashGruppi)

            If lProgetto Is Nothing Then
                oStatusCode = HttpStatusCode.InternalServerError
                Throw New Exception("Error on updated status retrieval")
            End If

            ' The commit follows the successful re-read, so the client never receives a project
            ' whose change was rolled back.
            tr.Commit()

            DB.Close()
            DBToken.Close()

            ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK

            Return New GetResult(Of Progetto)(lProgetto, "")

        Catch ex As Exception
            Log(ex)
            ctx.OutgoingResponse.StatusCode = If(oStatusCode = HttpStatusCode.OK, ex.StatusCode, oStatusCode)
            If tr IsNot Nothing Then tr.Rollback()
            Return New GetResult(Of Progetto)(Nothing, ex.Message)
        Finally
            If Not DB.State = ConnectionState.Closed Then DB.Close()
            If Not DBToken.State = ConnectionState.Closed Then DBToken.Close()
        End Try
    End Function

    ''' <summary>
    ''' Adds a free-text comment to a project by recording it as a new activity. Assignee, group,
    ''' status, progress and priority are left unchanged, and the updated project is returned.
    ''' </summary>
    Public Function commentProject(comment As OperazioneCommenta) As GetResult(Of Progetto) Implements IPegasoMobile.commentProject
        Dim oStatusCode As HttpStatusCode = HttpStatusCode.OK
        Dim DBToken As New Odbc.OdbcConnection
        Dim DB As New Odbc.OdbcConnection
        Dim tr As Odbc.OdbcTransaction = Nothing

        Try
            FunzioniWS.InterceptRequest(ctx)

            DBToken.ConnectionString = Login.DBString
            DBToken.Open()

            Dim Token As PWKernel.FunzioniWS.MobileAccess = FunzioniWS.ValidaRequest(DBToken, ctx, Login)

            Dim lUser As String = TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "pw-user")

            If lUser Is Nothing OrElse lUser.Trim = "" Then
                oStatusCode = HttpStatusCode.BadRequest
                Throw New Exception("User not provided")
            End If

            If Token IsNot Nothing AndAlso Not Token.Utente.Equals(lUser, StringComparison.InvariantCultureIgnoreCase) Then
                oStatusCode = HttpStatusCode.BadRequest
                Throw New Exception("Token not valid")
            End If

            If Token IsNot Nothing Then
                Login.Azienda = Token.Azienda
                Login.Gruppo = Token.Gruppo
                Login.Utente = Token.Utente
            Else
                Login.Utente = lUser
            End If

            Utility = New TelnoVan.TelnoVan(Login)

            DB.ConnectionString = Login.DBAziendaString
            DB.Open()
            tr = DB.BeginTransaction

            Dim ff As FunzioniTicket = New FunzioniTicket(Login)
            Dim ffpw As FunzioniPegasoWeb = New FunzioniPegasoWeb(Login)

            Dim hColonneGestioneTicket As Dictionary(Of String, String) = Utility.GetFunctions("GestioneTicket", "", True, False)
            Dim parametriGestioneTicket As Dictionary(Of String, String) = Utility.GetParameters("GestioneTicket", "", True)
            Dim controllaAbilitazione As Boolean = False
            If (hColonneGestioneTicket.ContainsKey("GESTISCITICKET")) Then
                If Boolean.Parse(hColonneGestioneTicket("GESTISCITICKET")) Then controllaAbilitazione = True
            End If

            Dim hashUtenti As Dictionary(Of String, FunzioniPegasoWeb.StrutturaUtente) = ffpw.RecuperaHashUtenti(DBToken)

            If hashUtenti Is Nothing Then
                oStatusCode = HttpStatusCode.InternalServerError
                Throw New Exception("Error on users retrieval")
            End If

            Dim hashGruppi As Dictionary(Of String, FunzioniPegasoWeb.StrutturaGruppo) = ffpw.RecuperaHashGruppi(DBToken)

            If hashGruppi Is Nothing Then
                oStatusCode = HttpStatusCode.InternalServerError
                Throw New Exception("Error on groups retrieval")
            End If

            If comment.key <= 0 Then
                oStatusCode = HttpStatusCode.BadRequest
                Throw New Exception("Project id not valid")
            End If

            ' Empty or blank comments are refused with 400. The comment is then stored as sent,
            ' without trimming.
            If If(comment.comment, "").Trim = "" Then
                oStatusCode = HttpStatusCode.BadRequest
                Throw New Exception("Comment not set")
            End If

            Dim lTicket As FunzioniTicket.Ticket = ff.RecuperaTicket(DB, tr, comment.key)

            If Not lTicket.Chiave > 0 Then
                oStatusCode = HttpStatusCode.NotFound
                Throw New Exception("Project not found")
            End If

            If Not controllaAbilitazioneTicket(OperazioniMobile.COMMENTA, parametriGestioneTicket, controllaAbilitazione, lTicket, lUser, hashUtenti) Then
                oStatusCode = HttpStatusCode.Unauthorized
                Throw New Exception("Operation denied")
            End If

            If lTicket.StatoTicket.StatoBase = FunzioniTicket.StatoBaseTicket.CHIUSO Then
                oStatusCode = HttpStatusCode.Unauthorized
                Throw New Exception("Operation denied - Project is closed")
            End If

            ' The activity is written by Login.Utente with the current server time. It passes the
            ' ticket's current assignee, status and priority as both old and new values, so the
            ' activity records the text without changing the ticket.
            Dim gac As Integer = ff.InserisciAttivitaTicket(
                DB, tr, lTicket.Chiave, Login.Utente, Date.Now, comment.comment, 0,
                lTicket.UtenteAssegnato, lTicket.UtenteAssegnato, lTicket.GruppoAssegnato, lTicket.StatoTicket, lTicket.StatoTicket,
                lTicket.Avanzamento, 0, Nothing, FunzioniTicket.TipoRiferimentoAttivita.Nessuna, 0, 0, 0, lTicket.Priorita, lTicket.Priorita)

            ' InserisciAttivitaTicket returns the new activity key. A zero or negative value is
            ' taken as failure, and the transaction is rolled back.
            If gac <= 0 Then
                oStatusCode = HttpStatusCode.InternalServerError
                Throw New Exception("Error on activity creation")
            End If

            Dim lProgetto As Progetto = recuperaProject(DB, tr, lTicket.Chiave, hashUtenti, hashGruppi)

            If lProgetto Is Nothing Then
                oStatusCode = HttpStatusCode.InternalServerError
                Throw New Exception("Error on updated status retrieval")
            End If

            ' Committing after the re-read makes the comment and the returned project part of the
            ' same completed unit of work.
            tr.Commit()

            DB.Close()
            DBToken.Close()

            ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK

            Return New GetResult(Of Progetto)(lProgetto, "")

        Catch ex As Exception
            Log(ex)
            ctx.OutgoingResponse.StatusCode = If(oStatusCode = HttpStatusCode.OK, ex.StatusCode, oStatusCode)
            If tr IsNot Nothing Then tr.Rollback()
            Return New GetResult(Of Progetto)(Nothing, ex.Message)
        Finally
            If Not DB.State = ConnectionState.Closed Then DB.Close()
            If Not DBToken.State = ConnectionState.Closed Then DBToken.Close()
        End Try
    End Function

#End Region

#End Region

End Class
