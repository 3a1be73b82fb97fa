' Receives supplier invoices and their attachments over a per-call web service, validates them,
' and queues them as JSON rows in ws_request_mk's sibling table ws_fatfor_ric_queue for later
' handling. Each public operation authenticates, opens a company connection for lookups and
' validation, then writes the queue row inside a transaction on a second connection. Requests that
' fail are written to ws_request_mk together with an MD5 of their JSON. ControllaNotifica uses
' that hash to send validation-error notifications only the first time the same payload fails. An
' attachment is accepted only once its invoice exists, either registered in dt_fatfor_head or
' pending in the queue.
Imports System.ServiceModel.Web
Imports System.ServiceModel
Imports System.Web
Imports System.Net
Imports TelnoVan
Imports System.Data.Odbc
Imports TelnoVanWS
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' PerCall gives each request its own instance, so the constructor, and its configuration and
''' parameter loading, runs once per call.
''' </summary>
<System.ServiceModel.ServiceBehavior(InstanceContextMode:=System.ServiceModel.InstanceContextMode.PerCall)>
Public Class MktPlatform
    Implements TelnoVanWS.MktPlatform.IMktPlatform

    ''' <summary>
    ''' Rebuilt in the constructor once Login is loaded, so every later call on it works with the
    ''' configured login.
    ''' </summary>
    Private ReadOnly Utility As TelnoVan.TelnoVan
    Private ReadOnly Login As TelnoVan.TelnoVan.StrutturaLogin
    Private ReadOnly FunzioniAnagrafiche As PWKernel.FunzioniAnagrafiche
    Private ReadOnly FunzioniPegasoWeb As PWKernel.FunzioniPegasoWeb
    ''' <summary>
    ''' Parameters of the "GestioneFattureFornitore" group, passed to CaricaConfigurazioniMKT on
    ''' every request.
    ''' </summary>
    Private ReadOnly ListaParametriFatFor As Dictionary(Of String, String)
    ''' <summary>
    ''' Captured in the constructor; with PerCall instances it belongs to the request being served
    ''' and is used to read headers and set the HTTP status.
    ''' </summary>
    Private ctx As WebOperationContext = Nothing
    Private ReadOnly LogUser As String = "MktPlatform"

    ''' <summary>
    ''' The order matters: a placeholder login is needed to build the first Utility, which loads the
    ''' real login from AppSettings; Utility and the kernel helpers are then built on that loaded
    ''' login.
    ''' </summary>
    Public Sub New()
        Login = New TelnoVan.TelnoVan.StrutturaLogin
        Utility = New TelnoVan.TelnoVan(Login)
        Login = Utility.CaricaLoginWebConfig(System.Configuration.ConfigurationManager.AppSettings)
        Utility = New TelnoVan.TelnoVan(Login)
        FunzioniAnagrafiche = New PWKernel.FunzioniAnagrafiche(Login)
        FunzioniPegasoWeb = New PWKernel.FunzioniPegasoWeb(Login)
        ' Read once per instance, which with PerCall means once per request.
        ListaParametriFatFor = Utility.GetParameters("GestioneFattureFornitore", "", True)
        ctx = WebOperationContext.Current
    End Sub

    ''' <summary>
    ''' Returns True with HTTP 200 only after the invoice is validated and its queue row is
    ''' committed; any failure returns False, the collected messages and the status held in
    ''' StatoHttp.
    ''' </summary>
    Public Function SendInvoice(Invoice As PWKernel.FunzioniFattureFornitore.MktInvoice) As TelnoVanWS.GetResult(Of Boolean) Implements TelnoVanWS.MktPlatform.IMktPlatform.SendInvoice
        'Controlli generali
        Dim ListaErrori As New List(Of String)
        ' Starts at 500 so an unexpected exception, such as a missing nation table, reports a
        ' server error; each expected failure sets its own code before throwing.
        Dim StatoHttp As HttpStatusCode = HttpStatusCode.InternalServerError
        ' Both connections use the same connection string; only DBDataWeb carries the transaction,
        ' so lookups and validation stay outside it.
        Dim DBDataWeb As New OdbcConnection
        Dim DBDataAzienda As New OdbcConnection
        ' Stays Nothing until the queue write begins, which tells the Catch block whether there is
        ' anything to roll back.
        Dim DBTran As OdbcTransaction = Nothing
        Try
            ' Authentication is checked before the body, so an unauthorised caller gets 401 even
            ' when it sends no invoice.
            Dim AuthHeader As String = TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "Authorization")
            If Not TelnoVanWS.TelnoVanWS.CheckAuthentication(TelnoVanWS.TelnoVanWS.AuthSchema.MktPlatform, AuthHeader) Then
                StatoHttp = HttpStatusCode.Unauthorized
                ListaErrori.Add("Operation not allowed")
                Throw New Exception("er_CheckAuthentication")
            End If
            If Invoice Is Nothing Then
                StatoHttp = HttpStatusCode.BadRequest
                ListaErrori.Add("No invoice provided")
                Throw New Exception("er_Invoice_not_provided")
            End If
            'validazione struttura
            DBDataAzienda.ConnectionString = Login.DBAziendaString
            DBDataAzienda.Open()
            ' Nation lookup by ISO code, handed to the invoice validation.
            Dim HashISONazione As Dictionary(Of String, PWKernel.FunzioniAnagrafiche.Nazione) = FunzioniAnagrafiche.RecuperaHashISONazioni(DBDataAzienda)
            If HashISONazione Is Nothing Then Throw New Exception("Error on nation validation")
            ' Configs supplies the notification recipients used below as well as the validation
            ' settings.
            Dim Configs As New PWKernel.FunzioniFattureFornitore.MKTConfigs
            If Not Configs.CaricaConfigurazioniMKT(Login, DBDataAzienda, ListaParametriFatFor) Then
                StatoHttp = HttpStatusCode.InternalServerError
                ListaErrori.Add("Error on configuration loading")
                Throw New Exception("er_CaricaConfigurazioniMKT")
            End If
            Dim WarningList As New List(Of String)
            ' Errors and warnings are collected rather than thrown, so every problem can be
            ' reported at once.
            Invoice.Validate(Login, DBDataAzienda, Utility, ListaErrori, WarningList, HashISONazione, Configs)
            'controllo eventuali avvisi
            If ListaErrori.Count > 0 Then
                ' Notifications go out only when recipients are configured; the request is
                ' rejected with 400 in either case.
                If Configs.Notifiche.UtentiNotifica <> "" Then
                    'Verifica l'esistenza della notifica 
                    Dim hash As String = CreateMD5(TelnoVanWS.TelnoVanWS.Json_WriteFromObject(Invoice))
                    ' OK means a failed request with the same JSON hash is already logged, so its
                    ' users were told before; WARN or KO both lead to a new notification. DBTran
                    ' is still Nothing here and the query runs on DBDataAzienda.
                    Dim Result As TelnoVan.TelnoVan.stResult = ControllaNotifica(DBDataAzienda, DBTran, hash)
                    If Result <> TelnoVan.TelnoVan.stResult.OK Then
                        ' Recipients are comma-separated; "u1,,u2" yields three entries and the
                        ' empty middle one is skipped.
                        Dim ListaContattiNotifiche As String() = Configs.Notifiche.UtentiNotifica.Split(","c)
                        For Each Contact As String In ListaContattiNotifiche
                            If If(Contact, "").Trim = "" Then Continue For
                            ' Every invoice value is HTML-encoded before going into the HTML body,
                            ' and absent values show "N/A"; the date is shown only when
                            ' Utility.IsDate accepts it, reformatted from yyyyMMdd to dd/MM/yyyy.
                            FunzioniPegasoWeb.InserisciNotifica("MKT Invoice " & Invoice.DocumentID, "Si sono verificati i seguenti errori di validazione nella ricezione della fattura fornitore<br/>" _
                                                                & "ID Documento: <b>" & If(Not String.IsNullOrEmpty(Invoice.DocumentID), HttpUtility.HtmlEncode(Invoice.DocumentID), "N/A") & "</b><br/>" _
                                                                & "Numero fattura: <b>" & If(Not String.IsNullOrEmpty(Invoice.Number), HttpUtility.HtmlEncode(Invoice.Number), "N/A") & "</b><br/>" _
                                                                & "Data fattura: <b>" & If(Utility.IsDate(Invoice.Date), Date.ParseExact(Invoice.Date, "yyyyMMdd", Nothing).ToString("dd/MM/yyyy"), "N/A") & "</b><br/>" _
                                                                & "Attività: <b>" & If(Not String.IsNullOrEmpty(Invoice.ActivityName), HttpUtility.HtmlEncode(Invoice.ActivityName), "N/A") & "</b><br/>" _
                                                                & "Fornitore: <b>" & If(Invoice.Supplier IsNot Nothing AndAlso Not String.IsNullOrEmpty(Invoice.Supplier.BusinessName), HttpUtility.HtmlEncode(Invoice.Supplier.BusinessName), "N/A") & "</b><br/>" _
                                                                & "Elenco errori:<ul>" & String.Join(String.Empty, (From e In ListaErrori Select " <li>" & HttpUtility.HtmlEncode(e) & "</li>").ToList) & "</ul>", Contact, Date.Now, "", Login.ApplicazioneDelTab, "",
                            PWKernel.FunzioniPegasoWeb.SendMail.NO, PWKernel.FunzioniPegasoWeb.TipoNotifica.NOTIFICA, False, False)
                        Next
                    End If
                End If
                ' ListaErrori is already filled, so the Catch block returns those messages rather
                ' than this exception text.
                StatoHttp = HttpStatusCode.BadRequest
                Throw New Exception("er_Invoice_not_valid " & Environment.NewLine & String.Join(Environment.NewLine, ListaErrori))
            End If
            ' Warnings do not stop the request; they are notified on every call, with no hash
            ' check, and the invoice is still queued.
            If WarningList.Count > 0 Then
                If Configs.Notifiche.UtentiNotifica <> "" Then
                    Dim ListaContattiNotifiche As String() = Configs.Notifiche.UtentiNotifica.Split(","c)
                    For Each Contact As String In ListaContattiNotifiche
                        If If(Contact, "").Trim = "" Then Continue For
                        FunzioniPegasoWeb.InserisciNotifica("MKT Invoice " & Invoice.DocumentID, "ID Documento: <b>" & If(Not String.IsNullOrEmpty(Invoice.DocumentID), HttpUtility.HtmlEncode(Invoice.DocumentID), "N/A") & "</b><br/>" _
                                                            & "Numero fattura: <b>" & If(Not String.IsNullOrEmpty(Invoice.Number), HttpUtility.HtmlEncode(Invoice.Number), "N/A") & "</b><br/>" _
                                                            & "Data fattura: <b>" & If(Utility.IsDate(Invoice.Date), Date.ParseExact(Invoice.Date, "yyyyMMdd", Nothing).ToString("dd/MM/yyyy"), "N/A") & "</b><br/>" _
                                                            & "Attività: <b>" & If(Not String.IsNullOrEmpty(Invoice.ActivityName), HttpUtility.HtmlEncode(Invoice.ActivityName), "N/A") & "</b><br/>" _
                                                            & "Fornitore: <b>" & If(Invoice.Supplier IsNot Nothing AndAlso Not String.IsNullOrEmpty(Invoice.Supplier.BusinessName), HttpUtility.HtmlEncode(Invoice.Supplier.BusinessName), "N/A") & "</b><br/>" _
                                                            & "Avvisi:<ul>" & String.Join(String.Empty, (From e In WarningList Select " <li>" & HttpUtility.HtmlEncode(e) & "</li>").ToList) & "</ul>", Contact, Date.Now, "", Login.ApplicazioneDelTab, "",
                        PWKernel.FunzioniPegasoWeb.SendMail.NO, PWKernel.FunzioniPegasoWeb.TipoNotifica.NOTIFICA, False, False)
                    Next
                End If
            End If
            ' The JSON stored in the queue comes from the copy, while the notification hash and
            ' the failure log use the JSON of Invoice itself.
            Dim InvoiceCopy As PWKernel.FunzioniFattureFornitore.MktInvoice = Invoice.Copy(Utility, True)
            Dim JsonInvoice As String = TelnoVanWS.TelnoVanWS.Json_WriteFromObject(InvoiceCopy)
            'salvataggio della request in data base
            DBDataWeb.ConnectionString = Login.DBAziendaString
            ' The transaction begins only after validation, so rejected requests never touch the
            ' queue.
            DBDataWeb.Open()
            DBTran = DBDataWeb.BeginTransaction
            ' Looks for a pending invoice row with the same DocumentID; the result decides between
            ' rejecting, replacing that row and inserting a new one.
            Dim ValiditaETabella As Tuple(Of TelnoVan.TelnoVan.stResult, Integer) = AbilitaSalvaRequest(DBDataWeb, DBTran, Invoice.DocumentID)
            Select Case ValiditaETabella.Item1
                Case TelnoVan.TelnoVan.stResult.KO
                    StatoHttp = HttpStatusCode.InternalServerError
                    ListaErrori.Add("Error on request save")
                    Throw New Exception("er_AbilitaSalvaRequest_" & Invoice.DocumentID)
                ' WARN means the pending row is in use or already processed, so the invoice is
                ' reported as already registered with 400.
                Case TelnoVan.TelnoVan.stResult.WARN
                    StatoHttp = HttpStatusCode.BadRequest
                    ListaErrori.Add("Invoice already registered")
                    Throw New Exception("er_RichiestaGiaSalvata_" & Invoice.DocumentID)
                Case Else
                    ' A key above zero means an earlier pending row exists; it is given STATO "A"
                    ' so that, once STATO is no longer empty, it drops out of the pending-row
                    ' queries and the new row takes its place.
                    If ValiditaETabella.Item2 > 0 Then
                        If Not Utility.SetFlag(DBDataWeb, DBTran, "ws_fatfor_ric_queue", "A", "STATO", New Specialized.StringCollection From {"CHIAVE=" & ValiditaETabella.Item2}) = TelnoVan.TelnoVan.stResult.OK Then
                            StatoHttp = HttpStatusCode.InternalServerError
                            ListaErrori.Add("Error on request save")
                            Throw New Exception("er_SetFlag_" & ValiditaETabella.Item2 & " ID: " & Invoice.DocumentID)
                        End If
                    End If
                    ' Action 0 marks an invoice row; attachment date and invoice key are 0, and
                    ' Invoice.Document goes into URLDOCUMENTO.
                    If Not SalvaRequest(DBDataWeb, DBTran, 0, Invoice.DocumentID, JsonInvoice, Invoice.Document, 0) Then
                        StatoHttp = HttpStatusCode.InternalServerError
                        ListaErrori.Add("Error on request save")
                        Throw New Exception("er_SalvaRequest_" & Invoice.DocumentID & ": " & JsonInvoice)
                    End If
            End Select
            ' Committing here makes the flag change and the insert take effect together; any
            ' earlier throw rolls both back.
            DBTran.Commit()
            DBDataWeb.Close()
            DBDataAzienda.Close()
            ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK
            Return New GetResult(Of Boolean)(True, "") 'Return value
        Catch ex As Exception
            ' Logging has its own Try so that a logging failure cannot replace the original error
            ' or stop the response.
            Try
                LogRequest(TelnoVanWS.TelnoVanWS.Json_WriteFromObject(Invoice), "SendInvoce", ex.Message)
            Catch ex1 As Exception
                'do nothing
            End Try
            Utility.LogRecord(ex, LogUser)
            ' Rolls back only when the transaction has begun; failures before the queue step have
            ' nothing open.
            If DBTran IsNot Nothing Then
                DBTran.Rollback()
            End If
            ctx.OutgoingResponse.StatusCode = StatoHttp
            ' Falls back to the exception message when no caller-facing message was added, as with
            ' a missing nation table.
            If ListaErrori.Count = 0 Then ListaErrori.Add(ex.Message)
            Return New GetResult(Of Boolean)(False, ListaErrori)
        Finally
            ' Closes whatever is still open after an early throw; on success both are already
            ' closed and nothing happens.
            If DBDataWeb.State <> Data.ConnectionState.Closed Then DBDataWeb.Close()
            If DBDataAzienda.State <> Data.ConnectionState.Closed Then DBDataAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same flow as SendInvoice, with no warning list, and the queue row is linked to an existing
    ''' invoice instead of replacing a pending one.
    ''' </summary>
    Public Function SendAttachment(Attachment As PWKernel.FunzioniFattureFornitore.MktAttachment) As TelnoVanWS.GetResult(Of Boolean) Implements TelnoVanWS.MktPlatform.IMktPlatform.SendAttachment
        'Controlli generali
        Dim ListaErrori As New List(Of String)
        Dim StatoHttp As HttpStatusCode = HttpStatusCode.InternalServerError
        Dim DBDataWeb As New OdbcConnection
        Dim DBDataAzienda As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try
            Dim AuthHeader As String = TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "Authorization")
            If Not TelnoVanWS.TelnoVanWS.CheckAuthentication(TelnoVanWS.TelnoVanWS.AuthSchema.MktPlatform, AuthHeader) Then
                StatoHttp = HttpStatusCode.Unauthorized
                ListaErrori.Add("Operation not allowed")
                Throw New Exception("er_CheckAuthentication")
            End If
            ' Checked after authentication, so a missing body from an unauthorised caller still
            ' yields 401.
            If Attachment Is Nothing Then
                StatoHttp = HttpStatusCode.BadRequest
                ListaErrori.Add("No attachment provided")
                Throw New Exception("er_Attachment_not_provided")
            End If
            'validazione struttura
            DBDataAzienda.ConnectionString = Login.DBAziendaString
            DBDataAzienda.Open()
            Dim HashISONazione As Dictionary(Of String, PWKernel.FunzioniAnagrafiche.Nazione) = FunzioniAnagrafiche.RecuperaHashISONazioni(DBDataAzienda)
            If HashISONazione Is Nothing Then Throw New Exception("Error on nation validation")
            Dim Configs As New PWKernel.FunzioniFattureFornitore.MKTConfigs
            If Not Configs.CaricaConfigurazioniMKT(Login, DBDataAzienda, ListaParametriFatFor) Then
                StatoHttp = HttpStatusCode.InternalServerError
                ListaErrori.Add("Error on configuration loading")
                Throw New Exception("er_CaricaConfigurazioniMKT")
            End If
            ' Only errors are collected here; an attachment has no warning path.
            Attachment.Validate(DBDataAzienda, Utility, ListaErrori)
            'controllo eventuali avvisi
            If ListaErrori.Count > 0 Then
                ' Same de-duplication as for invoices: the hash of the attachment JSON is compared
                ' with logged failed requests, and notifications are sent only when none match.
                If Configs.Notifiche.UtentiNotifica <> "" Then
                    'Verifica l'esistenza della notifica 
                    Dim hash As String = CreateMD5(TelnoVanWS.TelnoVanWS.Json_WriteFromObject(Attachment))
                    Dim Result As TelnoVan.TelnoVan.stResult = ControllaNotifica(DBDataAzienda, DBTran, hash)
                    If Result <> TelnoVan.TelnoVan.stResult.OK Then
                        Dim ListaContattiNotifiche As String() = Configs.Notifiche.UtentiNotifica.Split(","c)
                        For Each Contact As String In ListaContattiNotifiche
                            If If(Contact, "").Trim = "" Then Continue For
                            FunzioniPegasoWeb.InserisciNotifica("MKT Invoice " & Attachment.DocumentID & " - Attachment", "Si sono verificati i seguenti errori di validazione nell'allegato della fattura fornitore<br/>" _
                                                                & "ID Documento: <b>" & If(Not String.IsNullOrEmpty(Attachment.DocumentID), HttpUtility.HtmlEncode(Attachment.DocumentID), "N/A") & "</b><br/>" _
                                                                & "Elenco errori:<ul>" & String.Join(String.Empty, (From e In ListaErrori Select " <li>" & HttpUtility.HtmlEncode(e) & "</li>").ToList) & "</ul>", Contact, Date.Now, "", Login.ApplicazioneDelTab, "",
                            PWKernel.FunzioniPegasoWeb.SendMail.NO, PWKernel.FunzioniPegasoWeb.TipoNotifica.NOTIFICA, False, False)
                        Next
                    End If
                End If
                StatoHttp = HttpStatusCode.BadRequest
                Throw New Exception("er_Attachment_not_valid " & Environment.NewLine & String.Join(Environment.NewLine, ListaErrori))
            End If
            ' Refers to the same object as Attachment; no copy is made, unlike the invoice path.
            Dim AttachmentCopy As PWKernel.FunzioniFattureFornitore.MktAttachment = Attachment
            Dim JsonAttachment As String = TelnoVanWS.TelnoVanWS.Json_WriteFromObject(AttachmentCopy)
            'salvataggio della request in data base
            DBDataWeb.ConnectionString = Login.DBAziendaString
            DBDataWeb.Open()
            DBTran = DBDataWeb.BeginTransaction
            ' Fails, giving 500, when the lookup throws or when the invoice exists neither in
            ' dt_fatfor_head nor as a pending queue row.
            Dim ValiditaETabella As Tuple(Of Boolean, Integer) = AbilitaSalvaRequestAllegato(DBDataWeb, DBTran, Attachment.DocumentID)
            If Not ValiditaETabella.Item1 Then
                StatoHttp = HttpStatusCode.InternalServerError
                ListaErrori.Add("Error on request save")
                Throw New Exception("er_AbilitaSalvaRequest_" & Attachment.DocumentID)
            End If
            ' Action 1 marks an attachment row, with its DocumentDate and the invoice key found
            ' above.
            If Not SalvaRequest(DBDataWeb, DBTran, 1, Attachment.DocumentID, JsonAttachment, Attachment.Document, Attachment.DocumentDate, ValiditaETabella.Item2) Then
                StatoHttp = HttpStatusCode.InternalServerError
                ListaErrori.Add("Error on request save")
                Throw New Exception("er_SalvaRequest_" & Attachment.DocumentID & ": " & JsonAttachment)
            End If
            DBTran.Commit()
            DBDataWeb.Close()
            DBDataAzienda.Close()
            ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK
            Return New GetResult(Of Boolean)(True, "") 'Return value
        Catch ex As Exception
            Try
                LogRequest(TelnoVanWS.TelnoVanWS.Json_WriteFromObject(Attachment), "SendAttachment", ex.Message)
            Catch ex1 As Exception
                'do nothing
            End Try
            Utility.LogRecord(ex, LogUser)
            If DBTran IsNot Nothing Then
                DBTran.Rollback()
            End If
            ctx.OutgoingResponse.StatusCode = StatoHttp
            If ListaErrori.Count = 0 Then ListaErrori.Add(ex.Message)
            Return New GetResult(Of Boolean)(False, ListaErrori)
        Finally
            If DBDataWeb.State <> Data.ConnectionState.Closed Then DBDataWeb.Close()
            If DBDataAzienda.State <> Data.ConnectionState.Closed Then DBDataAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns (True, key) when the invoice is found, first by IDESTERNO in dt_fatfor_head and then
    ''' as a pending invoice row in the queue; (False, -1) on any failure, including no match.
    ''' </summary>
    Private Function AbilitaSalvaRequestAllegato(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, IDDocumento As String) As Tuple(Of Boolean, Integer)
        Try

            'Verifica se la Fattura è già registrata oppure solo in queue
            Dim sSql As String = "SELECT CHIAVE FROM dt_fatfor_head WHERE IDESTERNO = '" & Utility.ValidateString(If(IDDocumento, ""), TelnoVan.TelnoVan.MatchType.STRING_EXACT) & "'"
            ' Runs inside the caller's transaction, so it sees rows written earlier in that
            ' transaction.
            Dim DBCmd As New OdbcCommand(sSql, DBData, DBDataTran)
            Dim Tavola As Object = DBCmd.ExecuteScalar
            Dim Chiave As Integer = 0
            ' A null or DBNull scalar means no registered invoice, so the pending queue is tried
            ' next.
            If Tavola Is Nothing OrElse Tavola Is DBNull.Value Then
                ' Pending means STATO empty or null and action 0 (invoice); the key returned is
                ' the queue row's CHIAVEFATTURA, not its CHIAVE.
                sSql = "SELECT CHIAVEFATTURA FROM ws_fatfor_ric_queue " &
                    "WHERE (STATO IS NULL OR STATO = '') " &
                        "AND AZIONE = " & 0 & " " &
                        "AND IDDOCUMENTO = '" & Utility.ValidateString(IDDocumento, TelnoVan.TelnoVan.MatchType.STRING_EXACT) & "'"
                DBCmd = New OdbcCommand(sSql, DBData, DBDataTran)
                Tavola = DBCmd.ExecuteScalar
                ' The exception is caught below and turned into (False, -1), so the caller reports
                ' a save error.
                If Tavola Is Nothing OrElse Tavola Is DBNull.Value Then Throw New Exception("No invoice found")
                Chiave = CType(Tavola, Integer)
            Else
                Chiave = CType(Tavola, Integer)
            End If

            Return New Tuple(Of Boolean, Integer)(True, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, LogUser)
            Return New Tuple(Of Boolean, Integer)(False, -1)
        End Try
    End Function

    ''' <summary>
    ''' Returns OK with key 0 when no pending invoice row exists, OK with its CHIAVE when one exists
    ''' and is free, WARN when it is in use or processed, and KO with -1 on error.
    ''' </summary>
    Private Function AbilitaSalvaRequest(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, IDDocumento As String) As Tuple(Of TelnoVan.TelnoVan.stResult, Integer)
        Try

            ' Same pending-row filter as in AbilitaSalvaRequestAllegato: empty or null STATO,
            ' action 0, same document ID.
            Dim sSql As String = "SELECT INUSE, CHIAVE, ELABORATO FROM ws_fatfor_ric_queue " &
                "WHERE (STATO IS NULL OR STATO = '') " &
                    "AND AZIONE = " & 0 & " " &
                    "AND IDDOCUMENTO = '" & Utility.ValidateString(IDDocumento, TelnoVan.TelnoVan.MatchType.STRING_EXACT) & "'"
            Dim ListaInfoAbilita As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, sSql, Nothing)
            If ListaInfoAbilita Is Nothing Then Throw New Exception("er_GetIEnumerator " & sSql)
            Dim res As TelnoVan.TelnoVan.stResult = TelnoVan.TelnoVan.stResult.OK
            Dim Chiave As Integer = 0
            ' Only the first returned row is read; the rest are ignored.
            If ListaInfoAbilita.MoveNext Then
                Chiave = ListaInfoAbilita.Current("CHIAVE")
                ' INUSE and ELABORATO are used as booleans; either one true blocks a new
                ' submission of the same document.
                If ListaInfoAbilita.Current("INUSE") OrElse ListaInfoAbilita.Current("ELABORATO") Then res = TelnoVan.TelnoVan.stResult.WARN
            End If
            Return New Tuple(Of TelnoVan.TelnoVan.stResult, Integer)(res, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, LogUser)
            Return New Tuple(Of TelnoVan.TelnoVan.stResult, Integer)(TelnoVan.TelnoVan.stResult.KO, -1)
        End Try
    End Function

    ''' <summary>
    ''' Inserts one queue row and returns True only when exactly one row is affected; every failure
    ''' is logged and returns False, so the caller decides the HTTP status.
    ''' </summary>
    Private Function SalvaRequest(ByRef DBDAta As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Azione As Integer, IDDocumento As String, Json As String, UrlDocumentoPDF As String, DataAllegato As Integer, Optional ChiaveFatturaFornitore As Integer = 0) As Boolean
        Try
            ' CHIAVE is computed in the statement as the highest existing key plus one, or 1 for
            ' an empty table: keys 1, 2 and 41 give 42. The new row starts with empty STATO and
            ' zero flags and counters, the state the pending-row queries look for.
            Dim sSql As String = "INSERT INTO ws_fatfor_ric_queue(INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,AZIONE,JSON,IDDOCUMENTO,URLDOCUMENTO,DATAALLEGATO,ELABORATO,TENTATIVI,ELABORATOPDF,TENTATIVIPDF,CHIAVEFATTURA,DATARICEZIONE) " &
                "VALUES (0, '', '', CURRENT_TIMESTAMP, '" & Login.Utente & "', '" & Login.ApplicazioneDelTab & "', '" & Login.Azienda & "', ''" &
                        ", (SELECT COALESCE(MAX(CHIAVE)+1,1) FROM (SELECT CHIAVE FROM ws_fatfor_ric_queue) AS NEWK)" &
                        ", " & Azione &
                        ", '" & Utility.ValidateString(Json, TelnoVan.TelnoVan.MatchType.STRING_EXACT) & "'" &
                        ", '" & Utility.ValidateString(IDDocumento, TelnoVan.TelnoVan.MatchType.STRING_EXACT) & "'" &
                        ", '" & Utility.ValidateString(UrlDocumentoPDF, TelnoVan.TelnoVan.MatchType.STRING_EXACT) & "'" &
                        ", " & DataAllegato &
                        ", 0, 0, 0, 0, " & ChiaveFatturaFornitore & ", CURRENT_TIMESTAMP)"
            Dim DBCmd As New OdbcCommand(sSql, DBDAta, DBDataTran)
            ' Any count other than one is treated as failure, and the caller then rolls back its
            ' transaction.
            If Not DBCmd.ExecuteNonQuery = 1 Then Throw New Exception("er_SalvaRequest_" & Json)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, LogUser)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes a failed request to ws_request_mk with its JSON hash, which ControllaNotifica later
    ''' looks up to avoid repeat notifications.
    ''' </summary>
    Private Sub LogRequest(Json As String, Metodo As String, ErrorePW As String)
        Dim DBData As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try
            ' Opens its own connection and transaction, so the log row is committed even though
            ' the caller's transaction is rolled back.
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTran = DBData.BeginTransaction
            Dim sSql As String = "INSERT INTO ws_request_mk (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, METODO, JSON, ERROREPW, HASH) VALUES "
            ' Method, JSON and error are trimmed and stored; the hash is taken from the untrimmed
            ' Json, the same text the callers hash before ControllaNotifica.
            sSql &= "(0, '', '', CURRENT_TIMESTAMP, '', '', '" & Login.Azienda & "', '', '" & Utility.ValidateString(If(Metodo, "").Trim, TelnoVan.TelnoVan.MatchType.STRING_EXACT) & "', '" & Utility.ValidateString(If(Json, "").Trim, TelnoVan.TelnoVan.MatchType.STRING_EXACT) & "', '" & Utility.ValidateString(If(ErrorePW, "").Trim, TelnoVan.TelnoVan.MatchType.STRING_EXACT) & "', '" & Utility.ValidateString(CreateMD5(Json), TelnoVan.TelnoVan.MatchType.STRING_EXACT) & "');"
            Dim DBCmd As New OdbcCommand(sSql, DBData, DBTran)
            If Not DBCmd.ExecuteNonQuery = 1 Then Throw New Exception("er_InserisciErrore Metodo:" & Metodo & " JSON: " & Json & " ErrorePW: " & ErrorePW)
            DBTran.Commit()
            DBData.Close()
        Catch ex As Exception
            ' When the log row cannot be written, the exception and the request are sent to the
            ' application log instead, so the request is not lost.
            If DBTran IsNot Nothing Then
                DBTran.Rollback()
            End If
            Utility.LogRecord(ex, "WebService")
            Utility.LogRecord(Metodo, "Richiesta: " & If(Json, "").Trim & " Errore: " & ErrorePW, TelnoVan.TelnoVan.LogLevel.ERR, "WebService")
        Finally
            If DBData.State <> Data.ConnectionState.Closed Then DBData.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Returns the MD5 of the UTF-8 bytes of input as 32 uppercase hex characters.
    ''' </summary>
    Private Function CreateMD5(input As String) As String
        Dim res As String = ""
        ' Use input string to calculate MD5 hash 
        Using md5Hash As MD5 = MD5.Create()
            Dim hashBytes As Byte() = md5Hash.ComputeHash(Encoding.UTF8.GetBytes(input))
            ' Each of the 16 bytes becomes two hex digits; a byte of 10 gives "0A", so leading
            ' zeros are kept and the length stays fixed.
            res = String.Join("", hashBytes.Select(Function(ba) ba.ToString("X2")))
        End Using
        Return res
    End Function

    ''' <summary>
    ''' OK when a logged request with this hash exists for the current company or for no company,
    ''' WARN when none exists, KO when the query fails; callers notify on anything but OK.
    ''' </summary>
    Private Function ControllaNotifica(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, hash As String) As TelnoVan.TelnoVan.stResult
        Try
            ' Only rows with empty or null STATO count as matches.
            Dim sSql As String = "SELECT COUNT(*) FROM ws_request_mk WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '') AND HASH = '" & Utility.ValidateString(hash, TelnoVan.TelnoVan.MatchType.STRING_EXACT) & "'"
            Dim DBCmd As New OdbcCommand(sSql, DBData, DBDataTran)
            ' COUNT(*) comes back as an Object and is compared with 0 through late binding.
            If DBCmd.ExecuteScalar > 0 Then
                Return TelnoVan.TelnoVan.stResult.OK
            End If
            Return TelnoVan.TelnoVan.stResult.WARN
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            Return TelnoVan.TelnoVan.stResult.KO
        End Try
    End Function


End Class
