' Serves activity reports ("rapportini") over a WCF web service: the PDF of a report, the report
' options, the customer of a project, and a report's attachments as a list or as a single file.
' Every operation follows the same order. It intercepts the request, opens the WS database,
' validates the request against it, builds Utility from Login, opens the company database (and the
' archive database where files are read), and closes every connection it opened in Finally.
' Failures are caught in each method, logged, and turned into a status code plus a description in
' the response body.
Imports System
Imports System.Net
Imports System.Text
Imports System.Security.Cryptography
Imports System.Data.Odbc
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.ServiceModel.Activation
Imports TelnoVanWS.ActivityReport
Imports System.Web
Imports System.IO
Imports System.Drawing
Imports System.Math
Imports TelnoVanWS.ComplaintPortal
Imports TelnoVanWS.HumanResources
Imports TelnoVanWS.PegasoMobile
Imports TelnoVanWS
Imports PWKernel
Imports TelnoVan.Extensions

Partial Public Class PegasoMobile
    Implements IHumanResourcesAPI, IPegasoMobile, TelnoVanWS.ActivityReport.IActivityReport, ICommercialComplaintsAPI


#Region "Member"

#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Returns the report PDF identified by key as an inline stream. It prefers a stored document
    ''' of type "RAPP" and otherwise generates the PDF on the fly. Access is checked against the
    ''' user's linked HR employee unless the UTENTEPRIVILEGI function flag is set.
    ''' </summary>
    Public Function GetPDF(key As String) As Stream

        Dim ConnWS As New OdbcConnection
        Dim ConnAzienda As New OdbcConnection
        Dim Transaction As OdbcTransaction = Nothing
        Dim ConnArchivio As New OdbcConnection
        ' Login and Utility are instance state changed below (DipendenteHR is assigned, Utility is
        ' rebuilt), so they are saved here and put back in Finally.
        Dim LoginBackup As TelnoVan.TelnoVan.StrutturaLogin = Me.Login
        Dim UtilityBackup As TelnoVan.TelnoVan = Me.Utility
        Try

            ' Runs before any database work, so the request is handled even when a later step
            ' fails.
            FunzioniWS.InterceptRequest(Me.ctx)
            ConnWS.ConnectionString = Me.Login.DBString
            ConnWS.Open()

            Me.Utility = New TelnoVan.TelnoVan(Me.Login)

            ' Validation runs on the WS connection before Login's company and archive connection
            ' strings are used below.
            Dim ResProgressive = FunzioniWS.ValidaRequest(ConnWS, Me.ctx, Me.Login)

            ' Utility is built again after ValidaRequest, so it is constructed from Login as it
            ' stands once validation has run.
            Me.Utility = New TelnoVan.TelnoVan(Me.Login)
            ConnAzienda.ConnectionString = Me.Login.DBAziendaString
            ConnAzienda.Open()

            ConnArchivio.ConnectionString = Me.Login.DBArchivioString
            ConnArchivio.Open()

            Dim FuncKernel As New FunzioniPegasoWeb(Me.Login)
            Dim FuncDoc As New FunzioniDocumentale(Me.Login)
            Dim FuncRapportini As New FunzioniRapportini(Me.Login)
            Dim FuncElementi As New FunzioniElementi(Me.Login)
            Dim FuncHR As New FunzioniHR(Me.Login)
            ' Function flags and parameters of the "GestioneRapportini" area are read from the WS
            ' database. They drive the access check and are passed to PWReport if the PDF has to
            ' be generated.
            Dim dicRapportiniFunz As Dictionary(Of String, String) = Me.Utility.GetFunctions(ConnWS, "GestioneRapportini", "", True, False)
            Dim dicRapportiniParam As Dictionary(Of String, String) = Me.Utility.GetParameters(ConnWS, "GestioneRapportini", "", True)

            ' key arrives as a string. "0" or "-3" gives 400 BadRequest, while a non-numeric value
            ' fails in CDbl and goes to the Catch. A key such as "12" passes and is converted to
            ' 12 for the header lookup.
            If (CDbl(key) <= 0) Then
                Throw WSDescException.NoLog(HttpStatusCode.BadRequest, "Invalid report key {0}", key)
            End If

            Dim Rapportino As FunzioniRapportini.TestataRapportino = FuncRapportini.RecuperaTestataRapportino(ConnAzienda, CInt(key), False)

            'Prelevo l'utente HR loggato
            Dim lDipendenteHR As ArrayList = FuncKernel.RecuperaElementiLegatiAUtente(ConnWS, Me.Login.Azienda, Me.Login.Utente, FunzioniPegasoWeb.TipoEleCollegato.Dipendente)
            ' Only the first employee linked to the user is kept. Appending "" turns a Nothing
            ' entry into an empty string instead of failing in CStr.
            If (Not lDipendenteHR Is Nothing AndAlso lDipendenteHR.Count > 0) Then
                Me.Login.DipendenteHR = CStr(lDipendenteHR(0) & "")
            End If

            ' Without the UTENTEPRIVILEGI flag (it defaults to False when missing), the user may
            ' view only reports they created or reports created by someone in their subordinate
            ' tree.
            If (Not dicRapportiniFunz.GetFlag("UTENTEPRIVILEGI", False)) Then

                'Controlli accesso in visualizzazione sui dipendenti collegati
                '-------------------------------------------------------------

                Dim pDipendenteHR As String = Me.Login.DipendenteHR.Split(CChar(",")).FirstOrDefault
                If (pDipendenteHR.IsEmpty) Then
                    Throw WSDescException.NoLog(HttpStatusCode.Unauthorized, "Non autorizzato a visualizzare questo report")
                End If

                ' The creator of the report always passes. The subordinate check runs only for
                ' other users.
                If (Me.Login.Utente <> Rapportino.UtenteCreazione) Then
                    Dim lSottoposti As ArrayList = FuncHR.RecuperaAlberoCompletoDipendentiSottopostiDaResponsabile(ConnAzienda, Trim(pDipendenteHR))
                    If (lSottoposti Is Nothing) Then
                        ' A Nothing tree is a lookup failure rather than "no subordinates", so it
                        ' becomes a generic error instead of a 401.
                        Throw New Exception("er_RecuperaAlberoCompletoDipendentiSottopostiDaResponsabile_" & Trim(pDipendenteHR))
                    End If
                    Dim lDipendentiCreatore As ArrayList = FuncKernel.RecuperaElementiLegatiAUtente(ConnWS, Me.Login.Azienda, Rapportino.UtenteCreazione, FunzioniPegasoWeb.TipoEleCollegato.Dipendente)
                    Dim bSottoposto As Boolean = False
                    If (Not lDipendentiCreatore Is Nothing) Then
                        ' The report is visible if any employee linked to the creator appears in
                        ' the manager's subordinate list. Both the raw and the trimmed code are
                        ' tried, so padded codes still match.
                        For Each objDipendente As Object In lDipendentiCreatore
                            Dim pDipendenteCreatore As String = CStr(objDipendente & "")
                            If (Not pDipendenteCreatore.IsEmpty AndAlso (lSottoposti.Contains(pDipendenteCreatore) OrElse lSottoposti.Contains(Trim(pDipendenteCreatore)))) Then
                                bSottoposto = True
                                Exit For
                            End If
                        Next
                    End If
                    If (Not bSottoposto) Then
                        Throw WSDescException.NoLog(HttpStatusCode.Unauthorized, "Non autorizzato a visualizzare questo report")
                    End If

                End If
            End If

            ' FileName is filled by whichever branch supplies the file. It later sets both the
            ' MIME type and the content-disposition name.
            Dim FileName As String = ""
            Dim stream As New MemoryStream()

            ' An already archived document of type "RAPP" for this report is used when present. A
            ' Codice of 0 or less means none exists and the PDF is generated instead.
            Dim objDocument As PWKernel.FunzioniDocumentale.DocumentProperty = FuncDoc.PrelevaDocumentoDaChiaveDoc(ConnAzienda, Rapportino.Chiave, "RAPP")

            If objDocument.Codice > 0 Then
                ' A document record whose file is missing is an error, not a reason to fall back
                ' to generation.
                If Not objDocument.Exists(Me.Login) Then
                    Throw WSDescException.GenericError("Report PDF Rapp non trovato {0}", Rapportino.Chiave)
                End If
                ' The file is read from the archive database. FileName is passed in so the stored
                ' name can be used for the response headers.
                stream = FuncDoc.RecuperaFileStream(ConnArchivio, objDocument, FileName)
                If stream Is Nothing Then
                    Throw WSDescException.GenericError("er RecuperaFileStream " & objDocument.Codice)
                End If

            Else
                ' Generation receives the same function and parameter dictionaries read above. The
                ' customer's language and country are looked up for the print.
                Dim Report As New PWReport.PWReport(Me.Login, dicRapportiniFunz, dicRapportiniParam)
                'Recupero testata report e Cliente
                Dim Cliente As FunzioniElementi.AnagraficaElementi = FuncElementi.PrelevaAnagraficaElementi(Rapportino.Cliente, FunzioniElementi.ModalitaRecuperoindirizzi.Nessuno, False, False, False, False, False)

                ' GeneraPDF returns the path of the written file. An empty or blank path means
                ' generation failed. The file name is built from the report number after it is
                ' passed through ValidateString.
                Dim PDFRapportino As String = Report.GeneraPDF(PWReport.PWReport.TipoStampa.Rapportino, "Rapportino", Cliente.Lingua, Cliente.Nazione, Rapportino.Chiave, "Rapportino_" & Me.Utility.ValidateString(Rapportino.Numero, TelnoVan.TelnoVan.MatchType.All), False, Nothing, "", "")
                If (Not String.Empty = Trim(PDFRapportino)) Then
                    Dim pInfoFile As New FileInfo(PDFRapportino)
                    FileName = pInfoFile.Name

                    ' The generated file is copied into memory and rewound, then deleted from
                    ' disk. Nothing remains on the file system once the response is built.
                    Dim stream1 As FileStream = File.Open(PDFRapportino, FileMode.Open)
                    stream1.CopyTo(stream)
                    stream.Position = 0
                    stream1.Close()

                    File.Delete(PDFRapportino)
                Else
                    Throw New Exception("er_GeneraPDF_Rapportino_" & Rapportino.Chiave)
                End If

            End If

            ' The WS and company connections are closed before the response is written. The
            ' archive connection is left to Finally.
            ConnWS.Close()
            ConnAzienda.Close()

            'Output parameters
            Me.ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK
            ' MimeMapping resolves the type from the file extension; for example,
            ' "Rapportino_5.pdf" gives application/pdf. Inline disposition lets a browser show the
            ' file instead of downloading it.
            Me.ctx.OutgoingResponse.ContentType = MimeMapping.GetMimeMapping(FileName)
            Me.ctx.OutgoingResponse.Headers.Add("content-disposition", "inline;filename=" & FileName)
            Dim myLen As Long = stream.Length
            Me.ctx.OutgoingResponse.ContentLength = myLen
            Dim readByte As Long
            ' The memory stream is copied into a byte array by reading repeatedly until Read
            ' returns 0. Each pass advances posStart by the bytes actually read.
            Dim FileBytes(myLen) As Byte
            Dim posStart As Long = 0, numBytesToRead As Long = 1
            While numBytesToRead > 0
                readByte = stream.Read(FileBytes, posStart, myLen - posStart)
                numBytesToRead = readByte
                posStart += readByte
            End While

            stream.Close()
            Return New IO.MemoryStream(FileBytes)

        Catch ex As Exception
            ' Content type and disposition are reset because they may already have been set for a
            ' file before the failure. The body becomes the plain-text error description.
            Me.Log(ex)
            Me.ctx.OutgoingResponse.ContentType = "text/plain"
            Me.ctx.OutgoingResponse.Headers.Remove("content-disposition")

            If Transaction IsNot Nothing Then
                Transaction.Rollback()
            End If
            ' Status code and description come from the exception. WSDescException instances carry
            ' the code chosen where they were thrown.
            Me.ctx.OutgoingResponse.StatusCode = ex.StatusCode
            Return New IO.MemoryStream(Encoding.UTF8.GetBytes(ex.Description))

        Finally
            If (ConnWS.State <> ConnectionState.Closed) Then
                ConnWS.Close()
            End If
            If (ConnAzienda.State <> ConnectionState.Closed) Then
                ConnAzienda.Close()
            End If
            If (ConnArchivio.State <> ConnectionState.Closed) Then
                ConnArchivio.Close()
            End If
            ' Restores the Login and Utility saved at entry on every path, including failures, so
            ' the changes made here are not kept afterwards.
            Me.Login = LoginBackup
            Me.Utility = UtilityBackup
        End Try
    End Function

#End Region

#Region "IActivityReport"

    ''' <summary>
    ''' Returns the options for activity reports. They are built from the "GestioneRapportini"
    ''' functions and parameters with the WS and company connections still open, since both
    ''' connections close in Finally right after the return.
    ''' </summary>
    Public Function GetActReportOptions() As GetResult(Of ActivityReportOptions) Implements IActivityReport.GetActReportOptions
        Dim ConnAzienda As New OdbcConnection
        Dim ConnWS As New OdbcConnection
        Try
            FunzioniWS.InterceptRequest(Me.ctx)
            ConnWS.ConnectionString = Me.Login.DBString
            ConnWS.Open()
            Dim ResProgressive = FunzioniWS.ValidaRequest(ConnWS, Me.ctx, Me.Login)

            Me.Utility = New TelnoVan.TelnoVan(Me.Login)
            ConnAzienda.ConnectionString = Me.Login.DBAziendaString
            ConnAzienda.Open()

            Dim dicRapportiniFunz As Dictionary(Of String, String) = Me.Utility.GetFunctions(ConnWS, "GestioneRapportini", "", True, False)
            Dim dicRapportiniParam As Dictionary(Of String, String) = Me.Utility.GetParameters(ConnWS, "GestioneRapportini", "", True)
            Dim FuncHR As New FunzioniHR(Me.Login)
            Dim FuncRapportini As New FunzioniRapportini(Me.Login)
            Dim FuncKernel As New FunzioniPegasoWeb(Me.Login)

            Dim options = New ActivityReportOptions(ConnWS, Me.Login, ConnAzienda, dicRapportiniParam, dicRapportiniFunz, FuncKernel)
            ' The empty second argument carries no error. On failure the Catch returns Nothing
            ' with the description instead.
            Return New GetResult(Of ActivityReportOptions)(options, "")

        Catch ex As Exception
            Me.Log(ex)
            Me.ctx.OutgoingResponse.StatusCode = ex.StatusCode
            Return New GetResult(Of ActivityReportOptions)(Nothing, ex.Description)
        Finally
            If (ConnAzienda.State <> ConnectionState.Closed) Then
                ConnAzienda.Close()
            End If
            If (ConnWS.State <> ConnectionState.Closed) Then
                ConnWS.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns the customer linked to a project (ticket) as a code and company-name pair. An empty
    ''' value is returned when the ticket has no element or the element is not of type "CLIENTE".
    ''' </summary>
    Public Function GetProjectCustomer(StrProjectKey As String) As GetResult(Of GenericCodeValue(Of String)) Implements IActivityReport.GetProjectCustomer
        Dim ConnAzienda As New OdbcConnection
        Dim ConnWS As New OdbcConnection
        Try
            FunzioniWS.InterceptRequest(Me.ctx)

            Dim projectKey As Integer = 0
            ' The key is parsed before any connection is opened. Non-numeric, zero or negative
            ' values get 400 without touching the database.
            If Not Integer.TryParse(StrProjectKey, projectKey) OrElse projectKey <= 0 Then
                Throw WSDescException.NoLog(HttpStatusCode.BadRequest, "Report id not provided", projectKey)
            End If

            ConnWS.ConnectionString = Me.Login.DBString
            ConnWS.Open()
            Dim ResProgressive = FunzioniWS.ValidaRequest(ConnWS, Me.ctx, Me.Login)

            Me.Utility = New TelnoVan.TelnoVan(Me.Login)
            ConnAzienda.ConnectionString = Me.Login.DBAziendaString
            ConnAzienda.Open()

            Dim FuncTicket As New FunzioniTicket(Me.Login, Nothing)
            Dim Ticket As PWKernel.FunzioniTicket.Ticket = FuncTicket.RecuperaTicket(ConnAzienda, projectKey)
            ' A ticket key of 0 or less marks a ticket that was not found. It is treated as an
            ' error, not as "no customer".
            If (Ticket.Chiave <= 0) Then
                Throw WSDescException.GenericError("er RecuperaTicket {0}", projectKey)
            End If

            ' A ticket without an element is a valid case and yields an empty pair, not an error.
            If (Ticket.CodiceElemento.IsEmpty) Then
                Return New GetResult(Of GenericCodeValue(Of String))(CType(GenericCodeValue(Of String).Empty, GenericCodeValue(Of String)), "")
            End If

            Dim FuncElementi As New FunzioniElementi(Me.Login)
            Dim Elemento As FunzioniElementi.AnagraficaElementi = FuncElementi.PrelevaAnagraficaElementi(Ticket.CodiceElemento, FunzioniElementi.ModalitaRecuperoindirizzi.Nessuno, False, False, False, False, False)
            If (Elemento.Codice.IsEmpty) Then
                Throw WSDescException.GenericError("er PrelevaAnagraficaElementi {0}", Ticket.CodiceElemento)
            End If

            ' Only elements of type "CLIENTE" count as customers. Any other type gives the same
            ' empty pair as a ticket with no element.
            If (Elemento.Tipo <> "CLIENTE") Then
                Return New GetResult(Of GenericCodeValue(Of String))(CType(GenericCodeValue(Of String).Empty, GenericCodeValue(Of String)), "")
            End If

            Return New GetResult(Of GenericCodeValue(Of String))(New GenericCodeValue(Of String)(Elemento.Codice, Elemento.RagioneSociale), "")

        Catch ex As Exception
            Me.Log(ex)
            Me.ctx.OutgoingResponse.StatusCode = ex.StatusCode
            Return New GetResult(Of GenericCodeValue(Of String))(Nothing, ex.Description)
        Finally
            If (ConnAzienda.State <> ConnectionState.Closed) Then
                ConnAzienda.Close()
            End If
            If (ConnWS.State <> ConnectionState.Closed) Then
                ConnWS.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Lists the attachments of a report. Each has its document-group description and MIME type,
    ''' plus a base64 thumbnail for images. The caller must hold the Modify action on the report.
    ''' </summary>
    Public Function GetReportAttachments(StrReportKey As String) As GetResult(Of List(Of AllegatoRapportino)) Implements IActivityReport.GetReportAttachments
        Dim ConnAzienda As New OdbcConnection
        Dim ConnWS As New OdbcConnection
        Try
            FunzioniWS.InterceptRequest(Me.ctx)

            Dim reportKey As Integer = 0
            If Not Integer.TryParse(StrReportKey, reportKey) OrElse reportKey <= 0 Then
                Throw WSDescException.NoLog(HttpStatusCode.BadRequest, "Report id not provided", reportKey)
            End If

            ConnWS.ConnectionString = Me.Login.DBString
            ConnWS.Open()
            Dim ResProgressive = FunzioniWS.ValidaRequest(ConnWS, Me.ctx, Me.Login)

            Me.Utility = New TelnoVan.TelnoVan(Me.Login)
            ConnAzienda.ConnectionString = Me.Login.DBAziendaString
            ConnAzienda.Open()

            Dim FuncRapportini As New FunzioniRapportini(Me.Login)
            Dim FuncKernel As New FunzioniPegasoWeb(Me.Login)
            Dim FuncHR As New FunzioniHR(Me.Login)
            Dim FuncDocumentale As New FunzioniDocumentale(Me.Login)

            Dim dicRapportiniFunz As Dictionary(Of String, String) = Me.Utility.GetFunctions(ConnWS, "GestioneRapportini", "", True, False)
            Dim dicRapportiniParam As Dictionary(Of String, String) = Me.Utility.GetParameters(ConnWS, "GestioneRapportini", "", True)
            ' The UTENTEPRIVILEGI flag and whether PARAMETROPRINC equals "PROJECT" (compared
            ' trimmed and case-insensitively) are passed to RecuperaAzioniRapportino, which
            ' decides the allowed actions.
            Dim flagAccessoASoloMio As Boolean = dicRapportiniFunz.GetFlag("UTENTEPRIVILEGI", False)
            Dim parPrincProject As Boolean = dicRapportiniParam.ContainsKey("PARAMETROPRINC") AndAlso dicRapportiniParam.Item("PARAMETROPRINC").Trim.ToUpper = "PROJECT"

            Dim Rapportino As PWKernel.FunzioniRapportini.TestataRapportino =
                FuncRapportini.RecuperaTestataRapportino(ConnAzienda, reportKey, True)
            ' The allowed actions depend on the report header, the current user and that user's HR
            ' employee. Without the Modify flag the request ends with 403.
            Dim azioniRapportino As PWKernel.FunzioniRapportini.AzioniRapportino =
                FuncRapportini.RecuperaAzioniRapportino(ConnWS, ConnAzienda, FuncHR, FuncKernel, Rapportino, Me.Login.Utente, Me.Login.DipendenteHR, Nothing, flagAccessoASoloMio, parPrincProject)
            If (Not azioniRapportino.HasFlag(PWKernel.FunzioniRapportini.AzioniRapportino.Modify)) Then
                Throw WSDescException.NoLog(HttpStatusCode.Forbidden, "Non autorizzato a modificare il rapportino")
            End If

            Dim TipiGruppiDoc As New Dictionary(Of String, PWKernel.FunzioniDocumentale.TipoGruppoDoc)()
            Dim ReportAttachments As New List(Of AllegatoRapportino)()
            ' Documents missing from the document table stop the whole listing with an error.
            ' Documents whose file no longer exists are skipped silently further down.
            Dim ArrAttachments As ArrayList = FuncRapportini.RecuperaAllegatiRapportino(ConnAzienda, reportKey, Nothing)

            For Each objAllegato As PWKernel.FunzioniRapportini.AllegatoRapportino In ArrAttachments
                Dim objDocument As PWKernel.FunzioniDocumentale.DocumentProperty = FuncDocumentale.ProprietaDocumento(ConnAzienda, objAllegato.CodiceDocumento)
                If (objDocument.Codice <= 0) Then
                    Throw WSDescException.GenericError("er ProprietaDocumento {0}", objAllegato.CodiceDocumento)
                End If
                Dim TipoDoc As New PWKernel.FunzioniDocumentale.TipoGruppoDoc
                ' TipiGruppiDoc is consulted first. Otherwise the group type is loaded from the
                ' company database, and a type with no code is an error.
                If (Not TipiGruppiDoc.TryGetValue(objDocument.TipoDocumento, TipoDoc)) Then
                    TipoDoc = FuncDocumentale.RecuperaTipoGruppoDoc(ConnAzienda, objDocument.TipoDocumento, True)
                    If (String.IsNullOrEmpty(TipoDoc.Codice)) Then
                        Throw WSDescException.GenericError("er RecuperaTipoGruppoDoc {0}", objDocument.TipoDocumento)
                    End If
                End If

                If objDocument.Exists(Me.Login) Then
                    Dim FileName As String = ""
                    Dim thumbnailBase64 As String = Nothing
                    ' recupero file - vedi SalvaFileDocumento
                    Dim Stream As MemoryStream = FuncDocumentale.RecuperaFileStream(objDocument, FileName)
                    If Stream Is Nothing Then
                        Throw New Exception("er_RecuperaFileStream_" & FileName)
                    End If

                    Dim myMimeType As String = MimeMapping.GetMimeMapping(FileName)
                    ' file convertito base 64
                    If (myMimeType.IndexOf("image/") <> -1) Then
                        Using original As New Bitmap(Stream)

                            ' The format is captured before NormilizeImage is called, so the
                            ' thumbnail is saved in the format the file was read in.
                            Dim originalFormat As Imaging.ImageFormat = original.RawFormat
                            NormilizeImage(original)
                            ' orientation is width divided by height, and the longer side is
                            ' scaled to 120 pixels. A 240x120 image gives 2, so 120 wide and 60
                            ' tall. A 120x240 image gives 0.5, so 60 wide and 120 tall. A square
                            ' gives 120x120.
                            Dim orientation As Decimal = CDec(original.Size.Width / original.Size.Height)
                            Dim actionHeight As Integer = 0
                            Dim actionWidth As Integer = 0
                            Dim actionSize As Integer = 120
                            If orientation = 1 Then
                                actionHeight = actionSize
                                actionWidth = actionSize
                            ElseIf orientation > 1 Then
                                actionHeight = actionSize
                                actionWidth = Math.Ceiling(actionSize / orientation)
                            Else
                                actionWidth = actionSize
                                actionHeight = Math.Ceiling(actionSize * orientation)
                            End If


                            ' GetThumbnailImage takes width first, so actionHeight is passed as
                            ' the width. The abort callback always returns False and no callback
                            ' data is given.
                            Dim thumbnail As Image =
                                original.GetThumbnailImage(actionHeight, actionWidth,
                                                      Function() False, IntPtr.Zero)

                            Using m As New System.IO.MemoryStream
                                thumbnail.Save(m, originalFormat)
                                thumbnailBase64 = Convert.ToBase64String(m.ToArray)
                            End Using

                        End Using
                    End If

                    ' Each attachment is wrapped with both connections, Login, new kernel and HR
                    ' helpers, and the report actions, so AllegatoRapportino can work out
                    ' per-attachment details itself.
                    ReportAttachments.Add(New AllegatoRapportino(ConnAzienda, ConnWS, Me.Login, New PWKernel.FunzioniPegasoWeb(Me.Login), New PWKernel.FunzioniHR(Me.Login), objAllegato, objDocument, TipoDoc.Descrizione, myMimeType, thumbnailBase64, azioniRapportino))
                End If
            Next


            Return New GetResult(Of List(Of AllegatoRapportino))(ReportAttachments, "")

        Catch ex As Exception
            Me.Log(ex)
            Me.ctx.OutgoingResponse.StatusCode = ex.StatusCode
            Return New GetResult(Of List(Of AllegatoRapportino))(Nothing, ex.Description)
        Finally
            If (ConnAzienda.State <> ConnectionState.Closed) Then
                ConnAzienda.Close()
            End If
            If (ConnWS.State <> ConnectionState.Closed) Then
                ConnWS.Close()
            End If
        End Try
    End Function


    ''' <summary>
    ''' Streams a single attachment file of a report inline. Both keys must be positive integers,
    ''' the caller must hold Modify on the report, and the attachment must belong to that report.
    ''' </summary>
    Public Function GetReportAttachment(StrReportKey As String, StrKey As String) As Stream Implements IActivityReport.GetReportAttachment
        Dim ConnAzienda As New OdbcConnection
        Dim ConnArchivio As New OdbcConnection
        Dim ConnWS As New OdbcConnection
        Try
            FunzioniWS.InterceptRequest(Me.ctx)

            Dim reportKey As Integer = 0
            ' Both keys are checked before any connection is opened. A missing, non-numeric, zero
            ' or negative value gives 400.
            If Not Integer.TryParse(StrReportKey, reportKey) OrElse reportKey <= 0 Then
                Throw WSDescException.NoLog(HttpStatusCode.BadRequest, "Invalid report id", reportKey)
            End If
            Dim attachmentKey As Integer = 0
            If Not Integer.TryParse(StrKey, attachmentKey) OrElse attachmentKey <= 0 Then
                Throw WSDescException.NoLog(HttpStatusCode.BadRequest, "Invalid attachment id", attachmentKey)
            End If

            ConnWS.ConnectionString = Me.Login.DBString
            ConnWS.Open()
            Dim ResProgressive = FunzioniWS.ValidaRequest(ConnWS, Me.ctx, Me.Login)

            Me.Utility = New TelnoVan.TelnoVan(Me.Login)
            ConnAzienda.ConnectionString = Me.Login.DBAziendaString
            ConnAzienda.Open()

            Dim FuncRapportini As New FunzioniRapportini(Me.Login)
            Dim FuncKernel As New FunzioniPegasoWeb(Me.Login)
            Dim FuncHR As New FunzioniHR(Me.Login)
            Dim FuncDocumentale As New FunzioniDocumentale(Me.Login)

            Dim dicRapportiniFunz As Dictionary(Of String, String) = Me.Utility.GetFunctions(ConnWS, "GestioneRapportini", "", True, False)
            Dim dicRapportiniParam As Dictionary(Of String, String) = Me.Utility.GetParameters(ConnWS, "GestioneRapportini", "", True)
            Dim flagAccessoASoloMio As Boolean = dicRapportiniFunz.GetFlag("UTENTEPRIVILEGI", False)
            Dim parPrincProject As Boolean = dicRapportiniParam.ContainsKey("PARAMETROPRINC") AndAlso dicRapportiniParam.Item("PARAMETROPRINC").Trim.ToUpper = "PROJECT"

            Dim Rapportino As PWKernel.FunzioniRapportini.TestataRapportino =
                FuncRapportini.RecuperaTestataRapportino(ConnAzienda, reportKey, True)
            Dim azioniRapportino As PWKernel.FunzioniRapportini.AzioniRapportino =
                FuncRapportini.RecuperaAzioniRapportino(ConnWS, ConnAzienda, FuncHR, FuncKernel, Rapportino, Me.Login.Utente, Me.Login.DipendenteHR, Nothing, flagAccessoASoloMio, parPrincProject)
            If (Not azioniRapportino.HasFlag(PWKernel.FunzioniRapportini.AzioniRapportino.Modify)) Then
                Throw WSDescException.NoLog(HttpStatusCode.Forbidden, "Non autorizzato a visualizzare l'allegato")
            End If

            Dim objAllegato As PWKernel.FunzioniRapportini.AllegatoRapportino =
                FuncRapportini.RecuperaAllegatoRapportino(ConnAzienda, attachmentKey)
            If (objAllegato.Chiave <= 0) Then
                Throw WSDescException.NoLog(HttpStatusCode.NotFound, "No attachment found with the corresponding key")
            End If
            ' An attachment that exists but belongs to another report gets the same 404 and
            ' message as a key that does not exist. The response therefore does not reveal whether
            ' the key exists elsewhere.
            If (objAllegato.ChiaveRapportino <> reportKey) Then
                Throw WSDescException.NoLog(HttpStatusCode.NotFound, "No attachment found with the corresponding key")
            End If
            Dim objDocument As PWKernel.FunzioniDocumentale.DocumentProperty =
                FuncDocumentale.ProprietaDocumento(ConnAzienda, objAllegato.CodiceDocumento)
            If (objDocument.Codice <= 0) Then
                Throw WSDescException.GenericError("er ProprietaDocumento {0}", objAllegato.CodiceDocumento)
            End If
            ' The document record may exist while its file does not. That case is reported as 404
            ' rather than as a server error.
            If (Not objDocument.Exists(Me.Login)) Then
                Throw WSDescException.NoLog(HttpStatusCode.NotFound, "Attachment not found")
            End If

            ' The archive database is opened only after every check has passed. The file is then
            ' read from it.
            ConnArchivio.ConnectionString = Me.Login.DBArchivioString
            ConnArchivio.Open()
            Dim fileName As String = ""
            Dim Stream As IO.MemoryStream = FuncDocumentale.RecuperaFileStream(ConnArchivio, objDocument, fileName)
            If (Stream Is Nothing) Then
                Throw New Exception("er_RecuperaFileStream_" & objDocument.Codice)
            End If

            ' All three connections are closed before the response is written. The checks in
            ' Finally then find them already closed.
            ConnWS.Close()
            ConnAzienda.Close()
            ConnArchivio.Close()

            'Output parameters
            Me.ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK
            Me.ctx.OutgoingResponse.ContentLength = Stream.Length
            Me.ctx.OutgoingResponse.ContentType = MimeMapping.GetMimeMapping(fileName)
            Me.ctx.OutgoingResponse.Headers.Add("content-disposition", "inline;filename=" & fileName)
            ' The array has exactly Stream.Length bytes, since the upper bound is Length - 1. The
            ' loop fills it until Read returns 0.
            Dim FileBytes As Byte() = New Byte(Stream.Length - 1) {}
            Dim readByte As Long, posStart As Long = 0, numBytesToRead As Long = 1
            While numBytesToRead > 0
                readByte = Stream.Read(FileBytes, posStart, Stream.Length - posStart)
                numBytesToRead = readByte
                posStart += readByte
            End While
            Stream.Close()

            Return New IO.MemoryStream(FileBytes)

        Catch ex As Exception
            Me.Log(ex)
            Me.ctx.OutgoingResponse.StatusCode = ex.StatusCode
            ' On failure the body is the error description as UTF-8 in a read-only memory stream.
            Return New IO.MemoryStream(Encoding.UTF8.GetBytes(ex.Description), False)
        Finally
            If (ConnAzienda.State <> ConnectionState.Closed) Then
                ConnAzienda.Close()
            End If
            If (ConnWS.State <> ConnectionState.Closed) Then
                ConnWS.Close()
            End If
            If (ConnArchivio.State <> ConnectionState.Closed) Then
                ConnArchivio.Close()
            End If
        End Try
    End Function


#End Region

End Class
