' Serves the project endpoints of the mobile service: changing a project's status, approving or
' rejecting it, listing selectable users and statuses, and uploading an attachment to a project.
' The status, approval and upload endpoints share one sequence. Each intercepts the request, opens
' the base connection and validates the token against the pw-user header. It copies company, group
' and user into the class member Login and rebuilds Utility from it. It then opens company (and
' archive) connections with transactions, loads the project and checks permission through
' controllaAbilitazioneTicket before writing. Every endpoint returns a GetResult wrapper, sets the
' HTTP status on ctx and logs failures in its catch.
Option Explicit On
Imports TelnoVanWS
Imports System.ServiceModel.Web
Imports System.ServiceModel
Imports TelnoVan.TelnoVan
Imports System.Net
Imports Newtonsoft.Json
Imports TelnoVan.Extensions
Imports PWKernel
Imports System.Linq
Imports System.Data.Odbc
Imports System.IO
Imports System.Collections.Specialized

Partial Public Class PegasoMobile
  Implements ComplaintPortal.ICommercialComplaintsAPI
  Implements ActivityReport.IActivityReport
  Implements HumanResources.IHumanResourcesAPI
  Implements TelnoVanWS.PegasoMobile.IPegasoMobile

#Region "Variabili di classe"
#End Region

#Region "Project"
  ''' <summary>
  ''' Changes a project's status inside one company-database transaction. User and group maps are
  ''' read over the base connection, which has no transaction. It then validates the key and status
  ''' code and refuses projects whose current status is closed. A target with the closed base state
  ''' goes through ChiudiTicket, and any other target through CambiaStatoTicket. Finally it reloads
  ''' the project, so the response shows the new state before anything is committed.
  ''' </summary>
  Public Function changeProjectStatus(change As TelnoVanWS.PegasoMobile.OperazioneCambiaStato) As TelnoVanWS.GetResult(Of TelnoVanWS.PegasoMobile.Progetto) Implements TelnoVanWS.PegasoMobile.IPegasoMobile.changeProjectStatus
    Dim Result As TelnoVanWS.GetResult(Of TelnoVanWS.PegasoMobile.Progetto)
    ' Stays OK until a check picks a specific code; the catch falls back to ex.StatusCode only
    ' while this is still OK.
    Dim ErrorStatusCode As HttpStatusCode = HttpStatusCode.OK
    Dim Connection As New OdbcConnection
    Dim ConnectionAzienda As New OdbcConnection
    ' Stays Nothing until BeginTransaction runs, so the catch rolls back only once a transaction
    ' has actually been started.
    Dim TransactionAzienda As OdbcTransaction = Nothing

    Try
      FunzioniWS.InterceptRequest(ctx)
      ' apro la connection
      Connection.ConnectionString = Login.DBString
      Connection.Open()
      ' The returned access record may be Nothing; in that case the header user is accepted and
      ' Login keeps whatever company and group it already holds.
      Dim mobile As PWKernel.FunzioniWS.MobileAccess = FunzioniWS.ValidaRequest(Connection, ctx, Login)
      'estraggo l'intestazione con l'utente
      Dim username As String = TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "pw-user")
      If String.IsNullOrEmpty(username) OrElse username.Trim = "" Then
        ErrorStatusCode = HttpStatusCode.BadRequest
        Throw New Exception("User not provided")
      End If
      ' With a token, the pw-user header must name the token's user, compared case-insensitively,
      ' so "ABC" and "abc" match while any other name gives 400.
      If mobile IsNot Nothing AndAlso Not mobile.Utente.Equals(username, StringComparison.InvariantCultureIgnoreCase) Then
        ErrorStatusCode = HttpStatusCode.BadRequest
        Throw New Exception("Token not valid")
      ElseIf mobile IsNot Nothing Then
        Login.Azienda = mobile.Azienda
        Login.Gruppo = mobile.Gruppo
        Login.Utente = mobile.Utente
      Else
        Login.Utente = username
      End If
      'istanzio la utility di pwnet con il login
      Utility = New TelnoVan.TelnoVan(Login)

      'apro la connessione all'azienda e inizio la rispettiva transaction
      ConnectionAzienda.ConnectionString = Login.DBAziendaString
      ConnectionAzienda.Open()

      ' All writes below run in this transaction; nothing is committed until the updated project
      ' has been read back successfully.
      TransactionAzienda = ConnectionAzienda.BeginTransaction

      Dim FunzioniTicket As New FunzioniTicket(Login)
      Dim FunzioniPegasoWeb As New FunzioniPegasoWeb(Login)

      Dim HashFunctions As Dictionary(Of String, String) = Utility.GetFunctions("GestioneTicket")
      Dim HashParams As Dictionary(Of String, String) = Utility.GetParameters("GestioneTicket")

      Dim GestisciTickets As Boolean = False
      ' Boolean.Parse throws on anything other than True or False, which ends in the catch with
      ' the exception's own status code.
      If HashFunctions.ContainsKey("GESTISCITICKET") AndAlso Boolean.Parse(HashFunctions("GESTISCITICKET")) Then
        GestisciTickets = True
      End If

      Dim HashUtenti As Dictionary(Of String, FunzioniPegasoWeb.StrutturaUtente) = FunzioniPegasoWeb.RecuperaHashUtenti(Connection)
      If HashUtenti Is Nothing Then
        ErrorStatusCode = HttpStatusCode.InternalServerError
        Throw New Exception("Error on users retrieval")
      End If
      Dim HashGruppi As Dictionary(Of String, FunzioniPegasoWeb.StrutturaGruppo) = FunzioniPegasoWeb.RecuperaHashGruppi(Connection)
      If HashGruppi Is Nothing Then
        ErrorStatusCode = HttpStatusCode.InternalServerError
        Throw New Exception("Error on groups retrieval")
      End If

      ' The status code must be a key of StatiTicket after trimming, so a code sent with
      ' surrounding spaces still matches; a null or blank code gives 400.
      If change.key <= 0 Then
        ErrorStatusCode = HttpStatusCode.BadRequest
        Throw New Exception("Project id not valid")
      ElseIf change.statusCode Is Nothing OrElse change.statusCode.Trim = "" OrElse Not FunzioniTicket.StatiTicket.ContainsKey(change.statusCode.Trim) Then
        ErrorStatusCode = HttpStatusCode.BadRequest
        Throw New Exception("Status not valid or not set")
      End If

      Dim DettaglioTicket As FunzioniTicket.Ticket = FunzioniTicket.RecuperaTicket(ConnectionAzienda, TransactionAzienda, change.key)
      ' RecuperaTicket reports a missing project through a Chiave of zero or less rather than
      ' Nothing, and that case is answered with 404.
      If DettaglioTicket.Chiave <= 0 Then
        ErrorStatusCode = HttpStatusCode.NotFound
        Throw New Exception("Project not found")
      End If

      ' Permission is checked for the ModificaStato operation against the header username and the
      ' user map loaded above.
      If Not controllaAbilitazioneTicket(TelnoVanWS.SelnovanMobile.OperazioniMobile.ModificaStato, HashParams, GestisciTickets, DettaglioTicket, username, HashUtenti) Then
        ErrorStatusCode = HttpStatusCode.Unauthorized
        Throw New Exception("Operation denied")
      End If

      ' A project already in a closed base state cannot be changed here, whatever the requested
      ' target status is.
      If DettaglioTicket.StatoTicket.StatoBase = FunzioniTicket.StatoBaseTicket.Chiuso Then
        ErrorStatusCode = HttpStatusCode.Unauthorized
        Throw New Exception("Operation denied - Project is closed")
      End If

      Dim NuovoStato As FunzioniTicket.StatoPrj = FunzioniTicket.StatiTicket(change.statusCode.Trim)
      ' The key was valid, so an entry with an empty Codice counts as a server-side data problem
      ' and gives 500, not 400.
      If NuovoStato.Codice Is Nothing OrElse NuovoStato.Codice.Trim = "" Then
        ErrorStatusCode = HttpStatusCode.InternalServerError
        Throw New Exception($"New status not found {change.statusCode.Trim}")
      End If

      ' A null comment becomes an empty string, so the required-comment test only has to catch the
      ' empty case.
      Dim Commento As String = If(change.comment, "").Trim
      If NuovoStato.ObbligoCommento AndAlso (Commento Is Nothing OrElse Commento.Trim = "") Then
        ErrorStatusCode = HttpStatusCode.BadRequest
        Throw New Exception("Comment is required")
      End If


      ' Closing targets go through ChiudiTicket with outcome Completato; it returns an error code
      ' string that is empty or Nothing on success.
      If NuovoStato.StatoBase = FunzioniTicket.StatoBaseTicket.Chiuso Then
        Dim Errore As String = FunzioniTicket.ChiudiTicket(ConnectionAzienda, TransactionAzienda, DettaglioTicket.Chiave, NuovoStato, FunzioniTicket.Esito.Completato, Commento)
        If If(Errore, "").Trim <> "" Then
          Dim MsgError As String = ""
          ' Only the two known codes get a specific message; any other non-empty code reports
          ' "Generic Error", and all of them answer 500.
          Select Case Errore
            Case "er_presentifigliaperti"
              MsgError = "Project's tasks are still open"
            Case "er_presentiprioritariaperti"
              MsgError = "Prior projects are still open"
            Case Else
              MsgError = "Generic Error"
          End Select
          ErrorStatusCode = HttpStatusCode.InternalServerError
          Throw New Exception($"Error on project closing: {MsgError}")
        End If
      Else
        ' Passes the project's current progress value and progress type unchanged, so only status
        ' and comment change; a returned id of zero or less means failure.
        Dim IdCambiaStato As Integer = FunzioniTicket.CambiaStatoTicket(
          ConnectionAzienda, TransactionAzienda, DettaglioTicket.Chiave,
          NuovoStato, DettaglioTicket.Avanzamento, DettaglioTicket.TipoAvanzamento, Commento)
        If IdCambiaStato <= 0 Then
          ErrorStatusCode = HttpStatusCode.InternalServerError
          Throw New Exception($"Error on status change")
        End If
      End If

      ' Read back through the same transaction so the uncommitted change is visible; a Nothing
      ' result aborts, and the status change is rolled back.
      Dim UpdatedProject As TelnoVanWS.PegasoMobile.Progetto = recuperaProject(ConnectionAzienda, TransactionAzienda, DettaglioTicket.Chiave, HashUtenti, HashGruppi)
      If UpdatedProject Is Nothing Then
        ErrorStatusCode = HttpStatusCode.InternalServerError
        Throw New Exception($"Error on updated status retrieval")
      End If

      ' committo la operation
      TransactionAzienda.Commit()

      ' chiudo la connection
      ConnectionAzienda.Close()
      Connection.Close()

      ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK
      Result = New TelnoVanWS.GetResult(Of TelnoVanWS.PegasoMobile.Progetto)(UpdatedProject)
    Catch ex As Exception
      'log su errore
      Log(ex)
      ' The response code is set before rollback; Finally then closes both connections whatever
      ' the rollback does.
      ctx.OutgoingResponse.StatusCode = If(ErrorStatusCode = HttpStatusCode.OK, ex.StatusCode, ErrorStatusCode)
      'rollback delle operation
      If TransactionAzienda IsNot Nothing Then TransactionAzienda.Rollback()
      'ritorna l'errore
      Return New TelnoVanWS.GetResult(Of TelnoVanWS.PegasoMobile.Progetto)(Nothing, ex.Message)
    Finally
      ' chiudo la connection
      If ConnectionAzienda.State <> ConnectionState.Closed Then ConnectionAzienda.Close()
      If Connection.State <> ConnectionState.Closed Then Connection.Close()
    End Try
    ' Reached only on success, because the catch returns its own error result.
    Return Result
  End Function

  ''' <summary>
  ''' Approves or rejects a project that is still awaiting a decision. It uses three connections,
  ''' each with its own transaction: company, base and archive. The base connection also serves the
  ''' token check and the user and group reads, so its transaction starts only just before the
  ''' approval call. CambiaStatoApprovazioneTicket receives all three connection and transaction
  ''' pairs, and the project is reloaded before any commit.
  ''' </summary>
  Public Function changeApproval(change As TelnoVanWS.PegasoMobile.OperazioneCambiaApprovazione) As TelnoVanWS.GetResult(Of TelnoVanWS.PegasoMobile.Progetto) Implements TelnoVanWS.PegasoMobile.IPegasoMobile.changeApproval
    Dim Result As TelnoVanWS.GetResult(Of TelnoVanWS.PegasoMobile.Progetto)
    Dim ErrorStatusCode As HttpStatusCode = HttpStatusCode.OK
    Dim ConnectionAzienda As New OdbcConnection
    Dim TransactionAzienda As OdbcTransaction = Nothing
    Dim ConnectionBase As New OdbcConnection
    Dim TransactionBase As OdbcTransaction = Nothing
    Dim ConnectionArchivio As New OdbcConnection
    Dim TransactionArchivio As OdbcTransaction = Nothing

    Try
      FunzioniWS.InterceptRequest(ctx)
      ' apro la connection
      ConnectionBase.ConnectionString = Login.DBString
      ConnectionBase.Open()
      Dim mobile As PWKernel.FunzioniWS.MobileAccess = FunzioniWS.ValidaRequest(ConnectionBase, ctx, Login)
      'estraggo l'intestazione con l'utente
      Dim username As String = TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "pw-user")
      If String.IsNullOrEmpty(username) OrElse username.Trim = "" Then
        ErrorStatusCode = HttpStatusCode.BadRequest
        Throw New Exception("User not provided")
      End If
      If mobile IsNot Nothing AndAlso Not mobile.Utente.Equals(username, StringComparison.InvariantCultureIgnoreCase) Then
        ErrorStatusCode = HttpStatusCode.BadRequest
        Throw New Exception("Token not valid")
      ElseIf mobile IsNot Nothing Then
        Login.Azienda = mobile.Azienda
        Login.Gruppo = mobile.Gruppo
        Login.Utente = mobile.Utente
      Else
        Login.Utente = username
      End If
      'istanzio la utility di pwnet con il login
      Utility = New TelnoVan.TelnoVan(Login)

      'apro la connessione all'azienda e inizio la rispettiva transaction
      ConnectionAzienda.ConnectionString = Login.DBAziendaString
      ConnectionAzienda.Open()

      TransactionAzienda = ConnectionAzienda.BeginTransaction

      ConnectionArchivio.ConnectionString = Login.DBString
      ConnectionArchivio.Open()
      TransactionArchivio = ConnectionArchivio.BeginTransaction

      Dim FunzioniTicket As New FunzioniTicket(Login)
      Dim FunzioniPegasoWeb As New FunzioniPegasoWeb(Login)

      Dim HashFunctions As Dictionary(Of String, String) = Utility.GetFunctions("GestioneTicket")
      Dim HashParams As Dictionary(Of String, String) = Utility.GetParameters("GestioneTicket")

      Dim GestisciTickets As Boolean = False
      If HashFunctions.ContainsKey("GESTISCITICKET") AndAlso Boolean.Parse(HashFunctions("GESTISCITICKET")) Then
        GestisciTickets = True
      End If

      Dim HashUtenti As Dictionary(Of String, FunzioniPegasoWeb.StrutturaUtente) = FunzioniPegasoWeb.RecuperaHashUtenti(ConnectionBase)
      If HashUtenti Is Nothing Then
        ErrorStatusCode = HttpStatusCode.InternalServerError
        Throw New Exception("Error on users retrieval")
      End If
      Dim HashGruppi As Dictionary(Of String, FunzioniPegasoWeb.StrutturaGruppo) = FunzioniPegasoWeb.RecuperaHashGruppi(ConnectionBase)
      If HashGruppi Is Nothing Then
        ErrorStatusCode = HttpStatusCode.InternalServerError
        Throw New Exception("Error on groups retrieval")
      End If

      ' Only the key is validated here; an approval request carries no status code.
      If change.key <= 0 Then
        ErrorStatusCode = HttpStatusCode.BadRequest
        Throw New Exception("Project id not valid")
      End If

      Dim DettaglioTicket As FunzioniTicket.Ticket = FunzioniTicket.RecuperaTicket(ConnectionAzienda, TransactionAzienda, change.key)
      If DettaglioTicket.Chiave <= 0 Then
        ErrorStatusCode = HttpStatusCode.NotFound
        Throw New Exception("Project not found")
      End If

      If Not controllaAbilitazioneTicket(TelnoVanWS.SelnovanMobile.OperazioniMobile.Approvazione, HashParams, GestisciTickets, DettaglioTicket, username, HashUtenti) Then
        ErrorStatusCode = HttpStatusCode.Unauthorized
        Throw New Exception("Operation denied")
      End If

      ' Only projects that are not closed and are still InAttesa can be decided, so a second call
      ' on an already decided project gets 401.
      If DettaglioTicket.StatoTicket.StatoBase = FunzioniTicket.StatoBaseTicket.Chiuso OrElse DettaglioTicket.Approvato <> FunzioniTicket.approvazioneProject.InAttesa Then
        ErrorStatusCode = HttpStatusCode.Unauthorized
        Throw New Exception("Operation denied - Project is closed or already approved/rejected")
      End If

      Dim Commento As String = If(change.comment, "").Trim
      ' A true approved flag selects Approvato; otherwise the project is marked Rifiutato.
      Dim VarApprTicket As FunzioniTicket.approvazioneProject = If(change.approved, FunzioniTicket.approvazioneProject.Approvato, FunzioniTicket.approvazioneProject.Rifiutato)

      ' USADITTA defaults to True when it is missing or empty; a non-empty value that is not a
      ' boolean makes Boolean.Parse throw.
      Dim HashParamCespiti As Dictionary(Of String, String) = Utility.GetParameters("GestioneCespiti")
      Dim UsaDitta As Boolean = True
      If HashParamCespiti.ContainsKey("USADITTA") AndAlso HashParamCespiti("USADITTA") <> "" Then
        UsaDitta = Boolean.Parse(HashParamCespiti("USADITTA"))
      End If

      Dim SessioneLingua As String = Login.Lingua
      ' A non-blank FORZALINGUAGESTIONE replaces the session language when the application
      ' dictionary passed to the approval call is loaded.
      If HashParams.ContainsKey("FORZALINGUAGESTIONE") AndAlso If(HashParams("FORZALINGUAGESTIONE"), "").Trim <> "" Then
        SessioneLingua = HashParams("FORZALINGUAGESTIONE")
      End If
      Dim HashDictionary As Dictionary(Of String, String) = Utility.GetDictionary(SessioneLingua, Login.RootPath & "\PWNET\Applications\GestioneTicket\Dictionary", "application")

      ' Begun only now, after the base connection has been used for plain reads; all three
      ' transactions are handed to the approval call together.
      TransactionBase = ConnectionBase.BeginTransaction
      Dim VariazioneStato As Boolean = FunzioniTicket.CambiaStatoApprovazioneTicket(
        ConnectionAzienda, TransactionAzienda, ConnectionBase, TransactionBase, ConnectionArchivio, TransactionArchivio,
        DettaglioTicket.Chiave, VarApprTicket, UsaDitta, HashDictionary, NotaUtente:=Commento)
      ' A False result means the approval change failed, and all three transactions are rolled
      ' back in the catch.
      If Not VariazioneStato Then
        ErrorStatusCode = HttpStatusCode.InternalServerError
        Throw New Exception($"Error on project approval/rejection")
      End If

      Dim UpdatedProject As TelnoVanWS.PegasoMobile.Progetto = recuperaProject(ConnectionAzienda, TransactionAzienda, DettaglioTicket.Chiave, HashUtenti, HashGruppi)
      If UpdatedProject Is Nothing Then
        ErrorStatusCode = HttpStatusCode.InternalServerError
        Throw New Exception($"Error on updated status retrieval")
      End If

      ' committo la operation
      TransactionAzienda.Commit()
      ' Each transaction reference is cleared right after its commit, so that if a later commit
      ' throws, the catch does not roll back one already committed.
      TransactionAzienda = Nothing
      TransactionBase.Commit()
      TransactionBase = Nothing
      TransactionArchivio.Commit()

      ' chiudo la connection
      ConnectionAzienda.Close()
      ConnectionBase.Close()
      ConnectionArchivio.Close()

      ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK
      Result = New TelnoVanWS.GetResult(Of TelnoVanWS.PegasoMobile.Progetto)(UpdatedProject)
    Catch ex As Exception
      'log su errore
      Log(ex)
      ctx.OutgoingResponse.StatusCode = If(ErrorStatusCode = HttpStatusCode.OK, ex.StatusCode, ErrorStatusCode)
      'rollback delle operation
      If TransactionAzienda IsNot Nothing Then TransactionAzienda.Rollback()
      If TransactionBase IsNot Nothing Then TransactionBase.Rollback()
      If TransactionArchivio IsNot Nothing Then TransactionArchivio.Rollback()
      'ritorna l'errore
      Return New TelnoVanWS.GetResult(Of TelnoVanWS.PegasoMobile.Progetto)(Nothing, ex.Message)
    Finally
      ' chiudo la connection
      If ConnectionAzienda.State <> ConnectionState.Closed Then ConnectionAzienda.Close()
      If ConnectionBase.State <> ConnectionState.Closed Then ConnectionBase.Close()
      If ConnectionArchivio.State <> ConnectionState.Closed Then ConnectionArchivio.Close()
    End Try
    Return Result
  End Function

  ''' <summary>
  ''' Lists the active users who have access to GestioneTicket. The optional comma-separated exclude
  ''' codes are added to a fixed set of built-in accounts that are always left out.
  ''' </summary>
  Public Function getUsers(exclude As String) As TelnoVanWS.GetResult(Of List(Of TelnoVanWS.PegasoMobile.Utente)) Implements TelnoVanWS.PegasoMobile.IPegasoMobile.getUsers
    Dim Result As TelnoVanWS.GetResult(Of List(Of TelnoVanWS.PegasoMobile.Utente))
    Dim ErrorStatusCode As HttpStatusCode = HttpStatusCode.OK
    Dim Connection As New OdbcConnection

    Try
      FunzioniWS.InterceptRequest(ctx)
      ' apro la connection
      Connection.ConnectionString = Login.DBString
      Connection.Open()
      Dim FunzioniPegasoWeb As New FunzioniPegasoWeb(Login)
      Dim FunzioniTickets As New FunzioniTicket(Login)

      Dim Esclusioni As New List(Of String) From {"system", "jalvevio", "admetm", "admin_WELDAREL"}
      If exclude IsNot Nothing AndAlso exclude.Trim <> "" Then
        ' Split does not trim, so "a, b" adds " b" with a leading space, which never matches the
        ' trimmed Codice checked in the loop; send codes without spaces.
        Esclusioni.AddRange(exclude.Split(","c))
      End If

      ' The exclusion list is passed to the lookup and checked again below, so an excluded code is
      ' dropped even if the lookup returns it.
      Dim HashUtenti As Dictionary(Of String, FunzioniPegasoWeb.StrutturaUtente) = FunzioniPegasoWeb.RecuperaHashUtentiConAccessoApplicazione(Connection, FunzioniTickets.UsaDittaNuovo, "GestioneTicket", Esclusioni)
      If HashUtenti Is Nothing Then
        ErrorStatusCode = HttpStatusCode.InternalServerError
        Throw New Exception("Error on users retrieval")
      End If

      Dim Utenti As New List(Of TelnoVanWS.PegasoMobile.Utente)
      For Each objUtente As FunzioniPegasoWeb.StrutturaUtente In HashUtenti.Values
        ' Only users with an empty Stato are kept, and each one's trimmed Codice is tested against
        ' the exclusion list.
        If If(objUtente.Stato, "").Trim = "" AndAlso Not Esclusioni.Contains(If(objUtente.Codice, "").Trim) Then
          Utenti.Add(New TelnoVanWS.PegasoMobile.Utente(objUtente))
        End If
      Next

      ' chiudo la connection
      Connection.Close()

      ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK
      Result = New TelnoVanWS.GetResult(Of List(Of TelnoVanWS.PegasoMobile.Utente))(Utenti)
    Catch ex As Exception
      'log su errore
      Log(ex)
      ctx.OutgoingResponse.StatusCode = If(ErrorStatusCode = HttpStatusCode.OK, ex.StatusCode, ErrorStatusCode)
      'ritorna l'errore
      Return New TelnoVanWS.GetResult(Of List(Of TelnoVanWS.PegasoMobile.Utente))(Nothing, ex.Message)
    Finally
      ' chiudo la connection
      If Connection.State <> ConnectionState.Closed Then Connection.Close()
    End Try
    Return Result
  End Function

  ''' <summary>
  ''' Returns the statuses a project may move to, grouped by base state, and filtered by the current
  ''' state and the two flags.
  ''' </summary>
  Public Function getStatuses(currentState As String, closeOnly As Boolean, changeOnly As Boolean) As TelnoVanWS.GetResult(Of List(Of TelnoVanWS.PegasoMobile.Stato)) Implements TelnoVanWS.PegasoMobile.IPegasoMobile.getStatuses
    Dim Result As TelnoVanWS.GetResult(Of List(Of TelnoVanWS.PegasoMobile.Stato))
    Dim ErrorStatusCode As HttpStatusCode = HttpStatusCode.OK
    Try
      FunzioniWS.InterceptRequest(ctx)
      Dim FunzioniTicket As New FunzioniTicket(Login)
      ' Reloads StatiTicket before it is used both for the current-state lookup and for the
      ' returned list.
      FunzioniTicket.RefreshStati()

      Dim STCurrent As New FunzioniTicket.StatoPrj
      Dim StatiAmmessi As New List(Of FunzioniTicket.StatoBaseTicket)
      ' With a current state given, AChiusura is always allowed, plus the base states opposite to
      ' the current one: a closed project may reopen, an opening one may close, and any other may
      ' do both.
      If If(currentState, "").Trim <> "" Then
        StatiAmmessi.Add(FunzioniTicket.StatoBaseTicket.AChiusura)
        ' The lookup uses currentState exactly as sent, so the code must match a StatiTicket key
        ' without added spaces; an unknown code gives 500.
        If Not FunzioniTicket.StatiTicket.TryGetValue(currentState, STCurrent) Then
          ErrorStatusCode = HttpStatusCode.InternalServerError
          Throw New Exception("Current status not found")
        End If
        Select Case STCurrent.StatoBase
          Case FunzioniTicket.StatoBaseTicket.Chiuso
            StatiAmmessi.Add(FunzioniTicket.StatoBaseTicket.AApertura)
          Case FunzioniTicket.StatoBaseTicket.AApertura
            StatiAmmessi.Add(FunzioniTicket.StatoBaseTicket.Chiuso)
          Case Else
            StatiAmmessi.Add(FunzioniTicket.StatoBaseTicket.AApertura)
            StatiAmmessi.Add(FunzioniTicket.StatoBaseTicket.Chiuso)
        End Select
      End If

      ' closeOnly overrides everything and leaves only Chiuso. changeOnly drops Chiuso, so for a
      ' current AApertura state the list goes from AChiusura and Chiuso down to AChiusura alone.
      If closeOnly Then
        StatiAmmessi.Clear()
        StatiAmmessi.Add(FunzioniTicket.StatoBaseTicket.Chiuso)
      ElseIf changeOnly Then
        If StatiAmmessi.Contains(FunzioniTicket.StatoBaseTicket.Chiuso) Then
          StatiAmmessi.Remove(FunzioniTicket.StatoBaseTicket.Chiuso)
        End If
      End If

      Dim Statuses = FunzioniTicket.StatiTicket.Values.Where(Function(ObjStato As FunzioniTicket.StatoPrj)
                                                               ' An empty allowed list means no filtering at all,
                                                               ' so with no current state and closeOnly false every
                                                               ' status is returned.
                                                               Return Not StatiAmmessi.Any() OrElse StatiAmmessi.Contains(ObjStato.StatoBase)
                                                             End Function).Select(Function(ObjStato As FunzioniTicket.StatoPrj) New TelnoVanWS.PegasoMobile.Stato(ObjStato))

      ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK
      Result = New TelnoVanWS.GetResult(Of List(Of TelnoVanWS.PegasoMobile.Stato))(Statuses.ToList)
    Catch ex As Exception
      'log su errore
      Log(ex)
      ctx.OutgoingResponse.StatusCode = If(ErrorStatusCode = HttpStatusCode.OK, ex.StatusCode, ErrorStatusCode)
      'ritorna l'errore
      Return New TelnoVanWS.GetResult(Of List(Of TelnoVanWS.PegasoMobile.Stato))(Nothing, ex.Message)
    End Try
    Return Result
  End Function

  ''' <summary>
  ''' Stores an uploaded file as an attachment of a project. The project key comes from the query
  ''' string and the file and its fields from the multipart body. The file is first saved as a
  ''' temporary attachment, then recorded in the company and archive databases under one transaction
  ''' each.
  ''' </summary>
  Public Function uploadProjectAttachment(requestStream As Stream) As TelnoVanWS.GetResult(Of Boolean) Implements TelnoVanWS.PegasoMobile.IPegasoMobile.uploadProjectAttachment
    Dim Result As TelnoVanWS.GetResult(Of Boolean)
    ' Starts at InternalServerError rather than OK, so the ex.StatusCode fallback in the catch is
    ' never taken and unspecified failures answer 500.
    Dim ErrorStatusCode As HttpStatusCode = HttpStatusCode.InternalServerError
    Dim ConnectionBase As New OdbcConnection
    Dim ConnectionAzienda As New OdbcConnection
    Dim TransactionAzienda As OdbcTransaction = Nothing
    Dim ConnectionArchivio As New OdbcConnection
    Dim TransactionArchivio As OdbcTransaction = Nothing
    ' Captured once at entry; the SaveFile lambda below passes it to SalvaAllegatoTemporaneo for
    ' each uploaded file.
    Dim CTXCurrent As System.Web.HttpContext = System.Web.HttpContext.Current
    Dim Chiave As Integer = 0

    Try
      FunzioniWS.InterceptRequest(ctx)
      ' apro la connection
      ConnectionBase.ConnectionString = Login.DBString
      ConnectionBase.Open()
      Dim mobile As PWKernel.FunzioniWS.MobileAccess = FunzioniWS.ValidaRequest(ConnectionBase, ctx, Login)
      'estraggo l'intestazione con l'utente
      Dim username As String = TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "pw-user")
      If String.IsNullOrEmpty(username) OrElse username.Trim = "" Then
        ErrorStatusCode = HttpStatusCode.BadRequest
        Throw New Exception("User not provided")
      End If
      If mobile IsNot Nothing AndAlso Not mobile.Utente.Equals(username, StringComparison.InvariantCultureIgnoreCase) Then
        ErrorStatusCode = HttpStatusCode.BadRequest
        Throw New Exception("Token not valid")
      ElseIf mobile IsNot Nothing Then
        Login.Azienda = mobile.Azienda
        Login.Gruppo = mobile.Gruppo
        Login.Utente = mobile.Utente
      Else
        Login.Utente = username
      End If
      'istanzio la utility di pwnet con il login
      Utility = New TelnoVan.TelnoVan(Login)

      'apro la connessione all'azienda e inizio la rispettiva transaction
      ConnectionAzienda.ConnectionString = Login.DBAziendaString
      ConnectionAzienda.Open()

      TransactionAzienda = ConnectionAzienda.BeginTransaction

      ConnectionArchivio.ConnectionString = Login.DBArchivioString
      ConnectionArchivio.Open()
      TransactionArchivio = ConnectionArchivio.BeginTransaction

      Dim FunzioniTicket As New FunzioniTicket(Login)
      Dim FunzioniPegasoWeb As New FunzioniPegasoWeb(Login)

      ' These reads go through the explicit base-connection overloads, unlike the parameterless
      ' calls in the other endpoints.
      Dim HashFunctions As Dictionary(Of String, String) = Utility.GetFunctions(ConnectionBase, "GestioneTicket")
      Dim HashParams As Dictionary(Of String, String) = Utility.GetParameters(ConnectionBase, "GestioneTicket")

      Dim GestisciTickets As Boolean = False
      If HashFunctions.ContainsKey("GESTISCITICKET") AndAlso Boolean.Parse(HashFunctions("GESTISCITICKET")) Then
        GestisciTickets = True
      End If

      Dim HashUtenti As Dictionary(Of String, FunzioniPegasoWeb.StrutturaUtente) = FunzioniPegasoWeb.RecuperaHashUtenti(ConnectionBase)
      If HashUtenti Is Nothing Then
        ErrorStatusCode = HttpStatusCode.InternalServerError
        Throw New Exception("Error on users retrieval")
      End If

      ' The key comes from the "key" query parameter; a missing or non-numeric value leaves Chiave
      ' at 0, which is rejected with 400.
      Integer.TryParse(ctx.IncomingRequest.UriTemplateMatch.QueryParameters("key"), Chiave)
      If Chiave <= 0 Then
        ErrorStatusCode = HttpStatusCode.BadRequest
        Throw New Exception("Project id not valid")
      End If

      Dim DettaglioTicket As FunzioniTicket.Ticket = FunzioniTicket.RecuperaTicket(ConnectionAzienda, TransactionAzienda, Chiave)
      If DettaglioTicket.Chiave <= 0 Then
        ErrorStatusCode = HttpStatusCode.NotFound
        Throw New Exception("Project not found")
      End If

      ' Uploading requires the same ModificaStato permission as a status change.
      If Not controllaAbilitazioneTicket(TelnoVanWS.SelnovanMobile.OperazioniMobile.ModificaStato, HashParams, GestisciTickets, DettaglioTicket, username, HashUtenti) Then
        ErrorStatusCode = HttpStatusCode.Unauthorized
        Throw New Exception("Operation denied")
      End If

      ' Set before CreatePath and the temporary save that follow.
      Login.SessionID = "WS_Project"
      Dim tipoPath = Utility.CreatePath(TypePath.Documenti, "GENERIC")
      Dim SaveFile As Func(Of String, Stream, String) =
       Function(Filename As String, inStream As Stream) As String
         Return Utility.SalvaAllegatoTemporaneo(CTXCurrent, Filename, tipoPath, inStream)
       End Function

      ' ParseFiles reads the multipart body using the request content type and hands each file to
      ' SaveFile. The "file" entry is treated as a saved path, so it must point to an existing
      ' file or the request gets 400.
      Dim HashAttachments As NameValueCollection = TelnoVanWS.TelnoVanWS.ParseFiles(requestStream, ctx.IncomingRequest.ContentType, SaveFile)
      Dim NomeFile As String = HashAttachments("file")
      If If(NomeFile, "").Trim <> "" AndAlso System.IO.File.Exists(NomeFile) Then
        Dim FileName As String = System.IO.Path.GetFileName(NomeFile)
        Dim Descrizione As String = HashAttachments("description")
        Dim TipoDocumento As String = HashAttachments("type")
        ' An attachment needs a document type; without one the request gets 400 and both
        ' transactions roll back.
        If TipoDocumento.IsEmpty() Then
          ErrorStatusCode = HttpStatusCode.BadRequest
          Throw New Exception("Document type not set")
        End If

        ' Counts the project's existing attachments under the company condition. The count plus
        ' one numbers the new one: with 3 existing it becomes 4, coded "{Numero}_4".
        Dim SQLLastAttachment As String = $"SELECT COUNT(*) FROM dt_ticket_all WHERE {Utility.SQL_DittaStato(FunzioniTicket.UsaDittaNuovo, True, "DITTA")} AND CHIAVETICKET = {DettaglioTicket.Chiave}"
        Dim CMDSelect As New OdbcCommand(SQLLastAttachment, ConnectionAzienda, TransactionAzienda)
        Dim RecordCount As Object = CMDSelect.ExecuteScalar
        Dim LastAttachment As Integer = 0
        ' A DBNull or non-numeric count leaves LastAttachment at 0, so numbering starts at 1.
        If RecordCount IsNot DBNull.Value AndAlso Integer.TryParse(CStr(RecordCount), 0) Then
          LastAttachment = Integer.Parse(CStr(RecordCount))
        End If
        LastAttachment += 1

        ' Only a missing description gets the default "Allegato N"; an empty string sent by the
        ' client is stored as is.
        Dim InsDescrizione As String = If(Descrizione, $"Allegato {LastAttachment}")
        ' Records the attachment with today's date as yyyyMMdd, the original file name and the
        ' encrypted temporary path; a result of zero or less means failure.
        Dim Esito As Integer = FunzioniTicket.InserisciAllegatoTicket(ConnectionAzienda, TransactionAzienda, ConnectionArchivio, TransactionArchivio, DettaglioTicket.Chiave, InsDescrizione,
                                                                      $"{DettaglioTicket.Numero}_{LastAttachment}", DateTime.Now.ToString("yyyyMMdd"), TipoDocumento, FileName, Utility.CryptData(NomeFile))
        If Esito <= 0 Then
          ErrorStatusCode = HttpStatusCode.InternalServerError
          Throw New Exception("Error on attachment save")
        End If
      Else
        ErrorStatusCode = HttpStatusCode.BadRequest
        Throw New Exception("File not provided")
      End If

      ' committo la operation
      TransactionAzienda.Commit()
      ' Cleared after commit, so a failing archive commit does not make the catch roll back the
      ' committed company transaction.
      TransactionAzienda = Nothing
      TransactionArchivio.Commit()

      ' chiudo la connection
      ConnectionBase.Close()
      ConnectionAzienda.Close()
      ConnectionArchivio.Close()

      ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK
      Result = New TelnoVanWS.GetResult(Of Boolean)(True)
    Catch ex As Exception
      'log su errore
      Log(ex)
      ' The inner exception is logged separately under "PWNET", in addition to the main log entry.
      If ex.InnerException IsNot Nothing Then
        Utility.LogRecord(ex.InnerException, "PWNET")
      End If
      If TransactionAzienda IsNot Nothing Then TransactionAzienda.Rollback()
      If TransactionArchivio IsNot Nothing Then TransactionArchivio.Rollback()
      ctx.OutgoingResponse.StatusCode = If(ErrorStatusCode = HttpStatusCode.OK, ex.StatusCode, ErrorStatusCode)
      'ritorna l'errore
      Return New TelnoVanWS.GetResult(Of Boolean)(False, ex.Message)
    Finally
      ' chiudo la connection
      If ConnectionBase.State <> ConnectionState.Closed Then ConnectionBase.Close()
      If ConnectionAzienda.State <> ConnectionState.Closed Then ConnectionAzienda.Close()
      If ConnectionArchivio.State <> ConnectionState.Closed Then ConnectionArchivio.Close()
    End Try
    Return Result
  End Function
#End Region

End Class
