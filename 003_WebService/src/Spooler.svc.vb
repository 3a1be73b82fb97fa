' Exposes a per-request HTTP print spooler service with five operations: a credential check,
' listing active print queues, listing the documents queued on one queue, downloading one queued
' document's content, and deleting a queued document. The constructor loads the login from the web
' configuration, creates the helper objects and picks the UI culture from the Accept-Language
' header. Every operation first checks the Basic Authorization header. The four that touch data
' then read the pw-company header, reload the login for that company, open ODBC connections and
' call the kernel print functions. Failures are logged and turned into the exception's HTTP status
' code, and every operation except the download also returns the exception's description in a
' GetResult.
Imports System.Collections.Generic
Imports System.Data.Odbc
Imports System.Globalization
Imports System.IO
Imports System.Linq
Imports System.Net
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.Web
Imports Newtonsoft.Json
Imports PWKernel
Imports TelnoVanWS
Imports TelnoVanWS.Spooler
Imports TelnoVan
Imports TelnoVan.Extensions
Imports WebService.ExceptionMessages
Imports WebService.Resources
Imports System.Net.Http.Headers

''' <summary>
''' PerCall gives each request its own instance, so reassigning PWLogin, Utility and ctx inside an
''' operation affects only that request.
''' </summary>
<System.ServiceModel.ServiceBehavior(InstanceContextMode:=System.ServiceModel.InstanceContextMode.PerCall)>
Public Class Spooler
    Implements ISpooler


#Region "Variables"
    ''' <summary>
    ''' User name written with every log record produced by Log.
    ''' </summary>
    Private Const LogUser As String = "WS_Spooler"

    Private Utility As TelnoVan.TelnoVan
    Private PWLogin As TelnoVan.TelnoVan.StrutturaLogin
    Private FunzioniAccessiWS As FunzioniAccessiWS
    Private FunzioniPegasoWeb As PWKernel.FunzioniPegasoWeb
    Private FunzioniWS As PWKernel.FunzioniWS

    ''' <summary>
    ''' Set from WebOperationContext.Current during initialisation and used by every operation to
    ''' read request headers and to set the response status and headers.
    ''' </summary>
    Private ctx As WebOperationContext = Nothing

    Private Version As String

    Private ScadenzaTokenApprovazione As TimeSpan = System.TimeSpan.FromMinutes(5)

#End Region

#Region "Functions"
    ''' <summary>
    ''' Logs under LogUser at the level the exception carries, so each exception type controls its
    ''' own log severity.
    ''' </summary>
    Private Sub Log(ex As Exception)
        Utility.LogRecord(ex, LogUser, ex.LogLevel)
    End Sub

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Runs InizializzaValori before reading headers, because ctx is assigned there. For
    ''' "en-US;q=0.8, it;q=0.9" the sort puts "it" first, so the UI culture becomes Italian. If the
    ''' preferred name matches no known culture, the current culture is left unchanged.
    ''' </summary>
    Public Sub New()
        InizializzaValori()

        Dim OpContext As OperationContext = OperationContext.Current
        Dim AcceptLanguage = ctx.IncomingRequest.Headers.Get("Accept-Language")
        If AcceptLanguage.IsNotEmpty Then
            ' Splitting on commas and dropping empty entries gives one candidate per language.
            ' Candidates that TryParse rejects stay Nothing and are filtered out. A missing
            ' quality counts as 1, so "fr" ranks above "de;q=0.5".
            Dim mPrefersHeaders = AcceptLanguage.Split({","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(S)
                                                                                                                 Dim H As StringWithQualityHeaderValue = Nothing
                                                                                                                 StringWithQualityHeaderValue.TryParse(S, H)
                                                                                                                 Return H
                                                                                                             End Function).Where(Function(H) H IsNot Nothing).OrderByDescending(Function(H) H.Quality.GetValueOrDefault(1))
            ' Is Nothing when no candidate parsed, and the culture is then left unchanged.
            Dim mPrefersHeader = mPrefersHeaders.FirstOrDefault()
            If mPrefersHeader IsNot Nothing Then
                ' The name match ignores case, so "EN-us" selects the "en-US" culture. Only an
                ' exact culture name matches.
                Dim mCulture = CultureInfo.GetCultures(CultureTypes.AllCultures).FirstOrDefault(Function(SCulture As CultureInfo) String.Equals(SCulture.Name, mPrefersHeader.Value, StringComparison.CurrentCultureIgnoreCase))
                If mCulture IsNot Nothing Then
                    Threading.Thread.CurrentThread.CurrentUICulture = mCulture
                End If
            End If
        Else
            ' With no Accept-Language header the service answers in Italian.
            Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo("it")
        End If
    End Sub

    ''' <summary>
    ''' Utility is first built from an empty StrutturaLogin, only so it can load the real login from
    ''' AppSettings. It is then rebuilt with that login, so logging and the three helper objects all
    ''' use the configured values. Exceptions are logged and not rethrown, so the constructor always
    ''' goes on.
    ''' </summary>
    Private Sub InizializzaValori()
        Try
            Version = My.Application.Info.Version.ToString()

            ctx = WebOperationContext.Current

            PWLogin = New TelnoVan.TelnoVan.StrutturaLogin
            Utility = New TelnoVan.TelnoVan(PWLogin)
            PWLogin = Utility.CaricaLoginWebConfig(Global.System.Configuration.ConfigurationManager.AppSettings)


            Utility = New TelnoVan.TelnoVan(PWLogin)

            FunzioniAccessiWS = New FunzioniAccessiWS(PWLogin)
            FunzioniPegasoWeb = New PWKernel.FunzioniPegasoWeb(PWLogin)
            FunzioniWS = New PWKernel.FunzioniWS(PWLogin)
        Catch ex As Exception
            Utility.LogRecord(ex, PWLogin.Utente)
        End Try
    End Sub

#End Region

#Region "Stampa"
    ''' <summary>
    ''' Checks only the Basic credentials. It returns True with status 200, or False with the
    ''' exception's status code (401 for rejected credentials) and its description.
    ''' </summary>
    Public Function TestConnection() As GetResult(Of Boolean) Implements ISpooler.TestConnection
        Try
            ' Appending "" turns a missing header into an empty string, so the authentication
            ' check always receives a string.
            Dim Authorization As String = TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "Authorization") & ""
            If TelnoVanWS.TelnoVanWS.CheckAuthentication(TelnoVanWS.TelnoVanWS.AuthSchema.basic, Authorization) = False Then Throw New WSDescException(HttpStatusCode.Unauthorized, "Autorizzazione applicazione non valida", Generic.EX_RequestUnauthorized, TelnoVan.TelnoVan.LogLevel.DESCRIPTION, String.Empty)

            ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK
            Return New GetResult(Of Boolean)(True, "")
        Catch ex As Exception
            Log(ex)
            ctx.OutgoingResponse.StatusCode = ex.StatusCode
            Return New GetResult(Of Boolean)(False, ex.Description)
        End Try
    End Function

    ''' <summary>
    ''' Returns the names of the active print queues from the company database chosen by the
    ''' pw-company header. A missing header throws the MissingHeader exception, and rejected
    ''' credentials throw 401.
    ''' </summary>
    Public Function GetAvailableQueues() As GetResult(Of List(Of String)) Implements ISpooler.GetAvailableQueues
        Dim ODBC_ConnAzienda As OdbcConnection = New OdbcConnection()
        Try
            Dim Authorization As String = TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "Authorization") & ""
            If TelnoVanWS.TelnoVanWS.CheckAuthentication(TelnoVanWS.TelnoVanWS.AuthSchema.basic, Authorization) = False Then Throw New WSDescException(HttpStatusCode.Unauthorized, "Autorizzazione applicazione non valida", Generic.EX_RequestUnauthorized, TelnoVan.TelnoVan.LogLevel.DESCRIPTION, String.Empty)

            Dim Company As String = TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "pw-company") & ""
            If Company.IsEmpty Then Throw WSDescException.MissingHeader("pw-company")

            ' The company-specific login replaces the one loaded at construction, and Utility is
            ' rebuilt so that later log records use it.
            PWLogin = Utility.CaricaLoginWebConfigDaAzienda(Global.System.Configuration.ConfigurationManager.AppSettings, Company)
            Utility = New TelnoVan.TelnoVan(PWLogin)

            ODBC_ConnAzienda.ConnectionString = PWLogin.DBAziendaString
            ODBC_ConnAzienda.Open()


            Dim Fn As New PWKernel.FunzioniStampe(PWLogin)


            Dim ris As New List(Of String)()
            Dim risCoda As ArrayList = Fn.RecuperaCodeStampaAttive(ODBC_ConnAzienda, "")
            ' Nothing from the kernel means the lookup failed and gives a 500. An empty list is a
            ' valid answer and returns an empty result with 200.
            If risCoda Is Nothing Then Throw New WSDescException(HttpStatusCode.InternalServerError, "er_RecuperaCodeStampaAttive", "Error on queues retrieval")
            If Not risCoda Is Nothing AndAlso risCoda.Count > 0 Then
                For Each Coda As String In risCoda
                    ris.Add(Coda)
                Next
            End If
            ODBC_ConnAzienda.Close()

            ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK
            Return New GetResult(Of List(Of String))(ris, "")
        Catch ex As Exception
            Log(ex)
            ctx.OutgoingResponse.StatusCode = ex.StatusCode
            Return New GetResult(Of List(Of String))(Nothing, ex.Description)
        Finally
            ' Closes the connection on paths where an exception was thrown after Open.
            If ODBC_ConnAzienda.State <> ConnectionState.Closed Then ODBC_ConnAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reads up to MaxItems queued documents for Queue and returns, for each one that passes
    ''' validation, its key, printer and number of copies.
    ''' </summary>
    Public Function GetPrintingQueue(Queue As String, MaxItems As Integer) As GetResult(Of List(Of PrintableDocument)) Implements ISpooler.GetPrintingQueue
        Dim ODBC_ConnAzienda As OdbcConnection = New OdbcConnection()
        Try
            Dim Authorization As String = TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "Authorization") & ""
            If TelnoVanWS.TelnoVanWS.CheckAuthentication(TelnoVanWS.TelnoVanWS.AuthSchema.basic, Authorization) = False Then Throw New WSDescException(HttpStatusCode.Unauthorized, "Autorizzazione applicazione non valida", Generic.EX_RequestUnauthorized, TelnoVan.TelnoVan.LogLevel.DESCRIPTION, String.Empty)

            Dim Company As String = TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "pw-company") & ""
            If Company.IsEmpty Then Throw WSDescException.MissingHeader("pw-company")

            PWLogin = Utility.CaricaLoginWebConfigDaAzienda(Global.System.Configuration.ConfigurationManager.AppSettings, Company)
            Utility = New TelnoVan.TelnoVan(PWLogin)

            ODBC_ConnAzienda.ConnectionString = PWLogin.DBAziendaString
            ODBC_ConnAzienda.Open()


            Dim FnEtich As New PWKernel.FunzioniEtichette(PWLogin)
            Dim FnStampe As New PWKernel.FunzioniStampe(PWLogin)

            Dim ris As New List(Of PrintableDocument)()
            Dim risStampa As ArrayList = FnStampe.RecuperaDocumentiDaStampare(ODBC_ConnAzienda, "", MaxItems, "", Queue)
            If risStampa Is Nothing Then Throw WSDescException.GenericError("Recupera Documenti Da Stampare", Queue)
            For Each Doc As PWKernel.FunzioniStampe.DocumentoDaStampare In risStampa
                ' A queued document without a printer is skipped and is not reported as an error.
                If Doc.Stampante.IsEmpty Then
                    Continue For
                End If


                ' The inner Try isolates each document. A missing configuration, page format or
                ' label is logged, and only that document is dropped. The response stays 200 with
                ' the remaining documents.
                Try
                    Dim CfgStampa As New PWKernel.FunzioniStampe.ConfigurazioneStampa()
                    Dim Formato As New PWKernel.FunzioniStampe.FormatoFoglio()
                    ' Only a positive KConfEtich loads a print configuration. That configuration
                    ' must exist and must name a page format that also exists.
                    If Doc.KConfEtich > 0 Then
                        CfgStampa = FnStampe.RecuperaConfigurazioneDaChiave(ODBC_ConnAzienda, Doc.KConfEtich)
                        If CfgStampa.Chiave <= 0 Then Throw New WSDescException(HttpStatusCode.NotFound, "er_RecuperaConfigurazioneDaChiave_{0}", "Label configuration not found {0}", Doc.KConfEtich)

                        If CfgStampa.Formato.IsEmpty Then Throw WSDescException.GenericError("er_Formato_{0}", CfgStampa.Chiave)
                        Formato = FnStampe.RecuperaFormatoFoglio(ODBC_ConnAzienda, (CfgStampa.Formato & "").Trim())
                        If Formato.Codice.IsEmpty Then Throw New WSDescException(HttpStatusCode.NotFound, "er_RecuperaFormatoFoglio_{0}", "Page size not found {0}", CfgStampa.Formato)
                    End If

                    ' The label lookup checks that the label exists. A missing label drops the
                    ' document, but no label data goes into the result.
                    Dim Etich As New PWKernel.FunzioniEtichette.Etichetta()
                    If Doc.KEtich > 0 Then
                        Etich = FnEtich.RecuperaEtichetta(ODBC_ConnAzienda, Doc.KEtich)
                        If Etich.Chiave <= 0 Then Throw New WSDescException(HttpStatusCode.NotFound, "er_RecuperaEtichetta_{0}", "Label not found {0}", Doc.KEtich)
                    End If

                    ' A configuration loaded above always has Chiave > 0 (enforced by the check
                    ' after loading), so its Copie is used. Otherwise Copies is 1.
                    ris.Add(New PrintableDocument With {.Key = Doc.Chiave, .Printer = Doc.Stampante, .Copies = If(CfgStampa.Chiave > 0, CfgStampa.Copie, 1)})
                Catch ex As Exception
                    Log(ex)
                End Try
            Next
            ODBC_ConnAzienda.Close()

            ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK
            Return New GetResult(Of List(Of PrintableDocument))(ris, "")
        Catch ex As Exception
            Log(ex)
            ctx.OutgoingResponse.StatusCode = ex.StatusCode
            Return New GetResult(Of List(Of PrintableDocument))(Nothing, ex.Description)
        Finally
            If ODBC_ConnAzienda.State <> ConnectionState.Closed Then ODBC_ConnAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' GetPrintingDocument
    ''' </summary>
    Public Function GetPrintingDocument(Id As String) As Stream Implements ISpooler.GetPrintingDocument
        ' Returns the raw content of one queued document, or Nothing with the error status set. It
        ' needs two connections: the company database for the queue record and the document
        ' properties, and the archive database for the stored file content.
        Dim ODBC_ConnAzienda As OdbcConnection = New OdbcConnection()
        Dim ODBC_ConnDoc As OdbcConnection = New OdbcConnection()
        Try
            Dim Authorization As String = TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "Authorization") & ""
            If TelnoVanWS.TelnoVanWS.CheckAuthentication(TelnoVanWS.TelnoVanWS.AuthSchema.basic, Authorization) = False Then Throw New WSDescException(HttpStatusCode.Unauthorized, "Autorizzazione applicazione non valida", Generic.EX_RequestUnauthorized, TelnoVan.TelnoVan.LogLevel.DESCRIPTION, String.Empty)

            Dim Company As String = TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "pw-company") & ""
            If Company.IsEmpty Then Throw WSDescException.MissingHeader("pw-company")

            PWLogin = Utility.CaricaLoginWebConfigDaAzienda(Global.System.Configuration.ConfigurationManager.AppSettings, Company)
            Utility = New TelnoVan.TelnoVan(PWLogin)

            ODBC_ConnAzienda.ConnectionString = PWLogin.DBAziendaString
            ODBC_ConnAzienda.Open()
            ODBC_ConnDoc.ConnectionString = PWLogin.DBArchivioString
            ODBC_ConnDoc.Open()

            Dim FnDocumentale As New PWKernel.FunzioniDocumentale(PWLogin)
            Dim FnStampe As New PWKernel.FunzioniStampe(PWLogin)

            Dim Doc As PWKernel.FunzioniStampe.DocumentoDaStampare = FnStampe.RecuperaDocumentoDaStampare(ODBC_ConnAzienda, Id)
            If Doc.Chiave <= 0 Then Throw New WSDescException(HttpStatusCode.NotFound, "er_RecuperaDocumentoDaStampare_{0}", "Queued document not found {0}", Id)

            Dim FileName As String = ""
            Dim DocStream As New MemoryStream()
            ' A non-empty PercorsoDocumento means the file is read from disk, and its name comes
            ' from the path. Otherwise the document is fetched from the document archive by
            ' CodiceDoc.
            If Doc.PercorsoDocumento.IsNotEmpty Then
                ' Docuemnto fisico su disco 
                If Not File.Exists(Doc.PercorsoDocumento) Then Throw New WSDescException(HttpStatusCode.NotFound, "er_FilePathNotExists_{0}", "File path not found", Doc.PercorsoDocumento)

                Dim FInfo As New FileInfo(Doc.PercorsoDocumento)
                FileName = FInfo.Name
                Using ReaderStream As New FileStream(Doc.PercorsoDocumento, FileMode.Open, FileAccess.Read)
                    ReaderStream.CopyTo(DocStream)
                End Using
                ' Rewinds the stream after the copy so that the read loop below starts at the
                ' first byte.
                DocStream.Position = 0
            Else
                ' Documento nell'archivio documenti 
                Dim pDoc As PWKernel.FunzioniDocumentale.DocumentProperty = FnDocumentale.ProprietaDocumento(ODBC_ConnAzienda, Doc.CodiceDoc)
                ' The archive needs both a property record with a positive Codice and a
                ' confirmation from Exists before the content is fetched. Each missing piece gives
                ' a 404.
                If pDoc.Codice <= 0 Then Throw New WSDescException(HttpStatusCode.NotFound, "er_ProprietaDocumento_{0}", "Document not found {0}", Doc.CodiceDoc)

                If Not pDoc.Exists(PWLogin) Then Throw New WSDescException(HttpStatusCode.NotFound, "er_FileNotExists_{0}", "File not found", pDoc.Codice)

                ' FileName is passed to the archive call and is later used for the MIME type and
                ' the content-disposition name.
                DocStream = FnDocumentale.RecuperaFileStream(ODBC_ConnDoc, pDoc, FileName)
                If DocStream Is Nothing Then Throw New Exception("er_RecuperaFileStream_" & pDoc.Codice)
            End If

            ODBC_ConnAzienda.Close()
            ODBC_ConnDoc.Close()

            ' Content-Length comes from the stream length, and Content-Type is mapped from the
            ' file name's extension.
            ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK
            ctx.OutgoingResponse.ContentLength = DocStream.Length
            ctx.OutgoingResponse.ContentType = System.Web.MimeMapping.GetMimeMapping(FileName)
            ctx.OutgoingResponse.Headers.Add("content-disposition", "inline;filename=" & FileName)
            ' The buffer is sized to the stream length. Each Read fills from StartOffset, and the
            ' loop ends when Read returns 0. For a 10-byte stream, the first Read returns 10 and
            ' the next asks for 0 bytes and returns 0. CInt limits the sizes to what an Int32 can
            ' hold.
            Dim FileBytes As Byte() = New Byte(CInt(DocStream.Length) - 1) {}
            Dim StartOffset As Long = 0
            Dim bufferSize As Long = 1
            While (bufferSize > 0)
                bufferSize = DocStream.Read(FileBytes, CInt(StartOffset), CInt(DocStream.Length - StartOffset))
                StartOffset += bufferSize
            End While
            DocStream.Close()
            ' The result is a fresh stream over the copied bytes, independent of the stream just
            ' closed.
            Return New MemoryStream(FileBytes)
        Catch ex As Exception
            Log(ex)
            ctx.OutgoingResponse.StatusCode = ex.StatusCode
            Return Nothing
        Finally
            If ODBC_ConnAzienda.State <> ConnectionState.Closed Then ODBC_ConnAzienda.Close()
            If ODBC_ConnDoc.State <> ConnectionState.Closed Then ODBC_ConnDoc.Close()
        End Try
    End Function

    ''' <summary>
    ''' Rimuove il documento dalla coda 
    ''' </summary>
    ''' <param name="Id">Codice documento</param>
    Public Function RemovePrintingDocument(Id As String) As GetResult(Of Boolean) Implements ISpooler.RemovePrintingDocument
        ' Looks up and deletes the queued document inside one transaction. The transaction commits
        ' only when both steps succeed, and any exception rolls it back.
        Dim ODBC_ConnAzienda As OdbcConnection = New OdbcConnection()
        Dim TransAzienda As OdbcTransaction = Nothing
        Try
            Dim Authorization As String = TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "Authorization") & ""
            If TelnoVanWS.TelnoVanWS.CheckAuthentication(TelnoVanWS.TelnoVanWS.AuthSchema.basic, Authorization) = False Then Throw New WSDescException(HttpStatusCode.Unauthorized, "Autorizzazione applicazione non valida", Generic.EX_RequestUnauthorized, TelnoVan.TelnoVan.LogLevel.DESCRIPTION, String.Empty)

            Dim Company As String = TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "pw-company") & ""
            If Company.IsEmpty Then Throw WSDescException.MissingHeader("pw-company")

            PWLogin = Utility.CaricaLoginWebConfigDaAzienda(Global.System.Configuration.ConfigurationManager.AppSettings, Company)
            Utility = New TelnoVan.TelnoVan(PWLogin)

            Dim FnStampe As New PWKernel.FunzioniStampe(PWLogin)

            ODBC_ConnAzienda.ConnectionString = PWLogin.DBAziendaString
            ODBC_ConnAzienda.Open()
            ' The lookup receives the transaction, so the read and the delete run in the same unit
            ' of work.
            TransAzienda = ODBC_ConnAzienda.BeginTransaction()


            Dim Doc As PWKernel.FunzioniStampe.DocumentoDaStampare = FnStampe.RecuperaDocumentoDaStampare(ODBC_ConnAzienda, TransAzienda, Id)
            If Doc.Chiave <= 0 Then Throw New WSDescException(HttpStatusCode.NotFound, "er_RecuperaDocumentoDaStampare_{0}", "Queued document not found {0}", Id)
            ' The kernel returns False when the delete fails. That becomes a generic error, which
            ' rolls the transaction back.
            If Not FnStampe.EliminaDocumentoDaStampare(ODBC_ConnAzienda, TransAzienda, Doc.Chiave) Then Throw WSDescException.GenericError("er_EliminaDocumentoDaStampare_{0}", Doc.Chiave)


            TransAzienda.Commit()
            ODBC_ConnAzienda.Close()

            Return New GetResult(Of Boolean)(True, "")
        Catch ex As Exception
            Log(ex)
            ' TransAzienda is still Nothing when the exception came before BeginTransaction, for
            ' example on authentication, a missing header or a failed Open. In that case there is
            ' nothing to roll back.
            If TransAzienda IsNot Nothing Then TransAzienda.Rollback()
            ctx.OutgoingResponse.StatusCode = ex.StatusCode
            Return New GetResult(Of Boolean)(False, ex.Description)
        Finally
            If ODBC_ConnAzienda.State <> ConnectionState.Closed Then ODBC_ConnAzienda.Close()
        End Try
    End Function
#End Region

End Class
