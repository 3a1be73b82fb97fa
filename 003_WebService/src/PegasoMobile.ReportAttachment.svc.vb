' Exposes web-service endpoints for activity reports. They add, change and remove file
' attachments, look up a machine identifier for a ticket, and list a customer's email contacts.
' Every endpoint starts the same way: it intercepts the request, validates it against the document
' database, and then works on the company database. The three attachment endpoints check the
' user's allowed report actions first, then work inside two transactions that are committed
' together or rolled back together. Failures are returned as a GetResult with an empty payload and
' a description, and the HTTP status code is set from the exception. CreateFile is the callback
' that saves uploaded parts to disk.
Imports System.Collections.Specialized
Imports System.Data.Odbc
Imports System.IO
Imports System.Linq
Imports System.Net
Imports System.Runtime.Caching
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.Web
Imports GestioneOrdiniProduzione
Imports Newtonsoft.Json
Imports PW = TelnoVan.TelnoVan
Imports TelnoVan.Extensions
Imports PWKernel
Imports PWReport
Imports TelnoVanWS
Imports TelnoVanWS.ActivityReport
Imports TelnoVanWS.PegasoMobile
Imports TelnoVanWS.HumanResources
Imports TelnoVanWS.ComplaintPortal
Partial Public Class PegasoMobile
    Implements IActivityReport
    Implements IHumanResourcesAPI
    Implements ICommercialComplaintsAPI

#Region "Private"
#End Region

#Region "Activity Report Attachment"

    ''' <summary>
    ''' Saves an uploaded multipart file, registers it as the next numbered attachment of the
    ''' report, and returns the stored attachment re-read from the database.
    ''' </summary>
    Public Function CreateReportAttachment(ByVal StrReportKey As String, ByVal data As Stream) As GetResult(Of AllegatoRapportino) Implements IActivityReport.CreateReportAttachment
        Dim DBAzienda As OdbcConnection = New OdbcConnection
        Dim TBAzienda As OdbcTransaction = Nothing
        Dim DBGecom As OdbcConnection = New OdbcConnection
        Dim DBPwd As OdbcConnection = New OdbcConnection
        Dim TBPwd As OdbcTransaction = Nothing
        Dim DBDoc As OdbcConnection = New OdbcConnection
        ' Holds the saved file's path so the Catch block can delete the file if registration
        ' fails; Nothing means there is nothing to clean up.
        Dim strFile As String = Nothing
        Try
            FunzioniWS.InterceptRequest(ctx)

            Dim intKey As Integer = 0
            ' Rejects text that does not parse and any key that is not positive, so "abc", "0" and
            ' "-3" all give 400; when parsing fails, the key echoed in the error is 0.
            If Not Integer.TryParse(StrReportKey, intKey) OrElse Not intKey > 0 Then
                Throw WSDescException.NoLog(HttpStatusCode.BadRequest, "Invalid report id", intKey)
            End If

            ' The document database is opened first because request validation and the function
            ' and parameter lookups below all read from it.
            DBDoc.ConnectionString = Login.DBString
            DBDoc.Open()

            Dim objMA = FunzioniWS.ValidaRequest(DBDoc, ctx, Login)

            Utility = New PW(Login)
            Dim FunzioniRapportini As New FunzioniRapportini(Login)
            Dim FunzioniPegasoWeb As New FunzioniPegasoWeb(Login)
            Dim FunzioniHR As New FunzioniHR(Login)
            Dim FunzioniDocumentale As New FunzioniDocumentale(Login)

            Dim Funzioni As Dictionary(Of String, String) = Utility.GetFunctions(DBDoc, "GestioneRapportini", "", True, False)
            Dim Parametri As Dictionary(Of String, String) = Utility.GetParameters(DBDoc, "GestioneRapportini", "", True)
            Dim GestPriv As Boolean = Funzioni.GetFlag("UTENTEPRIVILEGI", False)
            ' True only when PARAMETROPRINC exists and, trimmed and upper-cased, equals PROJECT,
            ' so " project " counts and a missing key gives False.
            Dim AziendaProject As Boolean = Parametri.ContainsKey("PARAMETROPRINC") AndAlso Parametri("PARAMETROPRINC").Trim.ToUpper = "PROJECT"

            ' Three separate connections to the same company database are opened: DBGecom runs
            ' without a transaction, while DBAzienda and DBPwd each get their own transaction, and
            ' both are handed to the insert below.
            DBGecom.ConnectionString = Login.DBAziendaString
            DBGecom.Open()

            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            TBAzienda = DBAzienda.BeginTransaction()

            DBPwd.ConnectionString = Login.DBAziendaString
            DBPwd.Open()
            TBPwd = DBPwd.BeginTransaction()

            Dim TestataRapportino As FunzioniRapportini.TestataRapportino = FunzioniRapportini.RecuperaTestataRapportino(DBAzienda, TBAzienda, intKey, True)
            ' The allowed actions come back as a flag set that depends on the report, the user,
            ' the HR employee and the privilege settings; attaching needs the InserisciAllegato
            ' bit.
            Dim AzioniRapportino As FunzioniRapportini.AzioniRapportino = FunzioniRapportini.RecuperaAzioniRapportino(DBDoc, DBGecom, FunzioniHR, FunzioniPegasoWeb, TestataRapportino, Login.Utente, Login.DipendenteHR, Nothing, GestPriv, AziendaProject)
            If Not AzioniRapportino.HasFlag(FunzioniRapportini.AzioniRapportino.InserisciAllegato) Then
                Throw WSDescException.NoLog(HttpStatusCode.Forbidden, "Non autorizzato ad allegare un file")
            End If

            Dim intAllegato As Integer

            Dim strPath As String = Utility.CreatePath(PW.TypePath.DOCUMENTALE_GENERIC, "GENERIC", "", "", 0, "")
            ' ParseFiles receives a callback, so each uploaded file part is written to disk
            ' through CreateFile in the generic document folder, and the "file" entry in the
            ' result is then used as that saved path.
            Dim files As NameValueCollection = TelnoVanWS.TelnoVanWS.ParseFiles(data, ctx.IncomingRequest.ContentType, Function(name, stream) CreateFile(strPath, name, stream))

            strFile = files.Item("file")

            ' A missing or blank path, or one whose file is not on disk, means the upload did not
            ' produce a file, so the request fails before anything is written to the database.
            If (If(strFile, "")).Trim = "" OrElse Not File.Exists(strFile) Then
                Throw WSDescException.GenericError("er CreateReportAttachment {0}", TestataRapportino.Chiave)
            End If

            ' This is the GUID-based name made by CreateFile, not the client's original file name;
            ' it keeps the original extension, which the MIME lookup below relies on.
            Dim display As String = Path.GetFileName(strFile)
            Dim doc_description As String = files.Item("description")
            Dim doc_type As String = files.Item("type")

            ' A document type field is required in the multipart form; without one the request
            ' fails with 400.
            If doc_type.IsEmpty Then
                Throw WSDescException.NoLog(HttpStatusCode.BadRequest, "Document type not set")
            End If

            ' Counts this report's existing attachment rows inside the open transaction so the new
            ' attachment can take the next number.
            Dim strSQL As String = "SELECT COALESCE(COUNT(*),0) FROM dt_rapportini_all WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "") & " AND CHIAVERAPPORTINO = " & TestataRapportino.Chiave
            Dim objCmd As New OdbcCommand(strSQL, DBAzienda, TBAzienda)
            Dim objCount As Object = objCmd.ExecuteScalar()
            Dim NumeroDefault As Integer = 0
            ' A DBNull or non-numeric count leaves the base at 0, so the first attachment of a
            ' report gets number 1.
            If objCount IsNot DBNull.Value AndAlso Integer.TryParse(CStr(objCount), New Integer) Then
                NumeroDefault = Integer.Parse(CStr(objCount))
            End If
            ' Example: with 2 existing attachments, NumeroDefault becomes 3, the default title is
            ' "Allegato 3" and the attachment number is the report number followed by "_3".
            NumeroDefault += 1

            ' Only a missing description (Nothing) falls back to the default title; an empty
            ' description string is stored as it is.
            Dim strTitolo As String = If(doc_description, "Allegato " & NumeroDefault)
            ' The date is passed as an eight-digit year-month-day string, and the file path is
            ' stored in encrypted form through CryptData rather than as plain text.
            intAllegato = FunzioniRapportini.InserisciAllegatoRapportino(DBAzienda, TBAzienda, DBPwd, TBPwd, TestataRapportino.Chiave, strTitolo, TestataRapportino.Numero & "_" & NumeroDefault, DateTime.Now.ToString("yyyyMMdd"), doc_type, display, Utility.CryptData(strFile))

            ' A key of zero or less means the insert failed; throwing here sends control to the
            ' Catch block, which rolls back both transactions and deletes the saved file.
            If intAllegato <= 0 Then Throw WSDescException.GenericError("er InserisciAllegatoRapportino {0}", TestataRapportino.Chiave)

            ' The new row is read back inside the same uncommitted transaction, so it is visible
            ' here even though it has not been committed yet.
            Dim objAllegato As FunzioniRapportini.AllegatoRapportino = FunzioniRapportini.RecuperaAllegatoRapportino(DBAzienda, TBAzienda, intAllegato)
            If objAllegato.Chiave <= 0 Then Throw WSDescException.GenericError("er RecuperaAllegatoRapportino {0}", intAllegato)

            Dim ObjProprieta As FunzioniDocumentale.DocumentProperty = FunzioniDocumentale.ProprietaDocumento(DBAzienda, TBAzienda, objAllegato.CodiceDocumento)
            If ObjProprieta.Codice <= 0 Then Throw WSDescException.GenericError("er ProprietaDocumento {0}", objAllegato.CodiceDocumento)

            ' The document type's group is read on the non-transactional DBGecom connection, and
            ' its description fills the response.
            Dim Gruppo As FunzioniDocumentale.TipoGruppoDoc = FunzioniDocumentale.RecuperaTipoGruppoDoc(DBGecom, ObjProprieta.TipoDocumento, True)
            If String.IsNullOrEmpty(Gruppo.Codice) Then Throw WSDescException.GenericError("er RecuperaTipoGruppoDoc {0}", Gruppo.Codice)
            ' The MIME type is derived from the display name's extension; for example, a name
            ' ending in .pdf maps to application/pdf.
            Dim attachment_type As String = System.Web.MimeMapping.GetMimeMapping(display)

            Dim objAllegatoFin As New AllegatoRapportino(DBAzienda, DBDoc, Login, New FunzioniPegasoWeb(Login), New FunzioniHR(Login), objAllegato, ObjProprieta, Gruppo.Descrizione, attachment_type, "", AzioniRapportino)

            ' The company transaction is committed first. strFile is then cleared, so that if the
            ' second commit fails the Catch block does not delete a file that an already committed
            ' row points to.
            TBAzienda.Commit()
            strFile = Nothing
            TBPwd.Commit()
            Return New GetResult(Of AllegatoRapportino)(objAllegatoFin, "")
        Catch ex As Exception
            ' Any failure reaches here, including validation errors thrown before the transactions
            ' were started; both transactions are rolled back through TryRollback.
            Log(ex)
            TBAzienda.TryRollback()
            TBPwd.TryRollback()
            If strFile IsNot Nothing Then
                Try
                    ' A failure while deleting the file is only logged, so the original error is
                    ' still returned to the client.
                    If File.Exists(strFile) Then File.Delete(strFile)
                Catch exDel As Exception
                    Log(exDel)
                End Try
            End If
            ' The HTTP status comes from the exception, so the NoLog errors above produce 400, 403
            ' or 404 as chosen.
            ctx.OutgoingResponse.StatusCode = ex.StatusCode
            Return New GetResult(Of AllegatoRapportino)(Nothing, ex.Description)
        Finally
            ' Closes only connections that are not already closed, which covers connections that
            ' were never opened because an earlier step threw.
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
            If DBGecom.State <> ConnectionState.Closed Then DBGecom.Close()
            If DBDoc.State <> ConnectionState.Closed Then DBDoc.Close()
            If DBPwd.State <> ConnectionState.Closed Then DBPwd.Close()
        End Try
    End Function

    ''' <summary>
    ''' Updates the description, type, number and date of an existing attachment from the request
    ''' body, then returns the attachment as re-read from the database.
    ''' </summary>
    Public Function ModifyReportAttachment(ByVal StrReportKey As String, ByVal StrKey As String, ByVal objAll As AllegatoRapportino) As GetResult(Of AllegatoRapportino) Implements IActivityReport.ModifyReportAttachment
        Dim DBAzienda As OdbcConnection = New OdbcConnection
        Dim TBAzienda As OdbcTransaction = Nothing
        Dim DBGecom As OdbcConnection = New OdbcConnection
        Dim DBPwd As OdbcConnection = New OdbcConnection
        Dim TBPwd As OdbcTransaction = Nothing
        Dim DBDoc As OdbcConnection = New OdbcConnection
        Try
            FunzioniWS.InterceptRequest(ctx)

            Dim intReportKey As Integer = 0
            If Not Integer.TryParse(StrReportKey, intReportKey) OrElse Not intReportKey > 0 Then
                Throw WSDescException.NoLog(HttpStatusCode.BadRequest, "Invalid report id", intReportKey)
            End If

            Dim intKey As Integer = 0
            ' Both the report key and the attachment key must parse as positive integers; either
            ' failure returns 400.
            If Not Integer.TryParse(StrKey, intKey) OrElse Not intKey > 0 Then
                Throw WSDescException.NoLog(HttpStatusCode.BadRequest, "Invalid attachment id", intKey)
            End If


            DBDoc.ConnectionString = Login.DBString
            DBDoc.Open()

            Dim objMA = FunzioniWS.ValidaRequest(DBDoc, ctx, Login)

            Utility = New PW(Login)
            Dim FunzioniRapportini As New FunzioniRapportini(Login)
            Dim FunzioniPegasoWeb As New FunzioniPegasoWeb(Login)
            Dim FunzioniHR As New FunzioniHR(Login)
            Dim FunzioniDocumentale As New FunzioniDocumentale(Login)

            Dim Funzioni As Dictionary(Of String, String) = Utility.GetFunctions(DBDoc, "GestioneRapportini", "", True, False)
            Dim Parametri As Dictionary(Of String, String) = Utility.GetParameters(DBDoc, "GestioneRapportini", "", True)
            Dim GestPriv As Boolean = Funzioni.GetFlag("UTENTEPRIVILEGI", False)
            Dim AziendaProject As Boolean = Parametri.ContainsKey("PARAMETROPRINC") AndAlso Parametri("PARAMETROPRINC").Trim.ToUpper = "PROJECT"

            DBGecom.ConnectionString = Login.DBAziendaString
            DBGecom.Open()

            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            TBAzienda = DBAzienda.BeginTransaction()

            DBPwd.ConnectionString = Login.DBAziendaString
            DBPwd.Open()
            TBPwd = DBPwd.BeginTransaction()

            Dim TestataRapportino As FunzioniRapportini.TestataRapportino = FunzioniRapportini.RecuperaTestataRapportino(DBAzienda, TBAzienda, intReportKey, True)
            Dim AzioniRapportino As FunzioniRapportini.AzioniRapportino = FunzioniRapportini.RecuperaAzioniRapportino(DBDoc, DBGecom, FunzioniHR, FunzioniPegasoWeb, TestataRapportino, Login.Utente, Login.DipendenteHR, Nothing, GestPriv, AziendaProject)
            ' The check here is on the EliminaAllegato bit of the report's allowed actions.
            If Not AzioniRapportino.HasFlag(FunzioniRapportini.AzioniRapportino.EliminaAllegato) Then
                Throw WSDescException.NoLog(HttpStatusCode.Forbidden, "Non autorizzato ad eliminare l'allegato")
            End If

            Dim AllegatoRapportino As FunzioniRapportini.AllegatoRapportino = FunzioniRapportini.RecuperaAllegatoRapportino(DBAzienda, TBAzienda, intKey)
            ' The attachment must exist and belong to the report named in the URL; an attachment
            ' key from another report gives 404 instead of being changed.
            If AllegatoRapportino.Chiave <= 0 OrElse Not AllegatoRapportino.ChiaveRapportino = intReportKey Then
                Throw WSDescException.NoLog(HttpStatusCode.NotFound, "No attachment found with the corresponding key")
            End If


            ' The document code comes from the stored record, not from the request body, so only
            ' the four listed fields come from the client.
            Dim p As Boolean = FunzioniRapportini.ModificaAllegatoRapportino(DBAzienda, TBAzienda, AllegatoRapportino.Chiave, AllegatoRapportino.CodiceDocumento, objAll.description, objAll.type, objAll.number, objAll.date)
            If Not p Then Throw WSDescException.GenericError("er ModificaAllegatoRapportino {0}", AllegatoRapportino.Chiave)

            Dim objAllegato As FunzioniRapportini.AllegatoRapportino = FunzioniRapportini.RecuperaAllegatoRapportino(DBAzienda, TBAzienda, AllegatoRapportino.Chiave)
            If objAllegato.Chiave <= 0 Then Throw WSDescException.GenericError("er RecuperaAllegatoRapportino {0}", AllegatoRapportino.Chiave)

            Dim ObjProprieta As FunzioniDocumentale.DocumentProperty = FunzioniDocumentale.ProprietaDocumento(DBAzienda, TBAzienda, objAllegato.CodiceDocumento)
            If ObjProprieta.Codice <= 0 Then Throw WSDescException.GenericError("er ProprietaDocumento {0}", objAllegato.CodiceDocumento)

            Dim Gruppo As FunzioniDocumentale.TipoGruppoDoc = FunzioniDocumentale.RecuperaTipoGruppoDoc(DBGecom, ObjProprieta.TipoDocumento, True)
            If String.IsNullOrEmpty(Gruppo.Codice) Then Throw WSDescException.GenericError("er RecuperaTipoGruppoDoc {0}", Gruppo.Codice)

            ' Unlike the create path, an empty MIME type is passed here.
            Dim objAllegatoFin As New AllegatoRapportino(DBAzienda, DBDoc, Login, New FunzioniPegasoWeb(Login), New FunzioniHR(Login), objAllegato, ObjProprieta, Gruppo.Descrizione, "", "", AzioniRapportino)

            ' Both transactions are committed only after the re-read and response building have
            ' succeeded.
            TBAzienda.Commit()
            TBPwd.Commit()
            Return New GetResult(Of AllegatoRapportino)(objAllegatoFin, "")
        Catch ex As Exception
            Log(ex)
            TBAzienda.TryRollback()
            TBPwd.TryRollback()
            ctx.OutgoingResponse.StatusCode = ex.StatusCode
            Return New GetResult(Of AllegatoRapportino)(Nothing, ex.Description)
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
            If DBGecom.State <> ConnectionState.Closed Then DBGecom.Close()
            If DBDoc.State <> ConnectionState.Closed Then DBDoc.Close()
            If DBPwd.State <> ConnectionState.Closed Then DBPwd.Close()
        End Try
    End Function

    ''' <summary>
    ''' Removes one attachment from a report after checking the delete permission and that the
    ''' attachment belongs to that report; returns True on success.
    ''' </summary>
    Public Function DeleteReportAttachment(ByVal StrReportKey As String, ByVal StrKey As String) As GetResult(Of Boolean) Implements IActivityReport.DeleteReportAttachment
        Dim DBAzienda As OdbcConnection = New OdbcConnection
        Dim TBAzienda As OdbcTransaction = Nothing
        Dim DBGecom As OdbcConnection = New OdbcConnection
        Dim DBPwd As OdbcConnection = New OdbcConnection
        Dim TBPwd As OdbcTransaction = Nothing
        Dim DBDoc As OdbcConnection = New OdbcConnection
        Try
            FunzioniWS.InterceptRequest(ctx)

            Dim intReportKey As Integer = 0
            If Not Integer.TryParse(StrReportKey, intReportKey) OrElse Not intReportKey > 0 Then
                Throw WSDescException.NoLog(HttpStatusCode.BadRequest, "Invalid report id", intReportKey)
            End If

            Dim intKey As Integer = 0
            If Not Integer.TryParse(StrKey, intKey) OrElse Not intKey > 0 Then
                Throw WSDescException.NoLog(HttpStatusCode.BadRequest, "Invalid attachment id", intKey)
            End If


            DBDoc.ConnectionString = Login.DBString
            DBDoc.Open()

            Dim objMA = FunzioniWS.ValidaRequest(DBDoc, ctx, Login)

            Utility = New PW(Login)
            Dim FunzioniRapportini As New FunzioniRapportini(Login)
            Dim FunzioniPegasoWeb As New FunzioniPegasoWeb(Login)
            Dim FunzioniHR As New FunzioniHR(Login)
            Dim FunzioniDocumentale As New FunzioniDocumentale(Login)

            Dim Funzioni As Dictionary(Of String, String) = Utility.GetFunctions(DBDoc, "GestioneRapportini", "", True, False)
            Dim Parametri As Dictionary(Of String, String) = Utility.GetParameters(DBDoc, "GestioneRapportini", "", True)
            Dim GestPriv As Boolean = Funzioni.GetFlag("UTENTEPRIVILEGI", False)
            Dim AziendaProject As Boolean = Parametri.ContainsKey("PARAMETROPRINC") AndAlso Parametri("PARAMETROPRINC").Trim.ToUpper = "PROJECT"

            DBGecom.ConnectionString = Login.DBAziendaString
            DBGecom.Open()

            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            TBAzienda = DBAzienda.BeginTransaction()

            DBPwd.ConnectionString = Login.DBAziendaString
            DBPwd.Open()
            TBPwd = DBPwd.BeginTransaction()

            Dim TestataRapportino As FunzioniRapportini.TestataRapportino = FunzioniRapportini.RecuperaTestataRapportino(DBAzienda, TBAzienda, intReportKey, True)
            Dim AzioniRapportino As FunzioniRapportini.AzioniRapportino = FunzioniRapportini.RecuperaAzioniRapportino(DBDoc, DBGecom, FunzioniHR, FunzioniPegasoWeb, TestataRapportino, Login.Utente, Login.DipendenteHR, Nothing, GestPriv, AziendaProject)
            If Not AzioniRapportino.HasFlag(FunzioniRapportini.AzioniRapportino.EliminaAllegato) Then
                Throw WSDescException.NoLog(HttpStatusCode.Forbidden, "Non autorizzato ad eliminare l'allegato")
            End If

            Dim objAllegato As FunzioniRapportini.AllegatoRapportino = FunzioniRapportini.RecuperaAllegatoRapportino(DBAzienda, TBAzienda, intKey)
            ' An unknown attachment key or one linked to another report gives 404, so nothing is
            ' deleted through the wrong report.
            If objAllegato.Chiave <= 0 OrElse Not objAllegato.ChiaveRapportino = intReportKey Then
                Throw WSDescException.NoLog(HttpStatusCode.NotFound, "No attachment found with the corresponding key")
            End If

            ' The attachment key is passed as text; a False result is turned into an error so that
            ' both transactions are rolled back.
            If Not FunzioniRapportini.EliminaAllegatoRapportino(DBAzienda, TBAzienda, DBPwd, TBPwd, CStr(intKey), 0) Then
                Throw WSDescException.GenericError("er EliminaAllegatoRapportino {0}", intKey)
            End If

            TBAzienda.Commit()
            TBPwd.Commit()
            Return New GetResult(Of Boolean)(True, "")
        Catch ex As Exception
            Log(ex)
            TBAzienda.TryRollback()
            TBPwd.TryRollback()
            ctx.OutgoingResponse.StatusCode = ex.StatusCode
            Return New GetResult(Of Boolean)(False, ex.Description)
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
            If DBGecom.State <> ConnectionState.Closed Then DBGecom.Close()
            If DBDoc.State <> ConnectionState.Closed Then DBDoc.Close()
            If DBPwd.State <> ConnectionState.Closed Then DBPwd.Close()
        End Try
    End Function


#End Region

#Region "Workorder"
    ''' <summary>
    ''' Returns at most one machine identifier for a ticket; for any other input it returns an empty
    ''' list, not an error.
    ''' </summary>
    Public Function SearchForWorkorder(query As String, customer As String, projectKey As Integer, [date] As Integer) As GetResult(Of List(Of String)) Implements IActivityReport.SearchForWorkorder
        Dim DBAzienda As OdbcConnection = New OdbcConnection
        Dim DBDoc As OdbcConnection = New OdbcConnection


        Try
            FunzioniWS.InterceptRequest(ctx)


            DBDoc.ConnectionString = Login.DBString
            DBDoc.Open()

            Dim objMA = FunzioniWS.ValidaRequest(DBDoc, ctx, Login)

            Utility = New PW(Login)


            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()


            Dim response As New List(Of String)

            ' A lookup happens only when projectKey is positive and the company code is "CHRI"; in
            ' every other case the empty list is returned with success.
            If projectKey > 0 Then

                If Login.Azienda = "CHRI" Then

                    Dim formsTicket As New FunzioniTicket(Login, Nothing)

                    ' projectKey is used as the ticket key; a ticket that is not found fails the
                    ' call with a generic error.
                    Dim ticket = formsTicket.RecuperaTicket(DBAzienda, projectKey)
                    If ticket.Chiave <= 0 Then Throw WSDescException.GenericError("er RecuperaTicket {0}", projectKey)

                    Dim parametriAgg = formsTicket.RecuperaListaParametriAggGenTicket(DBAzienda, ticket.Chiave)
                    If parametriAgg Is Nothing Then Throw WSDescException.GenericError("er RecuperaListaParametriAggGenTicket {0}", ticket.Chiave)

                    ' The MATRICOLA additional parameter is preferred, and MACCHINA is used only
                    ' when MATRICOLA's value is empty.
                    Dim _maskine As String = parametriAgg.FirstOrDefault(Function(P As FunzioniTicket.ParametroAggiuntivoTicket) P.Nome = "MATRICOLA").Valore

                    If _maskine.IsEmpty() Then
                        _maskine = parametriAgg.FirstOrDefault(Function(P As FunzioniTicket.ParametroAggiuntivoTicket) P.Nome = "MACCHINA").Valore
                    End If

                    ' Nothing is added when both values are empty, so a found ticket can still
                    ' yield an empty list.
                    If _maskine.IsNotEmpty() Then
                        response.Add(_maskine)
                    End If
                End If

            End If

            ' These connections are closed explicitly before returning; the Finally block checks
            ' their state, so they are not closed twice.
            DBDoc.Close()
            DBAzienda.Close()


            Return New GetResult(Of List(Of String))(response, "")
        Catch ex As Exception
            Log(ex)
            ctx.OutgoingResponse.StatusCode = ex.StatusCode
            Return New GetResult(Of List(Of String))(Nothing, ex.Description)
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
            If DBDoc.State <> ConnectionState.Closed Then DBDoc.Close()


        End Try
    End Function
#End Region

#Region "Correspondence"
    ''' <summary>
    ''' Lists the email recipients calculated for the customer under the "RAPP" key, each with its
    ''' contact key and the contact's description.
    ''' </summary>
    Public Function GetCustomerEmailArresses(ByVal customer As String) As GetResult(Of List(Of CustomerContact)) Implements IActivityReport.GetCustomerEmailArresses
        Dim DBAzienda As OdbcConnection = New OdbcConnection
        Dim DBDoc As OdbcConnection = New OdbcConnection

        Try
            FunzioniWS.InterceptRequest(ctx)

            DBDoc.ConnectionString = Login.DBString
            DBDoc.Open()

            Dim objMA = FunzioniWS.ValidaRequest(DBDoc, ctx, Login)

            Utility = New PW(Login)

            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()


            Dim response As New List(Of CustomerContact)
            Dim FunzioniInvioDocumenti As New FunzioniInvioDocumenti(Login)
            Dim FunzioniElementi As New FunzioniElementi(Login)

            ' Each returned row is read by position: index 2 is the contact key and index 3 is the
            ' email address.
            For Each m In FunzioniInvioDocumenti.InsericiMailInTransito_CalcolaListaDestinatari(DBAzienda, Nothing, customer, "RAPP")
                Dim _contact As Integer = m(2)
                Dim _email As String = m(3)


                Dim objContatti As FunzioniElementi.AnagraficaContatti = FunzioniElementi.PrelevaContatto(DBAzienda, CStr(_contact))
                ' One contact that cannot be loaded fails the whole call, so the client receives
                ' no partial list.
                If objContatti.Codice.IsEmpty Then Throw New Exception($"er_PrelevaContatto_{_contact}")

                response.Add(New CustomerContact With {.Key = _contact,
                                                       .Email = _email,
                                                       .Description = objContatti.Descrizione})
            Next

            DBDoc.Close()
            DBAzienda.Close()


            Return New GetResult(Of List(Of CustomerContact))(response, "")
        Catch ex As Exception
            Log(ex)
            ctx.OutgoingResponse.StatusCode = ex.StatusCode
            Return New GetResult(Of List(Of CustomerContact))(Nothing, ex.Description)
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
            If DBDoc.State <> ConnectionState.Closed Then DBDoc.Close()
        End Try
    End Function
#End Region

    ''' <summary>Writes an uploaded stream to a new file under Folder, with the extension of the uploaded file's Name, and returns its path.</summary>
    Private Function CreateFile(Folder As String, Name As String, Data As Stream) As String
        ' The file name is a new GUID in "N" format (32 hex digits, no hyphens) followed by the
        ' uploaded name's extension, so "report.PDF" becomes that GUID plus ".PDF"; the client's
        ' name never becomes the name on disk.
        Dim FilePath As String = Path.Combine(Folder, Guid.NewGuid().ToString("N") & Path.GetExtension(Name))
        Using F As FileStream = File.Create(FilePath)
            ' Copies from the stream's current position to its end; the Using block closes the
            ' file before the path is returned, so callers can check File.Exists and read the file
            ' at once.
            Data.CopyTo(F)
        End Using
        Return FilePath
    End Function

End Class
