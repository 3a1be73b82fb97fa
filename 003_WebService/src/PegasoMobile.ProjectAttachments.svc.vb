' Provides the mobile web service operations for a ticket's attachments: update an attachment's
' metadata, delete it, list all attachments of a ticket with image thumbnails, and download one
' attachment's file. Each of the four service operations follows the same path. It intercepts and
' validates the request on the main database, checks the pw-user header against the mobile token,
' and writes that user into the class-level Login and Utility. It then opens the company database,
' and the archive database where needed, loads the "GestioneTicket" setup and the user map, and
' looks up the attachment or ticket before calling PWKernel. Every failure is raised as an
' exception after httpStatusCode is set; the single catch block logs it, rolls back any started
' transaction, sends that status and returns a failure result. NormilizeImage is used by the
' listing to turn EXIF-rotated photos upright before the thumbnail is made.
Imports System.Data.Odbc
Imports System.Drawing
Imports System.IO
Imports System.ServiceModel
Imports System.Web
Imports TelnoVanWS

''' <summary>
''' Interfaccia  dei webservices di PegasoMobile.
''' </summary>
Partial Public Class PegasoMobile
    Implements TelnoVanWS.ActivityReport.IActivityReport, TelnoVanWS.PegasoMobile.IPegasoMobile, TelnoVanWS.ComplaintPortal.ICommercialComplaintsAPI, TelnoVanWS.HumanResources.IHumanResourcesAPI

#Region "Variabili"

#End Region

#Region "Metodi"
#Region "Documenti - Allegato Ticket"
    ''' <summary>
    ''' Changes the description, number, date and type of an existing attachment found by key.
    ''' Returns GetResult(True, "") with HTTP 200 on success, or GetResult(False, message) with the
    ''' status recorded before the failing step.
    ''' </summary>
    Public Function updateProjectAttachment(ByVal key As Integer, ByVal attachmentData As TelnoVanWS.PegasoMobile.Allegato) As TelnoVanWS.GetResult(Of Boolean) Implements TelnoVanWS.PegasoMobile.IPegasoMobile.updateProjectAttachment
        ' Starts at 500 so that an exception thrown inside a library call, with no specific code
        ' set first, is reported as a server error; each validation step overwrites it just before
        ' throwing.
        Dim httpStatusCode As System.Net.HttpStatusCode = Net.HttpStatusCode.InternalServerError
        ' conn is the main database, used for request validation, setup and users; connAzienda
        ' holds tickets and attachments; connArchivio is the archive database. The transactions
        ' start as Nothing so the catch block rolls back only those actually begun.
        Dim conn As New OdbcConnection
        Dim connAzienda As New OdbcConnection
        Dim transAzienda As OdbcTransaction = Nothing
        Dim connArchivio As New OdbcConnection
        Dim transArchivio As OdbcTransaction = Nothing

        Try
            FunzioniWS.InterceptRequest(ctx)

            conn.ConnectionString = Login.DBString
            conn.Open()

            ' A Nothing result means no mobile token; the request is then handled as a normal
            ' login and the user comes from the header alone.
            Dim tokenMobile As PWKernel.FunzioniWS.MobileAccess = FunzioniWS.ValidaRequest(conn, ctx, Login)

            Dim username = TelnoVanWS.GetDataFromHeaders(ctx, "pw-user")

            ' Whitespace-only names are rejected along with null and empty ones, giving 400.
            If String.IsNullOrEmpty(username) OrElse username.Trim = "" Then
                httpStatusCode = Net.HttpStatusCode.BadRequest
                Throw New Exception("User not provided")
            End If

            ' With a token, the header user must equal the token's user, ignoring case; for
            ' example "abc" and "ABC" pass, while a different name gives 400.
            If tokenMobile IsNot Nothing AndAlso Not tokenMobile.Utente.Equals(username, StringComparison.InvariantCultureIgnoreCase) Then
                httpStatusCode = Net.HttpStatusCode.BadRequest
                Throw New Exception("Token not valid")
            End If

            ' Login is class-level state; its company, group and user are overwritten here, and
            ' the connection strings and helper objects below are read from Login afterwards, so
            ' this must come before they are used.
            If tokenMobile IsNot Nothing Then
                Login.Azienda = tokenMobile.Azienda
                Login.Gruppo = tokenMobile.Gruppo
                Login.Utente = tokenMobile.Utente
            Else 'login normale
                Login.Utente = username
            End If

            ' Utility is rebuilt from the updated Login, so GetFunctions and GetParameters read
            ' setup in this request's user context.
            Utility = New TelnoVan.TelnoVan(Login)

            connAzienda.ConnectionString = Login.DBAziendaString
            connAzienda.Open()
            ' Both transactions are begun before any lookup and are passed to
            ' ModificaAllegatoTicket; they are committed only after it reports success.
            transAzienda = connAzienda.BeginTransaction()

            connArchivio.ConnectionString = Login.DBArchivioString
            connArchivio.Open()
            transArchivio = connArchivio.BeginTransaction()

            Dim gestioneTicket As New PWKernel.FunzioniTicket(Login, Nothing)
            Dim gestioneUtentiPW As New PWKernel.FunzioniPegasoWeb(Login)

            ' zSetup holds the function flags of the "GestioneTicket" area and zSetupPar its
            ' parameters, which go to the permission check.
            Dim zSetup = Utility.GetFunctions(conn, "GestioneTicket", , True, False)
            Dim zSetupPar = Utility.GetParameters(conn, "GestioneTicket", , True)

            Dim gestisciTicket As Boolean = False
            ' gestisciTicket is True only when the key exists and its text parses as True, in any
            ' letter case; Boolean.Parse throws on other text such as "1", which ends in the catch
            ' as a 500.
            If zSetup.ContainsKey("GESTISCITICKET") AndAlso Boolean.Parse(zSetup("GESTISCITICKET")) Then
                gestisciTicket = True
            End If

            'recupero utenti di pegaso web
            Dim utentiPegasoWeb As Dictionary(Of String, PWKernel.FunzioniPegasoWeb.StrutturaUtente) = gestioneUtentiPW.RecuperaHashUtenti(conn)
            ' The user map is required by controllaAbilitazioneTicket; Nothing means it could not
            ' be loaded.
            If utentiPegasoWeb Is Nothing Then
                httpStatusCode = Net.HttpStatusCode.InternalServerError
                Throw New Exception("Error on users retrieval")
            End If

            ' A zero or negative key gives 400; this check runs only after setup and users have
            ' loaded.
            If key <= 0 Then
                httpStatusCode = Net.HttpStatusCode.BadRequest
                Throw New Exception("Attachment id not valid")
            End If

            ' The library signals a missing attachment by a record with Chiave <= 0, not by
            ' Nothing, so that value is mapped to 404.
            Dim allegato = gestioneTicket.RecuperaAllegatoTicket(connAzienda, transAzienda, key)
            If allegato.Chiave <= 0 Then
                httpStatusCode = Net.HttpStatusCode.NotFound
                Throw New Exception("Attachment not found")
            End If

            ' The ticket is taken from the stored attachment's ChiaveTicket, so the permission
            ' check is made against the ticket the attachment really belongs to.
            Dim ticket = gestioneTicket.RecuperaTicket(connAzienda, transAzienda, allegato.ChiaveTicket)
            If ticket.Chiave <= 0 Then
                httpStatusCode = Net.HttpStatusCode.NotFound
                Throw New Exception("Project not found")
            End If

            ' The check receives the operation, setup parameters, management flag, ticket, header
            ' user and user map; False gives 401.
            If Not controllaAbilitazioneTicket(TelnoVanWS.SelnovanMobile.OperazioniMobile.Lettura, zSetupPar, gestisciTicket, ticket, username, utentiPegasoWeb) Then
                httpStatusCode = Net.HttpStatusCode.Unauthorized
                Throw New Exception("Operation denied")
            End If

            ' The ticket key, attachment key and document code come from the stored record; only
            ' the four descriptive fields come from the client's attachmentData.
            If Not gestioneTicket.ModificaAllegatoTicket(connAzienda, transAzienda, connArchivio, transArchivio, allegato.ChiaveTicket, allegato.Chiave, allegato.CodiceDocumento, attachmentData.description, attachmentData.number, attachmentData.date, attachmentData.type) Then
                httpStatusCode = Net.HttpStatusCode.InternalServerError
                Throw New Exception("Error on attachment update")
            End If

            ' transAzienda is cleared right after its commit, so if transArchivio.Commit then
            ' throws, the catch block does not call Rollback on an already committed transaction,
            ' which would throw again inside the handler.
            transAzienda.Commit()
            transAzienda = Nothing
            transArchivio.Commit()

            conn.Close()
            connAzienda.Close()
            connArchivio.Close()

            ctx.OutgoingResponse.StatusCode = Net.HttpStatusCode.OK
            Return New TelnoVanWS.GetResult(Of Boolean)(True, "")

        Catch ex As Exception
            ' Logs first, then undoes any transaction still referenced.
            Log(ex)
            If transAzienda IsNot Nothing Then transAzienda.Rollback()
            If transArchivio IsNot Nothing Then transArchivio.Rollback()

            ' The status sent is the one recorded before the throw; exceptions from library calls
            ' keep the initial 500.
            ctx.OutgoingResponse.StatusCode = If(httpStatusCode = Net.HttpStatusCode.OK, ex.StatusCode(), httpStatusCode)

            Return New TelnoVanWS.GetResult(Of Boolean)(False, ex.Message)
        Finally
            ' On success the connections were already closed above and these checks skip them; on
            ' failure this closes whatever was opened.
            If conn.State <> ConnectionState.Closed Then
                conn.Close()
            End If
            If connAzienda.State <> ConnectionState.Closed Then
                connAzienda.Close()
            End If
            If connArchivio.State <> ConnectionState.Closed Then
                connArchivio.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Deletes one attachment by key through EliminaAllegatoTicket, using the same validation,
    ''' lookup and permission path as the update. Login and Utility are saved on entry and put back
    ''' in Finally, so the per-request user assignments are not left on the class after the call.
    ''' </summary>
    Public Function deleteProjectAttachment(ByVal key As Integer) As TelnoVanWS.GetResult(Of Boolean) Implements TelnoVanWS.PegasoMobile.IPegasoMobile.deleteProjectAttachment
        Dim httpStatusCode As System.Net.HttpStatusCode = Net.HttpStatusCode.InternalServerError
        Dim conn As New OdbcConnection
        Dim connAzienda As New OdbcConnection
        Dim transAzienda As OdbcTransaction = Nothing
        Dim connArchivio As New OdbcConnection
        Dim transArchivio As OdbcTransaction = Nothing
        ' Saved references are restored in Finally on both the success and the failure path.
        Dim oldLoginUtente = Login
        Dim oldUtility = Utility

        Try
            FunzioniWS.InterceptRequest(ctx)

            conn.ConnectionString = Login.DBString
            conn.Open()

            Dim tokenMobile As PWKernel.FunzioniWS.MobileAccess = FunzioniWS.ValidaRequest(conn, ctx, Login)

            Dim username = TelnoVanWS.GetDataFromHeaders(ctx, "pw-user")

            If String.IsNullOrEmpty(username) OrElse username.Trim = "" Then
                httpStatusCode = Net.HttpStatusCode.BadRequest
                Throw New Exception("User not provided")
            End If

            If tokenMobile IsNot Nothing AndAlso Not tokenMobile.Utente.Equals(username, StringComparison.InvariantCultureIgnoreCase) Then
                httpStatusCode = Net.HttpStatusCode.BadRequest
                Throw New Exception("Token not valid")
            End If

            If tokenMobile IsNot Nothing Then
                Login.Azienda = tokenMobile.Azienda
                Login.Gruppo = tokenMobile.Gruppo
                Login.Utente = tokenMobile.Utente
            Else 'login normale
                Login.Utente = username
            End If

            Utility = New TelnoVan.TelnoVan(Login)

            connAzienda.ConnectionString = Login.DBAziendaString
            connAzienda.Open()
            transAzienda = connAzienda.BeginTransaction()

            connArchivio.ConnectionString = Login.DBArchivioString
            connArchivio.Open()
            transArchivio = connArchivio.BeginTransaction()

            Dim gestioneTicket As New PWKernel.FunzioniTicket(Login, Nothing)
            Dim gestioneUtentiPW As New PWKernel.FunzioniPegasoWeb(Login)

            Dim zSetup = Utility.GetFunctions(conn, "GestioneTicket", , True, False)
            Dim zSetupPar = Utility.GetParameters(conn, "GestioneTicket", , True)

            Dim gestisciTicket As Boolean = False
            If zSetup.ContainsKey("GESTISCITICKET") AndAlso Boolean.Parse(zSetup("GESTISCITICKET")) Then
                gestisciTicket = True
            End If

            'recupero utenti di pegaso web
            Dim utentiPegasoWeb As Dictionary(Of String, PWKernel.FunzioniPegasoWeb.StrutturaUtente) = gestioneUtentiPW.RecuperaHashUtenti(conn)
            If utentiPegasoWeb Is Nothing Then
                httpStatusCode = Net.HttpStatusCode.InternalServerError
                Throw New Exception("Error on users retrieval")
            End If

            If key <= 0 Then
                httpStatusCode = Net.HttpStatusCode.BadRequest
                Throw New Exception("Attachment id not valid")
            End If

            ' A missing attachment (Chiave <= 0) gives 404 before any deletion is attempted.
            Dim allegato = gestioneTicket.RecuperaAllegatoTicket(connAzienda, transAzienda, key)
            If allegato.Chiave <= 0 Then
                httpStatusCode = Net.HttpStatusCode.NotFound
                Throw New Exception("Attachment not found")
            End If

            Dim ticket = gestioneTicket.RecuperaTicket(connAzienda, transAzienda, allegato.ChiaveTicket)
            If ticket.Chiave <= 0 Then
                httpStatusCode = Net.HttpStatusCode.NotFound
                Throw New Exception("Project not found")
            End If

            If Not controllaAbilitazioneTicket(TelnoVanWS.SelnovanMobile.OperazioniMobile.Lettura, zSetupPar, gestisciTicket, ticket, username, utentiPegasoWeb) Then
                httpStatusCode = Net.HttpStatusCode.Unauthorized
                Throw New Exception("Operation denied")
            End If

            ' The stored attachment key is passed as text, not the client's key directly, together
            ' with 0.
            If Not gestioneTicket.EliminaAllegatoTicket(connAzienda, transAzienda, connArchivio, transArchivio, CStr(allegato.Chiave), 0) Then
                httpStatusCode = Net.HttpStatusCode.InternalServerError
                Throw New Exception("Error on attachment delete")
            End If

            ' Same ordering as the update: transAzienda is cleared after its commit so a failing
            ' archive commit does not trigger a second rollback on it.
            transAzienda.Commit()
            transAzienda = Nothing
            transArchivio.Commit()

            conn.Close()
            connAzienda.Close()
            connArchivio.Close()

            ctx.OutgoingResponse.StatusCode = Net.HttpStatusCode.OK
            Return New TelnoVanWS.GetResult(Of Boolean)(True, "")

        Catch ex As Exception
            Log(ex)
            If transAzienda IsNot Nothing Then transAzienda.Rollback()
            If transArchivio IsNot Nothing Then transArchivio.Rollback()

            ctx.OutgoingResponse.StatusCode = If(httpStatusCode = Net.HttpStatusCode.OK, ex.StatusCode(), httpStatusCode)

            Return New TelnoVanWS.GetResult(Of Boolean)(False, ex.Message)
        Finally
            If conn.State <> ConnectionState.Closed Then
                conn.Close()
            End If
            If connAzienda.State <> ConnectionState.Closed Then
                connAzienda.Close()
            End If
            If connArchivio.State <> ConnectionState.Closed Then
                connArchivio.Close()
            End If
            ' Runs after the connections close, whatever the outcome.
            Login = oldLoginUtente
            Utility = oldUtility
        End Try
    End Function

    ''' <summary>
    ''' Lists every attachment of the ticket given by Key, each with its document properties,
    ''' document group description, MIME type and, for images, a base64 thumbnail whose longer side
    ''' is 120 pixels. Only reads are made, so no transactions are opened; on failure the result
    ''' holds Nothing and the message.
    ''' </summary>
    Public Function getProjectAttachments(ByVal Key As Integer) As TelnoVanWS.GetResult(Of List(Of TelnoVanWS.PegasoMobile.Allegato)) Implements TelnoVanWS.PegasoMobile.IPegasoMobile.getProjectAttachments
        Dim httpStatusCode As System.Net.HttpStatusCode = Net.HttpStatusCode.InternalServerError
        Dim conn As New OdbcConnection
        Dim connAzienda As New OdbcConnection
        Dim oldLoginUtente = Login
        Dim oldUtility = Utility

        Try
            FunzioniWS.InterceptRequest(ctx)

            conn.ConnectionString = Login.DBString
            conn.Open()

            Dim tokenMobile As PWKernel.FunzioniWS.MobileAccess = FunzioniWS.ValidaRequest(conn, ctx, Login)

            Dim username = TelnoVanWS.GetDataFromHeaders(ctx, "pw-user")

            If String.IsNullOrEmpty(username) OrElse username.Trim = "" Then
                httpStatusCode = Net.HttpStatusCode.BadRequest
                Throw New Exception("User not provided")
            End If

            If tokenMobile IsNot Nothing AndAlso Not tokenMobile.Utente.Equals(username, StringComparison.InvariantCultureIgnoreCase) Then
                httpStatusCode = Net.HttpStatusCode.BadRequest
                Throw New Exception("Token not valid")
            End If

            If tokenMobile IsNot Nothing Then
                Login.Azienda = tokenMobile.Azienda
                Login.Gruppo = tokenMobile.Gruppo
                Login.Utente = tokenMobile.Utente
            Else 'login normale
                Login.Utente = username
            End If

            Utility = New TelnoVan.TelnoVan(Login)

            connAzienda.ConnectionString = Login.DBAziendaString
            ' Only the company database is opened here; the file streams in the loop are fetched
            ' without an archive connection.
            connAzienda.Open()

            Dim gestioneTicket As New PWKernel.FunzioniTicket(Login, Nothing)
            Dim gestioneUtentiPW As New PWKernel.FunzioniPegasoWeb(Login)
            Dim gestioneDocumentale As New PWKernel.FunzioniDocumentale(Login)

            Dim zSetup = Utility.GetFunctions(conn, "GestioneTicket", , True, False)
            Dim zSetupPar = Utility.GetParameters(conn, "GestioneTicket", , True)

            Dim gestisciTicket As Boolean = False
            If zSetup.ContainsKey("GESTISCITICKET") AndAlso Boolean.Parse(zSetup("GESTISCITICKET")) Then
                gestisciTicket = True
            End If

            'recupero utenti di pegaso web
            Dim utentiPegasoWeb As Dictionary(Of String, PWKernel.FunzioniPegasoWeb.StrutturaUtente) = gestioneUtentiPW.RecuperaHashUtenti(conn)
            If utentiPegasoWeb Is Nothing Then
                httpStatusCode = Net.HttpStatusCode.InternalServerError
                Throw New Exception("Error on users retrieval")
            End If

            ' Here the key is a ticket key, not an attachment key.
            If Key <= 0 Then
                httpStatusCode = Net.HttpStatusCode.BadRequest
                Throw New Exception("Project id not valid")
            End If

            ' Overload without a transaction; a ticket with Chiave <= 0 gives 404.
            Dim ticket = gestioneTicket.RecuperaTicket(connAzienda, Key)
            If ticket.Chiave <= 0 Then
                httpStatusCode = Net.HttpStatusCode.NotFound
                Throw New Exception("Project not found")
            End If

            Dim attachments As New List(Of TelnoVanWS.PegasoMobile.Allegato)
            Dim dictGruppoProvider As New Dictionary(Of String, PWKernel.FunzioniDocumentale.TipoGruppoDoc)

            ' Nothing means the query failed (500); an empty list is valid and yields an empty
            ' result with 200.
            Dim allegati = gestioneTicket.RecuperaAllegatiTicket(connAzienda, ticket.Chiave, Nothing, 0)

            If allegati Is Nothing Then
                httpStatusCode = Net.HttpStatusCode.InternalServerError
                Throw New Exception("Error on attachments retrieve")
            End If

            ' One attachment whose properties or document type cannot be read aborts the whole
            ' listing with 500; no partial list is returned.
            For Each attachment As PWKernel.FunzioniTicket.AllegatoTicket In allegati

                Dim docProperty = gestioneDocumentale.ProprietaDocumento(connAzienda, attachment.CodiceDocumento)

                ' A document code of zero or less means the properties record was not found.
                If docProperty.Codice <= 0 Then
                    httpStatusCode = Net.HttpStatusCode.InternalServerError
                    Throw New Exception("Error on attachment retrieve")
                End If

                Dim tipoGruppo As PWKernel.FunzioniDocumentale.TipoGruppoDoc = Nothing
                ' When the type is not found in dictGruppoProvider it is fetched from the
                ' database; an empty Codice on the result aborts with 500.
                If Not dictGruppoProvider.TryGetValue(docProperty.TipoDocumento, tipoGruppo) Then
                    tipoGruppo = gestioneDocumentale.RecuperaTipoGruppoDoc(connAzienda, docProperty.TipoDocumento, True)

                    If String.IsNullOrEmpty(tipoGruppo.Codice) Then
                        httpStatusCode = Net.HttpStatusCode.InternalServerError
                        Throw New Exception("Error on document type retrieve")
                    End If
                End If

                ' Attachments whose file does not exist for this Login are skipped without error
                ' and are absent from the result.
                If docProperty.Exists(Login) Then
                    Dim FileName As String = ""
                    Dim base64 As String = Nothing

                    ' FileName is filled by the call and drives the MIME type below; the Using
                    ' closes the stream at the end of this attachment.
                    Using stream = gestioneDocumentale.RecuperaFileStream(docProperty, FileName)

                    ' The exception text carries the file name returned by the call.
                    If stream Is Nothing Then Throw New Exception("er_RecuperaFileStream_" & FileName)

                    ' The MIME type comes from the file name's extension, for example "photo.jpg"
                    ' gives "image/jpeg"; unknown extensions give "application/octet-stream", so
                    ' no thumbnail is made for them.
                    Dim estension As String = MimeMapping.GetMimeMapping(FileName)

                    ' Only image types get a thumbnail; videos and all other types are added with
                    ' base64 left as Nothing.
                    If estension.IndexOf("image/") <> -1 Then
                        'l'estensione è corretta e si tratta di un'immagine
                        Using originalImage As New Bitmap(stream)

                            ' The source format is kept so the thumbnail is saved in the same
                            ' encoding as the original file, for example JPEG stays JPEG.
                            Dim originalFormat As Imaging.ImageFormat = originalImage.RawFormat

                            ' Runs before the ratio is computed, so size and ratio describe the
                            ' upright picture: a 4000x3000 photo with orientation 6 becomes
                            ' 3000x4000.
                            NormilizeImage(DirectCast(originalImage, Bitmap))

                            Dim newImage As Image

                            'Imposta la dimensione della thumbnail
                            Dim ratio As Decimal = (originalImage.Size.Width / originalImage.Size.Height)
                            Dim newWidth As Integer = 0
                            Dim newHeight As Integer = 0
                            ' Length in pixels of the thumbnail's longer side; the shorter side is
                            ' scaled and rounded up.
                            Dim newSize As Integer = 120

                            'Crea la thumbnail
                            If ratio = 1 Then
                                ' Square images become 120x120.
                                newWidth = newSize
                                newHeight = newSize
                            ElseIf ratio > 1 Then
                                ' Landscape: 4000x3000 gives width 120 and height Ceiling(120 /
                                ' 1.333) = 90; rounding up keeps a very wide image at least 1
                                ' pixel high.
                                newWidth = newSize
                                newHeight = Math.Ceiling(newSize / ratio)
                            Else
                                ' Portrait: 3000x4000 gives height 120 and width Ceiling(120 *
                                ' 0.75) = 90.
                                newHeight = newSize
                                newWidth = Math.Ceiling(newSize * ratio)
                            End If

                            ' The abort callback always returns False, so thumbnail creation is
                            ' never cancelled; IntPtr.Zero is the callback data argument GDI+
                            ' requires.
                            newImage = originalImage.GetThumbnailImage(newWidth, newHeight, New Image.GetThumbnailImageAbort(Function() As Boolean
                                                                                                                                 Return False
                                                                                                                             End Function), IntPtr.Zero)

                            'Si copia la stream che contiene la thumbnail in un memorystream, necessario per convertirlo in base64
                            Using ms As New MemoryStream
                                ' The thumbnail is encoded into memory in the source format and
                                ' the whole buffer is turned into base64 text.
                                newImage.Save(ms, originalFormat)
                                base64 = Convert.ToBase64String(ms.ToArray)
                            End Using
                            ' newImage is not in a Using block, so it is disposed here after its
                            ' bytes are copied.
                            newImage.Dispose()
                        End Using

                    ElseIf estension.IndexOf("video/") <> -1 Then
                        'l'estensione è corretta e si tratta di un video
                    End If

                    ' base64 holds the thumbnail for images and Nothing otherwise; tipoGruppo
                    ' supplies the group description.
                    attachments.Add(New TelnoVanWS.PegasoMobile.Allegato(attachment.Chiave,
                                                                          docProperty,
                                                                          tipoGruppo.Descrizione,
                                                                          estension,
                                                                          base64))
                    End Using

                End If

            Next

            conn.Close()
            connAzienda.Close()

            ctx.OutgoingResponse.StatusCode = Net.HttpStatusCode.OK
            ' Connections are closed here, and Finally skips them.
            Return New TelnoVanWS.GetResult(Of List(Of TelnoVanWS.PegasoMobile.Allegato))(attachments, "")

        Catch ex As Exception
            Log(ex)
            ctx.OutgoingResponse.StatusCode = If(httpStatusCode = Net.HttpStatusCode.OK, ex.StatusCode(), httpStatusCode)
            ' The list is Nothing on failure so a client can tell it apart from an empty result.
            Return New TelnoVanWS.GetResult(Of List(Of TelnoVanWS.PegasoMobile.Allegato))(Nothing, ex.Message)
        Finally
            If conn.State <> ConnectionState.Closed Then
                conn.Close()
            End If
            If connAzienda.State <> ConnectionState.Closed Then
                connAzienda.Close()
            End If
            Login = oldLoginUtente
            Utility = oldUtility
        End Try
    End Function

    ''' <summary>
    ''' Returns the raw bytes of one attachment's file as a stream, with content length, MIME type
    ''' and an inline content-disposition set on the response. On failure it returns Nothing with
    ''' the recorded status, so the client must rely on the HTTP status code.
    ''' </summary>
    Public Function getProjectAttachment(ByVal key As Integer) As Stream Implements TelnoVanWS.PegasoMobile.IPegasoMobile.getProjectAttachment
        Dim httpStatusCode As System.Net.HttpStatusCode = Net.HttpStatusCode.InternalServerError
        Dim conn As New OdbcConnection
        Dim connAzienda As New OdbcConnection
        Dim transAzienda As OdbcTransaction = Nothing
        Dim connArchivio As New OdbcConnection
        Dim transArchivio As OdbcTransaction = Nothing
        Dim oldLoginUtente = Login
        Dim oldUtility = Utility

        Try
            FunzioniWS.InterceptRequest(ctx)

            conn.ConnectionString = Login.DBString
            conn.Open()

            Dim tokenMobile As PWKernel.FunzioniWS.MobileAccess = FunzioniWS.ValidaRequest(conn, ctx, Login)

            Dim username = TelnoVanWS.GetDataFromHeaders(ctx, "pw-user")

            If String.IsNullOrEmpty(username) OrElse username.Trim = "" Then
                httpStatusCode = Net.HttpStatusCode.BadRequest
                Throw New Exception("User not provided")
            End If

            If tokenMobile IsNot Nothing AndAlso Not tokenMobile.Utente.Equals(username, StringComparison.InvariantCultureIgnoreCase) Then
                httpStatusCode = Net.HttpStatusCode.BadRequest
                Throw New Exception("Token not valid")
            End If

            If tokenMobile IsNot Nothing Then
                Login.Azienda = tokenMobile.Azienda
                Login.Gruppo = tokenMobile.Gruppo
                Login.Utente = tokenMobile.Utente
            Else 'login normale
                Login.Utente = username
            End If

            Utility = New TelnoVan.TelnoVan(Login)

            connAzienda.ConnectionString = Login.DBAziendaString
            connAzienda.Open()

            connArchivio.ConnectionString = Login.DBArchivioString
            connArchivio.Open()
            ' Only the archive connection gets a transaction; it is handed to RecuperaFileStream
            ' below and rolled back by the catch block on failure.
            transArchivio = connArchivio.BeginTransaction()

            Dim gestioneTicket As New PWKernel.FunzioniTicket(Login, Nothing)
            Dim gestioneUtentiPW As New PWKernel.FunzioniPegasoWeb(Login)
            Dim gestioneDocumentale As New PWKernel.FunzioniDocumentale(Login)

            Dim zSetup = Utility.GetFunctions(conn, "GestioneTicket", , True, False)
            Dim zSetupPar = Utility.GetParameters(conn, "GestioneTicket", , True)

            Dim gestisciTicket As Boolean = False
            If zSetup.ContainsKey("GESTISCITICKET") AndAlso Boolean.Parse(zSetup("GESTISCITICKET")) Then
                gestisciTicket = True
            End If

            'recupero utenti di pegaso web
            Dim utentiPegasoWeb As Dictionary(Of String, PWKernel.FunzioniPegasoWeb.StrutturaUtente) = gestioneUtentiPW.RecuperaHashUtenti(conn)
            If utentiPegasoWeb Is Nothing Then
                httpStatusCode = Net.HttpStatusCode.InternalServerError
                Throw New Exception("Error on users retrieval")
            End If

            If key <= 0 Then
                httpStatusCode = Net.HttpStatusCode.BadRequest
                Throw New Exception("Project id not valid")
            End If

            ' Overload without a transaction; unlike the update and delete, a missing attachment
            ' here gives 500.
            Dim allegato = gestioneTicket.RecuperaAllegatoTicket(connAzienda, key)
            If allegato.Chiave <= 0 Then
                httpStatusCode = Net.HttpStatusCode.InternalServerError
                Throw New Exception("Error on attachment retrieve")
            End If

            Dim docProperty = gestioneDocumentale.ProprietaDocumento(connAzienda, allegato.CodiceDocumento)

            If docProperty.Codice <= 0 Then
                httpStatusCode = Net.HttpStatusCode.InternalServerError
                Throw New Exception("Error on attachment retrieve")
            End If

            ' A properties record exists but the file itself does not; this gives 404.
            If Not docProperty.Exists(Login) Then
                httpStatusCode = Net.HttpStatusCode.NotFound
                Throw New Exception("Attachment not found")
            End If

            Dim FileName As String = ""
            ' Unlike the listing, this overload receives the archive connection; FileName is
            ' filled by the call.
            Dim stream = gestioneDocumentale.RecuperaFileStream(connArchivio, docProperty, FileName)

            ' The exception text carries the document code.
            If stream Is Nothing Then Throw New Exception("er_RecuperaFileStream_" & CStr(docProperty.Codice))

            conn.Close()
            connAzienda.Close()
            connArchivio.Close()

            ctx.OutgoingResponse.StatusCode = Net.HttpStatusCode.OK

            ' ContentLength is read from stream.Length, which requires a stream that reports its
            ' length.
            ctx.OutgoingResponse.ContentLength = stream.Length
            ctx.OutgoingResponse.ContentType = MimeMapping.GetMimeMapping(FileName)
            ' "inline" lets a browser show the file in place instead of saving it, under the
            ' stored file name.
            ctx.OutgoingResponse.Headers.Add("content-disposition", "inline;filename=" & FileName)

            ' The buffer covers the whole file; CInt throws OverflowException for files over
            ' Int32.MaxValue bytes, which lands in the catch as a 500.
            Dim Data(CInt(stream.Length) - 1) As Byte
            Dim lenRead As Long = 0
            ' Starting at 1 makes the loop run at least once; Read may return fewer bytes than
            ' requested, so reads repeat until one returns 0, for example 10,000 bytes read as
            ' 8,192, then 1,808, then 0.
            Dim lenSingleRead As Long = 1
            While lenSingleRead > 0
                lenSingleRead = stream.Read(Data, lenRead, stream.Length - lenRead)
                lenRead = lenRead + lenSingleRead
            End While

            ' The source stream is closed once copied; the MemoryStream over Data is what the
            ' service returns to the client.
            stream.Close()

            Return New MemoryStream(Data)

        Catch ex As Exception
            Log(ex)
            If transAzienda IsNot Nothing Then transAzienda.Rollback()
            If transArchivio IsNot Nothing Then transArchivio.Rollback()

            ctx.OutgoingResponse.StatusCode = If(httpStatusCode = Net.HttpStatusCode.OK, ex.StatusCode(), httpStatusCode)

            ' No body is returned; the status code set above tells the client what went wrong.
            Return Nothing
        Finally
            If conn.State <> ConnectionState.Closed Then
                conn.Close()
            End If
            If connAzienda.State <> ConnectionState.Closed Then
                connAzienda.Close()
            End If
            If connArchivio.State <> ConnectionState.Closed Then
                connArchivio.Close()
            End If
            ' Restored after the connections close, on both paths.
            Login = oldLoginUtente
            Utility = oldUtility
        End Try
    End Function

    ''' <summary>
    ''' Applies the EXIF orientation tag (id 274) to the image in place by rotating or flipping it,
    ''' then removes the tag so a viewer that reads it does not rotate the picture a second time.
    ''' Does nothing when the tag is absent.
    ''' </summary>
    Public Sub NormilizeImage(ByRef img As Image)
        'rimuove info orientamento da file exif
        If Array.IndexOf(img.PropertyIdList,
                  274) > -1 Then
            ' Only the first byte of the tag value is read and used as the orientation code 1 to
            ' 8.
            Dim orientation = Convert.ToInt32(img.GetPropertyItem(274).Value(0))
            'setup rotation based on existing orientation of  image
            Select Case orientation
                ' Code 1 is already upright; the tag is still removed below.
                Case 1
                    'No rotation required.
                    Exit Select
                ' Codes 2 to 8 are the standard EXIF mirror and rotation cases, each undone by one
                ' RotateFlip; any other value leaves the pixels unchanged.
                Case 2
                    img.RotateFlip(RotateFlipType.RotateNoneFlipX)
                    Exit Select
                Case 3
                    img.RotateFlip(RotateFlipType.Rotate180FlipNone)
                    Exit Select
                Case 4
                    img.RotateFlip(RotateFlipType.Rotate180FlipX)
                    Exit Select
                Case 5
                    img.RotateFlip(RotateFlipType.Rotate90FlipX)
                    Exit Select
                ' Code 6 is the usual portrait phone photo, turned 90 degrees clockwise; its width
                ' and height swap.
                Case 6
                    img.RotateFlip(RotateFlipType.Rotate90FlipNone)
                    Exit Select
                Case 7
                    img.RotateFlip(RotateFlipType.Rotate270FlipX)
                    Exit Select
                ' Code 8 is the opposite turn, 270 degrees clockwise.
                Case 8
                    img.RotateFlip(RotateFlipType.Rotate270FlipNone)
                    Exit Select
            End Select
            'After this point, there where changes to the image.
            'We need to remove the orientation tag !!!
            img.RemovePropertyItem(274)
        End If
    End Sub

#End Region

#End Region

End Class
