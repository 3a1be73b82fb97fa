' Implements the permit (leave request) endpoints: read one request, delete it, submit it for
' approval, and create new ones. Each method follows the same path: it intercepts the call through
' `FunzioniWS.InterceptRequest(ctx)`, checks the key or payload, opens the mobile database
' (`Login.DBString`) and validates the request against it. Only then does it open company-database
' connections (`Login.DBAziendaString`) and check the caller's rights. The class-level `Utility`
' field is rebuilt from `Login` on every call before use, and `ctx` and `Login` are shared by all
' methods. Every method records a specific HTTP status before throwing, and its catch block writes
' that status, or one derived from the exception, to the response.
Imports System.Data.Odbc
Imports System.ServiceModel

Imports TelnoVan.Extensions
Imports TelnoVanWS
Imports TelnoVanWS.PegasoMobile
Imports TelnoVanWS.ActivityReport
Imports TelnoVanWS.ComplaintPortal
Imports TelnoVanWS.HumanResources

Partial Public Class PegasoMobile
    Implements IPegasoMobile
    Implements TelnoVanWS.ActivityReport.IActivityReport
    Implements ComplaintPortal.ICommercialComplaintsAPI
    Implements HumanResources.IHumanResourcesAPI


    ''' <summary>
    ''' Returns one permit request, but only if the caller may see it. The caller may see it when
    ''' the requester is in their subordinate tree, is themselves, names them as responsible, or
    ''' lists them as approving user. Otherwise the caller must be in the HR user list or hold the
    ''' view-all-employees function. A refusal is reported as NotFound, not Unauthorized.
    ''' </summary>
    Public Function GetPermit(Key As String) As GetResult(Of HumanResources.PermitInfo) Implements IPegasoMobile.GetPermit
        Dim status As Net.HttpStatusCode = Net.HttpStatusCode.OK
        Dim myODBCConn As New OdbcConnection
        Dim DBMobileODBCConn As New OdbcConnection
        Try
            ' Interception runs before key parsing, so even malformed calls pass through it.
            FunzioniWS.InterceptRequest(ctx)
            Dim permitKey As Int32 = 0
            ' TryParse rejects non-numeric text and values outside Int32. The extra `<= 0` test
            ' also rejects "0" and negative keys, so "abc", "" and "-5" all give BadRequest.
            If Not Int32.TryParse(Key, permitKey) OrElse permitKey <= 0 Then
                status = Net.HttpStatusCode.BadRequest
                Throw New Exception("Invalid permit ID")
            End If
            DBMobileODBCConn.ConnectionString = Login.DBString
            DBMobileODBCConn.Open()
            ' Request validation uses the mobile database and happens before any company-database
            ' connection is opened.
            Dim AccessoOK As PWKernel.FunzioniWS.MobileAccess = FunzioniWS.ValidaRequest(DBMobileODBCConn, ctx, Login)
            Utility = New TelnoVan.TelnoVan(Login)
            myODBCConn.ConnectionString = Login.DBAziendaString
            myODBCConn.Open()
            ' Functions and parameters are read from the mobile database for the HR
            ' employee-management application. They drive the two fallback authorisation rules
            ' below.
            Dim Funzioni As System.Collections.Generic.Dictionary(Of String, String) = Utility.GetFunctions(DBMobileODBCConn, "HR_GestDipendenti", "", True, False)
            Dim Parametri As System.Collections.Generic.Dictionary(Of String, String) = Utility.GetParameters(DBMobileODBCConn, "HR_GestDipendenti", "", True)
            Dim Funz As New PWKernel.FunzioniHR(Login)
            Dim FunzMob As New PWKernel.FunzioniPegasoWeb(Login)
            Dim richiestaPermesso As PWKernel.FunzioniHR.RichiestaPermesso = Funz.RecuperaRichiestaPermesso(myODBCConn, permitKey)
            ' A key of zero or less on the returned record is how a missing request is detected,
            ' since lookup failure gives no null here.
            If richiestaPermesso.Chiave <= 0 Then
                status = Net.HttpStatusCode.NotFound
                Throw New Exception("er_RecuperaRichiestaPermesso_" & permitKey)
            End If
            ' `& ""` turns a null parameter value into an empty string, so Trim never runs on
            ' Nothing.
            Dim ListaUtentiHR As String = ""
            If Parametri.ContainsKey("LISTAUTENTIHR") AndAlso (Parametri("LISTAUTENTIHR") & "").Trim <> "" Then
                ListaUtentiHR = (Parametri("LISTAUTENTIHR") & "").Trim
            End If
            ' This is the employee code linked to the logged-in user. It may be Nothing or blank
            ' when the user has no employee, and in that case the subordinate list stays empty.
            Dim DipResponsabile As String = FunzMob.RecuperaDipendenteLegatoAdUtente(DBMobileODBCConn, Login.Azienda, Login.Utente)
            Dim DipSottoposti As New ArrayList
            ' The subordinate tree is fetched only when the user maps to an employee. A Nothing
            ' result is treated as a lookup failure, not as "no subordinates".
            If Not (DipResponsabile Is Nothing OrElse DipResponsabile.Trim = "") Then
                DipSottoposti = Funz.RecuperaAlberoCompletoDipendentiSottopostiDaResponsabile(myODBCConn, DipResponsabile.Trim)
                If DipSottoposti Is Nothing Then
                    Throw New Exception("er_RecuperaAlberoCompletoDipendentiSottopostiDaResponsabile_" & DipResponsabile.Trim)
                End If
            End If
            ' All four relationship tests must fail before the fallback rules are consulted. Any
            ' single match (subordinate, self, responsible, or approving user) grants access.
            If Not DipSottoposti.Contains(richiestaPermesso.Dipendente) AndAlso
               richiestaPermesso.Dipendente <> DipResponsabile AndAlso
               DipResponsabile <> richiestaPermesso.Responsabile AndAlso
               Login.Utente <> richiestaPermesso.UserApprovazione Then
                ' Commas are wrapped around both sides so that only whole entries match. With list
                ' "U1,U12", user "U1" searches ",U1," in ",U1,U12," and matches, while user "U"
                ' does not. A `VISUALIZZATUTTIDIP` value that is not "True" or "False" makes
                ' `Boolean.Parse` throw, which ends in the catch block.
                If Not ("," & ListaUtentiHR & ",").Contains("," & (Login.Utente & "").Trim & ",") AndAlso
                     Not (Funzioni.ContainsKey("VISUALIZZATUTTIDIP") AndAlso (Funzioni("VISUALIZZATUTTIDIP") & "").Trim <> "" AndAlso Boolean.Parse((Funzioni("VISUALIZZATUTTIDIP") & "").Trim)) Then
                    status = Net.HttpStatusCode.NotFound
                    Throw New Exception("Non autorizzato " & richiestaPermesso.Chiave & " " & Login.Utente)
                End If
            End If
            ' The dictionary is loaded from the application's folder under `Login.RootPath` in the
            ' user's language and is passed to `PermitInfo` for its text.
            Dim dictionary As Generic.Dictionary(Of String, String) = Utility.GetDictionary(Login.Lingua, Login.RootPath & "\PWNET\Applications\" & "HR_GestDipendenti" & "\Dictionary", "application")
            ' `PermitInfo` is built while both connections are still open, because it receives
            ' them. They are closed only in the Finally block.
            Return New GetResult(Of HumanResources.PermitInfo)(New PermitInfo(richiestaPermesso, Login, Utility, myODBCConn, DBMobileODBCConn, dictionary, Login.Lingua), "")
        Catch ex As Exception
            Log(ex)
            ' If no specific status was recorded (still OK), the exception's own status from the
            ' `StatusCode` extension is used instead.
            ctx.OutgoingResponse.StatusCode = If(status = Net.HttpStatusCode.OK, ex.StatusCode(), status)
            Return New GetResult(Of PermitInfo)(Nothing, ex.Message)
        Finally
            ' Closing is conditional, so connections never opened (for example after a BadRequest)
            ' are left alone.
            If myODBCConn.State <> ConnectionState.Closed Then myODBCConn.Close()
            If DBMobileODBCConn.State <> ConnectionState.Closed Then DBMobileODBCConn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes a permit request. Only the employee who owns it may do so, and only while its
    ''' approval state is still `Richiesto`. The read and the delete share one transaction on the
    ''' company connection, so the state check and the removal see the same data.
    ''' </summary>
    Public Function DeletePermit(Key As String) As GetResult(Of Boolean) Implements IPegasoMobile.DeletePermit
        Dim status As Net.HttpStatusCode = Net.HttpStatusCode.OK
        Dim myODBCConn As New OdbcConnection
        Dim myODBCConn2 As New OdbcConnection
        Dim DBMobileODBCConn As New OdbcConnection
        Dim myTrans As OdbcTransaction = Nothing
        Try
            FunzioniWS.InterceptRequest(ctx)
            Dim permitKey As Int32 = 0
            If Not Int32.TryParse(Key, permitKey) OrElse permitKey <= 0 Then
                status = Net.HttpStatusCode.BadRequest
                Throw New Exception("Invalid permit ID")
            End If
            DBMobileODBCConn.ConnectionString = Login.DBString
            DBMobileODBCConn.Open()
            Dim AccessoOK As PWKernel.FunzioniWS.MobileAccess = FunzioniWS.ValidaRequest(DBMobileODBCConn, ctx, Login)
            Utility = New TelnoVan.TelnoVan(Login)
            myODBCConn.ConnectionString = Login.DBAziendaString
            myODBCConn.Open()
            myODBCConn2.ConnectionString = Login.DBAziendaString
            myODBCConn2.Open()
            ' The transaction is started before the request is read, so the lookup at the next
            ' step runs inside it.
            myTrans = myODBCConn.BeginTransaction
            Dim Funzioni As System.Collections.Generic.Dictionary(Of String, String) = Utility.GetFunctions(DBMobileODBCConn, "HR_GestDipendenti", "", True, False)
            Dim Parametri As System.Collections.Generic.Dictionary(Of String, String) = Utility.GetParameters(DBMobileODBCConn, "HR_GestDipendenti", "", True)
            Dim Funz As New PWKernel.FunzioniHR(Login)
            Dim FunzMob As New PWKernel.FunzioniPegasoWeb(Login)
            Dim richiestaPermesso As PWKernel.FunzioniHR.RichiestaPermesso = Funz.RecuperaRichiestaPermesso(myODBCConn, myTrans, permitKey)
            If richiestaPermesso.Chiave <= 0 Then
                status = Net.HttpStatusCode.NotFound
                Throw New Exception("er_RecuperaRichiestaPermesso_" & permitKey)
            End If
            Dim ListaUtentiHR As String = ""
            If Parametri.ContainsKey("LISTAUTENTIHR") AndAlso (Parametri("LISTAUTENTIHR") & "").Trim <> "" Then
                ListaUtentiHR = (Parametri("LISTAUTENTIHR") & "").Trim
            End If
            Dim DipResponsabile As String = FunzMob.RecuperaDipendenteLegatoAdUtente(DBMobileODBCConn, Login.Azienda, Login.Utente)
            ' Only the owner may delete. An unlinked user (Nothing) compares in VB like an empty
            ' string, so it is refused unless the request's employee is also empty.
            If DipResponsabile <> richiestaPermesso.Dipendente Then
                status = Net.HttpStatusCode.Unauthorized
                Throw New Exception("Non autorizzato ad eliminare la richiesta")
            End If
            ' Any state other than `Richiesto`, meaning already submitted, approved or refused,
            ' blocks deletion with Forbidden.
            If richiestaPermesso.StatoApprovazione <> PWKernel.FunzioniHR.Approvazione.Richiesto Then
                status = Net.HttpStatusCode.Forbidden
                Throw New Exception("Impossibile eliminare una richiesta rilasciata")
            End If
            ' A False return from the delete is turned into a 500, and the catch block then rolls
            ' back.
            If Not Funz.EliminaRichiestaPermesso(myODBCConn, myTrans, permitKey) Then
                status = Net.HttpStatusCode.InternalServerError
                Throw New Exception("Errore eliminando la richiesta")
            End If
            DBMobileODBCConn.Close()
            ' The commit happens only after every check and the delete have succeeded. Any earlier
            ' throw reaches the rollback in the catch block instead.
            myTrans.Commit()
            myODBCConn.Close()
            myODBCConn2.Close()
            Return New GetResult(Of Boolean)(True, "")
        Catch ex As Exception
            Log(ex)
            ' The rollback runs whenever a transaction was started, including when the failure
            ' came from the delete itself.
            If myTrans IsNot Nothing Then myTrans.Rollback()
            ctx.OutgoingResponse.StatusCode = If(status = Net.HttpStatusCode.OK, ex.StatusCode(), status)
            Return New GetResult(Of Boolean)(False, ex.Message)
        Finally
            If myODBCConn.State <> ConnectionState.Closed Then myODBCConn.Close()
            If myODBCConn2.State <> ConnectionState.Closed Then myODBCConn2.Close()
            If DBMobileODBCConn.State <> ConnectionState.Closed Then DBMobileODBCConn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Submits (releases) a permit request into the approval flow, under the same owner and
    ''' `Richiesto` rules as deletion. The release touches three connections, each with its own
    ''' transaction: the company connection holding the request, the mobile database, and a second
    ''' mobile-database connection passed to the release as its lock handler. Two company
    ''' connections are opened, and only the second one carries the request transaction.
    ''' </summary>
    Public Function RequireApproval(Key As String) As GetResult(Of Boolean) Implements IPegasoMobile.RequireApproval
        Dim status As Net.HttpStatusCode = Net.HttpStatusCode.OK
        Dim myODBCConn As New OdbcConnection
        Dim myODBCConn2 As New OdbcConnection
        Dim permitTrans As OdbcTransaction = Nothing
        Dim DBMobileODBCConn As New OdbcConnection
        Dim dbMobileTrans As OdbcTransaction = Nothing
        Dim gestBloccoTrans As OdbcTransaction = Nothing
        Dim gestBloccoODBCConn As New OdbcConnection
        Try
            FunzioniWS.InterceptRequest(ctx)
            Dim permitKey As Int32 = 0
            If Not Int32.TryParse(Key, permitKey) OrElse permitKey <= 0 Then
                status = Net.HttpStatusCode.BadRequest
                Throw New Exception("Invalid permit ID")
            End If

            DBMobileODBCConn.ConnectionString = Login.DBString
            DBMobileODBCConn.Open()
            Dim AccessoOK As PWKernel.FunzioniWS.MobileAccess = FunzioniWS.ValidaRequest(DBMobileODBCConn, ctx, Login)
            Utility = New TelnoVan.TelnoVan(Login)
            myODBCConn2.ConnectionString = Login.DBAziendaString
            myODBCConn2.Open()
            myODBCConn.ConnectionString = Login.DBAziendaString
            myODBCConn.Open()
            gestBloccoODBCConn.ConnectionString = Login.DBString
            gestBloccoODBCConn.Open()
            ' The request transaction lives on `myODBCConn2`. The request is read through it, so
            ' the read and the release share a transaction.
            permitTrans = myODBCConn2.BeginTransaction
            Dim Funzioni As System.Collections.Generic.Dictionary(Of String, String) = Utility.GetFunctions(DBMobileODBCConn, "HR_GestDipendenti", "", True, False)
            Dim Parametri As System.Collections.Generic.Dictionary(Of String, String) = Utility.GetParameters(DBMobileODBCConn, "HR_GestDipendenti", "", True)
            Dim Funz As New PWKernel.FunzioniHR(Login)
            Dim FunzMob As New PWKernel.FunzioniPegasoWeb(Login)
            Dim richiestaPermesso As PWKernel.FunzioniHR.RichiestaPermesso = Funz.RecuperaRichiestaPermesso(myODBCConn2, permitTrans, permitKey)
            If richiestaPermesso.Chiave <= 0 Then
                status = Net.HttpStatusCode.NotFound
                Throw New Exception("er_RecuperaRichiestaPermesso_" & permitKey)
            End If
            Dim ListaUtentiHR As String = ""
            If Parametri.ContainsKey("LISTAUTENTIHR") AndAlso (Parametri("LISTAUTENTIHR") & "").Trim <> "" Then
                ListaUtentiHR = (Parametri("LISTAUTENTIHR") & "").Trim
            End If
            Dim DipResponsabile As String = FunzMob.RecuperaDipendenteLegatoAdUtente(DBMobileODBCConn, Login.Azienda, Login.Utente)
            ' Only the request's own employee may release it. Anyone else gets Unauthorized before
            ' any mobile-side transaction is started.
            If DipResponsabile <> richiestaPermesso.Dipendente Then
                status = Net.HttpStatusCode.Unauthorized
                Throw New Exception("Non autorizzato a rilasciare la richiesta")
            End If
            ' A request that has left `Richiesto` cannot be released again.
            If richiestaPermesso.StatoApprovazione <> PWKernel.FunzioniHR.Approvazione.Richiesto Then
                status = Net.HttpStatusCode.Forbidden
                Throw New Exception("Impossibile rilasciare una richiesta gia rilasciata")
            End If
            ' The mobile-side transactions start only after all checks pass, so early refusals
            ' leave just the request transaction to roll back.
            dbMobileTrans = DBMobileODBCConn.BeginTransaction
            gestBloccoTrans = gestBloccoODBCConn.BeginTransaction
            ' The release receives every connection and the three transactions together. A False
            ' return becomes a 500, and all open transactions are rolled back.
            If Not Funz.RilasciaRichiestaPermesso(DBMobileODBCConn, dbMobileTrans, myODBCConn, myODBCConn2, permitTrans, gestBloccoODBCConn, gestBloccoTrans, permitKey, 0) Then
                status = Net.HttpStatusCode.InternalServerError
                Throw New Exception("Errore rilasciando la richiesta")
            End If
            ' The three commits are separate, not atomic. Each variable is set to Nothing right
            ' after its commit, so if a later commit throws, the catch block rolls back only the
            ' transactions not yet committed.
            permitTrans.Commit()
            permitTrans = Nothing
            dbMobileTrans.Commit()
            dbMobileTrans = Nothing
            gestBloccoTrans.Commit()
            gestBloccoTrans = Nothing

            DBMobileODBCConn.Close()
            gestBloccoODBCConn.Close()
            myODBCConn2.Close()
            myODBCConn.Close()
            Return New GetResult(Of Boolean)(True, "")
        Catch ex As Exception
            Log(ex)
            ' The Nothing checks skip transactions that were never started or were already
            ' committed.
            If permitTrans IsNot Nothing Then permitTrans.Rollback()
            If dbMobileTrans IsNot Nothing Then dbMobileTrans.Rollback()
            If gestBloccoTrans IsNot Nothing Then gestBloccoTrans.Rollback()
            ctx.OutgoingResponse.StatusCode = If(status = Net.HttpStatusCode.OK, ex.StatusCode(), status)
            Return New GetResult(Of Boolean)(False, ex.Message)
        Finally
            If myODBCConn2.State <> ConnectionState.Closed Then myODBCConn2.Close()
            If gestBloccoODBCConn.State <> ConnectionState.Closed Then gestBloccoODBCConn.Close()
            If myODBCConn.State <> ConnectionState.Closed Then myODBCConn.Close()
            If DBMobileODBCConn.State <> ConnectionState.Closed Then DBMobileODBCConn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Creates one or more permit requests from the payload. It checks, in order, the caller's
    ''' employee link, the target employee, authorisation, first approver, access-control data,
    ''' justification code, and dates and times. Then, inside one transaction, it rejects overlaps
    ''' and the advance-notice rule and inserts either a single request or one per shift day. It
    ''' returns the created requests as `PermitInfo` objects.
    ''' </summary>
    Public Function CreatePermit(obj As HumanResources.PermitCreate) As GetResult(Of List(Of PermitInfo)) Implements IHumanResourcesAPI.CreatePermit
        Dim status As Net.HttpStatusCode = Net.HttpStatusCode.OK
        Dim DBCliODBCConn As New OdbcConnection
        Dim smallTrans As OdbcTransaction = Nothing
        Dim DBMobileODBCConn As New OdbcConnection
        Dim DBAziendaODBCConn As New OdbcConnection
        Try
            FunzioniWS.InterceptRequest(ctx)
            DBMobileODBCConn.ConnectionString = Login.DBString
            DBMobileODBCConn.Open()
            ' The mobile connection is already open at this point, so a null payload still leaves
            ' a connection for Finally to close.
            If obj Is Nothing Then
                status = Net.HttpStatusCode.BadRequest
                Throw New Exception("Invalid object data")
            End If
            ' Check access
            Dim AccessoOK As PWKernel.FunzioniWS.MobileAccess = FunzioniWS.ValidaRequest(DBMobileODBCConn, ctx, Login)
            Utility = New TelnoVan.TelnoVan(Login)
            DBCliODBCConn.ConnectionString = Login.DBAziendaString
            DBCliODBCConn.Open()
            Dim Funz As New PWKernel.FunzioniHR(Login)
            Dim FunzMob As New PWKernel.FunzioniPegasoWeb(Login)
            Dim FunzRappCommessa As New PWKernel.FunzioniRapportini(Login)
            Dim Dizionario As Dictionary(Of String, String) = Utility.GetDictionary(Login.Lingua, Login.RootPath & "\PWNET\Applications\" & "HR_GestDipendenti" & "\Dictionary", "application")
            ' Nothing means the lookup failed (500), while an empty string means the user has no
            ' linked employee and may not create requests (401).
            Dim dipResp As String = FunzMob.RecuperaDipendenteLegatoAdUtente(DBMobileODBCConn, Login.Azienda, Login.Utente)
            If dipResp Is Nothing Then
                status = Net.HttpStatusCode.InternalServerError
                Throw New Exception("Errore nel recupero del dipendente")
            Else
                If dipResp.IsEmpty() Then
                    status = Net.HttpStatusCode.Unauthorized
                    Throw New Exception("Non autorizzato ad inserire una richiesta")
                End If
            End If
            Dim anaDip As New PWKernel.FunzioniHR.DatiHrDipendente
            If obj.Employee.IsEmpty() Then
                status = Net.HttpStatusCode.BadRequest
                Throw New Exception(If(Dizionario.ContainsKey("at_dipendente"), Dizionario("at_dipendente"), "Nessun dipendente selezionato"))
            Else
                ' An employee code the anagraphic lookup cannot resolve comes back with an empty
                ' `Codice`, which gives BadRequest.
                anaDip = Funz.PrelevaAnagraficaDatiHR(DBCliODBCConn, obj.Employee)
                If anaDip.Codice.IsEmpty() Then
                    status = Net.HttpStatusCode.BadRequest
                    Throw New Exception($"Impossibile trovare il dipendente con codice '{obj.Employee}'")
                End If
            End If
            Dim Funzioni As System.Collections.Generic.Dictionary(Of String, String) = Utility.GetFunctions(DBMobileODBCConn, "HR_GestDipendenti", "", True, False)
            Dim Parametri As System.Collections.Generic.Dictionary(Of String, String) = Utility.GetParameters(DBMobileODBCConn, "HR_GestDipendenti", "", True)
            ' Creating a request for oneself needs no further check. For anyone else the caller
            ' needs the target in their subordinate tree, or the HR-list or view-all fallback
            ' exactly as in `GetPermit`.
            If (anaDip.Codice & "").Trim <> dipResp.Trim Then
                Dim ListaUtentiHR As String = ""
                If Parametri.ContainsKey("LISTAUTENTIHR") AndAlso (Parametri("LISTAUTENTIHR") & "").Trim <> "" Then
                    ListaUtentiHR = (Parametri("LISTAUTENTIHR") & "").Trim
                End If
                Dim DipSottoposti As ArrayList = Funz.RecuperaAlberoCompletoDipendentiSottopostiDaResponsabile(DBCliODBCConn, dipResp.Trim)
                If DipSottoposti Is Nothing Then
                    status = Net.HttpStatusCode.InternalServerError
                    Throw New Exception("er_RecuperaAlberoCompletoDipendentiSottopostiDaResponsabile_" & dipResp.Trim)
                End If
                ' The code is tested both as stored and trimmed, so a padded code still matches a
                ' trimmed tree entry and the reverse.
                If Not DipSottoposti.Contains(anaDip.Codice) AndAlso Not DipSottoposti.Contains((anaDip.Codice & "").Trim) Then
                    If Not ("," & ListaUtentiHR & ",").Contains("," & (Login.Utente & "").Trim & ",") AndAlso
                         Not (Funzioni.ContainsKey("VISUALIZZATUTTIDIP") AndAlso (Funzioni("VISUALIZZATUTTIDIP") & "").Trim <> "" AndAlso Boolean.Parse((Funzioni("VISUALIZZATUTTIDIP") & "").Trim)) Then
                        status = Net.HttpStatusCode.Unauthorized
                        Throw New Exception("Non autorizzato ad inserire una richiesta")
                    End If
                End If
            End If
            ' A request needs a first approver for justification-type requests. Without one it is
            ' refused before anything is written, and this code becomes the request's responsible.
            Dim cdrResp As String = Funz.RecuperaPrimoResponsabilePerApprovazione(DBCliODBCConn, anaDip.Codice, anaDip.Codice, PWKernel.FunzioniHR.TipoGiust.Giustificativi)
            If (cdrResp & "").Trim = "" Then
                status = Net.HttpStatusCode.BadRequest
                Throw New Exception($"Impossibile trovare un responsabile per il dipendente '{obj.Employee}'")
            End If
            ' The access-control record supplies the team (`Squadra`) used below to look up the
            ' employee's shift calendar.
            Dim datiControlloAccessi As PWKernel.FunzioniHR.DatiControlloAccessi = Funz.RecuperaDatiControlloAccesso(DBCliODBCConn, anaDip.Codice)
            If (datiControlloAccessi.CodDipendente & "").Trim = "" Then
                status = Net.HttpStatusCode.BadRequest
                Throw New Exception($"Impossibile trovare dati controllo accesso per il dipendente '{obj.Employee}'")
            End If
            If obj.Justificative.IsEmpty() Then
                status = Net.HttpStatusCode.BadRequest
                Throw New Exception("Non autorizzato ad inserire una richiesta")
            End If
            Dim anaGiustif As PWKernel.FunzioniHR.AnagraficaGiustif = Funz.RecuperaAnagraficaGiustif(DBCliODBCConn, obj.Justificative)
            If anaGiustif.Codice.IsEmpty() Then
                status = Net.HttpStatusCode.BadRequest
                Throw New Exception($"Impossibile trovare il giustificativo con codice '{obj.Justificative}'")
            End If
            ' Both dates must pass `IsValidDate` before any ordering or today comparison runs.
            If Not obj.StartDate.IsValidDate() OrElse Not obj.EndDate.IsValidDate() Then
                status = Net.HttpStatusCode.BadRequest
                Throw New Exception(If(Dizionario.ContainsKey("er_datagg"), Dizionario("er_datagg"), "Data non valida"))
            End If
            ' Times must be given together or not at all: only a start, or only an end, is
            ' BadRequest.
            If Not obj.StartTime.HasValue AndAlso obj.EndTime.HasValue Then
                status = Net.HttpStatusCode.BadRequest
                Throw New Exception(If(Dizionario.ContainsKey("er_giorno_orarioda"), Dizionario("er_giorno_orarioda"), "Orario inizio non valido"))
            ElseIf obj.StartTime.HasValue AndAlso Not obj.EndTime.HasValue Then
                status = Net.HttpStatusCode.BadRequest
                Throw New Exception(If(Dizionario.ContainsKey("er_giorno_orarioa"), Dizionario("er_giorno_orarioa"), "Orario fine non valido"))
            End If
            Dim hasOraInizio As Boolean = False
            Dim hasCustomTime As Boolean = False
            If obj.StartTime.HasValue AndAlso obj.EndTime.HasValue Then
                hasOraInizio = True
                ' Equal start and end times pass. Only a start later than the end is refused.
                If obj.StartTime.Value > obj.EndTime.Value Then
                    status = Net.HttpStatusCode.BadRequest
                    Throw New Exception(If(Dizionario.ContainsKey("at_giorno_orarioda_orarioa"), Dizionario("at_giorno_orarioda_orarioa"), "Ora fine deve essere maggiore dell'ora inizio"))
                End If
            End If
            ' Multi-day range: the end must not precede the start, and neither date may be before
            ' today.
            If obj.EndDate <> obj.StartDate Then
                If obj.EndDate.Date < obj.StartDate.Date Then
                    status = Net.HttpStatusCode.BadRequest
                    Throw New Exception(If(Dizionario.ContainsKey("er_datagg"), Dizionario("er_datagg"), "Data non valida"))
                End If
                If obj.StartDate.Date < Date.Today Then
                    status = Net.HttpStatusCode.BadRequest
                    Throw New Exception(If(Dizionario.ContainsKey("at_range_datada"), Dizionario("at_range_datada"), "Data inizio range non valida"))
                End If
                If obj.EndDate.Date < Date.Today Then
                    status = Net.HttpStatusCode.BadRequest
                    Throw New Exception(If(Dizionario.ContainsKey("at_range_dataa"), Dizionario("at_range_dataa"), "Data fine range non valida"))
                End If
                ' This assigns the comparison `hasOraInizio = False`. A range without times
                ' therefore sets `hasCustomTime` True (one request spanning the whole range),
                ' while a range with times leaves it False (one request per shift day).
                hasCustomTime = hasOraInizio = False
            Else
                ' Single day: the date may be today or later, and the advance-notice rule below
                ' still applies.
                If obj.StartDate.Date < Date.Today Then
                    status = Net.HttpStatusCode.BadRequest
                    Throw New Exception(If(Dizionario.ContainsKey("at_datagg"), Dizionario("at_datagg"), "Data non valida"))
                End If
                ' Without explicit times, use the shift times of that day
                If Not hasOraInizio Then
                    ' With no times given for a single day, the shift for that day (found by year,
                    ' day number, team and employee) supplies them. A day without a shift is
                    ' refused.
                    Dim calendarioTurni As PWKernel.FunzioniHR.CalendarioTurni = Funz.RecuperaCalendarioTurno(DBCliODBCConn, obj.StartDate.Year, obj.StartDate.ToInt, datiControlloAccessi.Squadra, obj.Employee)
                    If (calendarioTurni.CodiceTurno & "").Trim = "" Then
                        status = Net.HttpStatusCode.BadRequest
                        Throw New Exception(If(Dizionario.ContainsKey("at_nessunturnopresente"), Dizionario("at_nessunturnopresente"), "Non è presente un turno per il giorno selezionato"))
                    End If
                    Dim turno As PWKernel.FunzioniHR.Turno = Funz.RecuperaTurno(DBCliODBCConn, (calendarioTurni.CodiceTurno & "").Trim, False)
                    If (turno.Codice & "").Trim = "" Then
                        status = Net.HttpStatusCode.InternalServerError
                        Throw New Exception(If(Dizionario.ContainsKey("er_RecuperaTurno"), Dizionario("er_RecuperaTurno"), "Impossibile recuperare il turno"))
                    End If
                    ' The payload's times are overwritten with the shift's start and end.
                    ' `hasCustomTime` then sends the request to the single-insert branch with
                    ' these times.
                    obj.StartTime = turno.OraInizioTurno
                    obj.EndTime = turno.OraFineTurno
                    hasCustomTime = True
                End If
            End If
            ' A separate company connection, outside the transaction, is used for calendar reads,
            ' the responsible's name and building `PermitInfo`. Inserts and their read-back go
            ' through `smallTrans` on `DBCliODBCConn`.
            DBAziendaODBCConn = New OdbcConnection(Login.DBAziendaString)
            DBAziendaODBCConn.Open()
            smallTrans = DBCliODBCConn.BeginTransaction()
            Dim nRichiestaPermesso As Int32 = 0
            ' The overlap check runs inside the same transaction as the inserts that follow.
            ' `esiste` refuses the period, `errore` gives a 500, and any other result continues.
            Dim stp As TelnoVan.TelnoVan.stResult = Funz.ControllaPresenzaRichiestaPermessoDaDipendenteDate(DBCliODBCConn, smallTrans, obj.Employee, obj.StartDate, obj.EndDate, nRichiestaPermesso)
            Select Case stp
                Case TelnoVan.TelnoVan.stResult.esiste
                    status = Net.HttpStatusCode.BadRequest
                    Throw New Exception(If(Dizionario.ContainsKey("at_richiestagiapresenteperilperiodo"), Dizionario("at_richiestagiapresenteperilperiodo"), "Una richiesta per il periodo indicato è già stata inserita"))
                Case TelnoVan.TelnoVan.stResult.errore
                    status = Net.HttpStatusCode.InternalServerError
                    Throw New Exception("Errore nel controllo presenze di richieste")
                Case Else
                    ' Notice defaults to 1 day. A `GIORNIPREAVVISORICHIESTA` value that is not an
                    ' integer makes `Integer.Parse` throw.
                    Dim giorniCheck As Integer = 1
                    If Parametri.ContainsKey("GIORNIPREAVVISORICHIESTA") AndAlso (Parametri("GIORNIPREAVVISORICHIESTA") & "").Trim <> "" Then
                        giorniCheck = Integer.Parse((Parametri("GIORNIPREAVVISORICHIESTA") & "").Trim)
                    End If
                    ' With 1 day of notice, a start of today fails (today+1 > today) and a start
                    ' of tomorrow passes (not greater). A value of 0 or less turns the check off.
                    If (giorniCheck > 0 AndAlso Date.Today.AddDays(giorniCheck) > obj.StartDate) Then
                        status = Net.HttpStatusCode.BadRequest
                        ' The `%PARAMETRO%` placeholder in the localized message is replaced with
                        ' the notice days.
                        Throw New Exception(If(Dizionario.ContainsKey("at_giornipreavviso"), Dizionario("at_giornipreavviso"), "ogni richiesta necessita di almeno %PARAMETRO% giorni di avviso").Replace("%PARAMETRO%", CStr(giorniCheck)))
                    End If
                    Dim createResponse As New List(Of PermitInfo)
                    Dim dipString As String = If(String.IsNullOrWhiteSpace(cdrResp), Nothing, Utility.GetCodeValue(DBAziendaODBCConn, "an_hr_dipendenti", cdrResp, "CODICE", "CONCAT(NOME, ' ', COGNOME)", True))
                    ' A missing start or end time becomes midnight (`TimeSpan.Zero`) before the
                    ' per-day date-times are built.
                    If Not hasCustomTime Then
                        If Not obj.StartTime.HasValue Then
                            obj.StartTime = TimeSpan.Zero
                        End If
                        If Not obj.EndTime.HasValue Then
                            obj.EndTime = TimeSpan.Zero
                        End If
                        Dim dday As Date = obj.StartDate
                        ' Each day from start to end inclusive is visited, but a request is
                        ' inserted only on days with a shift. For a Monday-to-Wednesday range at
                        ' 09:00–11:00 with shifts on Monday and Wednesday, two requests are
                        ' created and two `PermitInfo` objects are returned.
                        While dday <= obj.EndDate
                            Dim calendarioTurni As PWKernel.FunzioniHR.CalendarioTurni = Funz.RecuperaCalendarioTurno(DBAziendaODBCConn, dday.Year, dday.ToInt, datiControlloAccessi.Squadra, anaDip.Codice)
                            If (calendarioTurni.CodiceTurno & "").Trim <> "" Then
                                ' Hours, minutes and seconds of the requested times are put onto
                                ' the current day, so every inserted request keeps the same daily
                                ' window.
                                Dim startDateTime As New Date(dday.Year, dday.Month, dday.Day, obj.StartTime.Value.Hours, obj.StartTime.Value.Minutes, obj.StartTime.Value.Seconds)
                                Dim endDateTime As New Date(dday.Year, dday.Month, dday.Day, obj.EndTime.Value.Hours, obj.EndTime.Value.Minutes, obj.EndTime.Value.Seconds)
                                Dim nRichPerm As Integer = Funz.InserisciRichiestaPermesso(DBCliODBCConn, smallTrans, anaDip.Codice, startDateTime, endDateTime, anaGiustif.Codice, obj.Note, cdrResp, False)
                                ' An insert returning a key of zero or less aborts the whole
                                ' operation. Requests already inserted for earlier days are then
                                ' rolled back with the transaction.
                                If nRichPerm <= 0 Then
                                    status = Net.HttpStatusCode.InternalServerError
                                    Throw New Exception($"Impossibile inserire la richiesta per '{anaDip.Codice}' giustif '{anaGiustif.Codice}' Date '{startDateTime.ToString("yyyy'-'MM'-'dd'T'HH':'mm':'ss.FFFZ")}' -> '{endDateTime.ToString("yyyy'-'MM'-'dd'T'HH':'mm':'ss.FFFZ")}'")
                                End If
                                ' The new request is read back through the open transaction so it
                                ' is visible before commit, and the stored record, not the
                                ' payload, fills the response.
                                Dim richiestaPermesso As PWKernel.FunzioniHR.RichiestaPermesso = Funz.RecuperaRichiestaPermesso(DBCliODBCConn, smallTrans, nRichPerm)
                                If richiestaPermesso.Chiave <= 0 Then
                                    status = Net.HttpStatusCode.InternalServerError
                                    Throw New Exception("er_RecuperaRichiestaPermesso_" & nRichPerm)
                                Else
                                    createResponse.Add(New PermitInfo(richiestaPermesso, Login, Utility, DBAziendaODBCConn, DBMobileODBCConn, Dizionario, Login.Lingua))
                                End If
                            End If
                            dday = dday.AddDays(1)
                        End While
                    Else
                        ' inserimento
                        Dim nRichPerm As Integer = Funz.InserisciRichiestaPermesso(DBCliODBCConn, smallTrans, anaDip.Codice, obj.StartDate.Date.Add(If(obj.StartTime, TimeSpan.Zero)), obj.EndDate.Date.Add(If(obj.EndTime, TimeSpan.Zero)), anaGiustif.Codice, obj.Note, cdrResp, True)
                        ' The single request runs from the start date plus start time to the end
                        ' date plus end time. A missing time counts as midnight.
                        If nRichPerm <= 0 Then
                            status = Net.HttpStatusCode.InternalServerError
                            Throw New Exception($"Impossibile inerire la richiesta per '{anaDip.Codice}' giustif '{anaGiustif.Codice}' Date '{obj.StartDate.Date.ToString("yyyy'-'MM'-'dd'T'HH':'mm':'ss.FFFZ")}' -> '{obj.EndDate.Date.ToString("yyyy'-'MM'-'dd'T'HH':'mm':'ss.FFFZ")}'")
                        End If
                        Dim richiestaPermesso As PWKernel.FunzioniHR.RichiestaPermesso = Funz.RecuperaRichiestaPermesso(DBCliODBCConn, smallTrans, nRichPerm)
                        If richiestaPermesso.Chiave <= 0 Then
                            status = Net.HttpStatusCode.InternalServerError
                            Throw New Exception("er_RecuperaRichiestaPermesso_" & nRichPerm)
                        Else
                            createResponse.Add(New PermitInfo(richiestaPermesso, Login, Utility, DBAziendaODBCConn, DBMobileODBCConn, Dizionario, Login.Lingua))
                        End If
                    End If
                    ' The commit follows all inserts. Any earlier throw leaves them uncommitted
                    ' for the rollback in the catch block.
                    smallTrans.Commit()
                    DBAziendaODBCConn.Close()
                    DBCliODBCConn.Close()
                    DBMobileODBCConn.Close()
                    Return New GetResult(Of List(Of PermitInfo))(createResponse, "")
            End Select
        Catch ex As Exception
            ' Unlike the other methods, the rollback happens before logging. `smallTrans` is set
            ' only after all validation, so earlier failures have nothing to roll back.
            If smallTrans IsNot Nothing Then smallTrans.Rollback()
            Log(ex)
            ctx.OutgoingResponse.StatusCode = If(status = Net.HttpStatusCode.OK, ex.StatusCode(), status)
            Return New GetResult(Of List(Of PermitInfo))(Nothing, ex.Message)
        Finally
            ' `DBAziendaODBCConn` is closed here too, whether or not the second connection was
            ' ever opened.
            If DBAziendaODBCConn.State <> ConnectionState.Closed Then DBAziendaODBCConn.Close()
            If DBCliODBCConn.State <> ConnectionState.Closed Then DBCliODBCConn.Close()
            If DBMobileODBCConn.State <> ConnectionState.Closed Then DBMobileODBCConn.Close()
        End Try
    End Function

End Class
