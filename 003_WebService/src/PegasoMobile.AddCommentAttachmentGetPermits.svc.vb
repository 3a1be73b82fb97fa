' Implements three web-service operations: adding a comment to a complaint, uploading attachments
' to a complaint, and listing permit requests one page at a time. All three start the same way.
' The request is intercepted and validated against a mapping connection opened from
' Login.DBString, Utility is rebuilt from Login, and a company connection is opened from
' Login.DBAziendaString. The complaint operations reject unknown or unauthorized complaints before
' writing, and they switch the shared Login, Utility and FR to the complaint's originating company
' when it differs. Failures are logged, any open transaction is rolled back, the HTTP status is
' taken from the exception, and a GetResult with an empty payload and the error text is returned.
Imports PWDatabase
Imports System.Configuration
Imports System.Data.Odbc
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.ServiceModel.Description
Imports System.ServiceModel.Web
Imports PWKernel
Imports TelnoVanWS
Imports TelnoVan
Imports TelnoVan.Extensions
Imports TelnoVanWS.TelnoVanWS

Imports System.Linq
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers

Partial Public Class PegasoMobile


#Region "Commercial Complaints API Impl"

    ''' <summary>
    ''' Adds a Commento note to the complaint whose integer key is stringKey. It then reads the note
    ''' back inside the same transaction and maps it to a ComplaintComment. The mapping uses the
    ''' note's key, its creator's code and display name, its creation date and its text.
    ''' </summary>
    Function AddComment(stringKey As String, content As String) As GetResult(Of TelnoVanWS.ComplaintPortal.ComplaintComment) Implements TelnoVanWS.ComplaintPortal.ICommercialComplaintsAPI.AddComment
        Dim Db_connection As New OdbcConnection
        Dim transaction As OdbcTransaction = Nothing

        ' The mapping connection serves validation, permission lookup and the author-name query;
        ' it never joins the transaction.
        Dim Db_connectionMapping As New OdbcConnection

        Try
            ' Impostiamo gli oggetti della classe Utility da utilizzare per il recupero dei parametri
            FunzioniWS.InterceptRequest(ctx)
            ' The mapping connection is opened first because ValidaRequest needs it; the company
            ' connection is opened only after validation succeeds.
            Db_connectionMapping.ConnectionString = Login.DBString
            Db_connectionMapping.Open()
            Dim RequestInfo = FunzioniWS.ValidaRequest(Db_connectionMapping, ctx, Login)

            Utility = New TelnoVan.TelnoVan(Login)
            Db_connection.ConnectionString = Login.DBAziendaString
            Db_connection.Open()
            ' The complaint read, the insert and the read-back all share this transaction, so the
            ' new comment is visible to RecuperaCommento before the commit.
            transaction = Db_connection.BeginTransaction()

            Dim function_list As Dictionary(Of String, String) = Utility.GetFunctions(Db_connectionMapping, "GestioneReclami", "", True)
            Dim parameter_list As Dictionary(Of String, String) = Utility.GetParameters(Db_connectionMapping, "GestioneReclami", "", True)
            Dim dizionario_link As Dictionary(Of String, String) = Utility.GetDictionary(Me.Login.Lingua, Me.Login.RootPath & "\PWNET\Applications\GestioneReclami\Dictionary", "application")

            Dim FR As New FunzioniReclami(Login, Nothing)
            ' Istanzio le funzioni che mi servono
            Dim FR_Rapportini As New FunzioniRapportini(Login)
            Dim FR_PegasoWeb As New FunzioniPegasoWeb(Login)

            Dim key As Integer = 0

            ' Validazione della chiave e dei dati costanti
            If Not Integer.TryParse(stringKey, key) Then
                ' A key such as "12a" fails TryParse and ends in a 400 response before any
                ' complaint is read.
                Throw WSDescException.NoLog(HttpStatusCode.BadRequest, Resources.CommercialComplaints.reclamoNonValido)
            End If

            ' Recupero il reclamo originale
            Dim reclamo = FR.RecuperaReclamo(Db_connection, transaction, key)
            ' A key with no matching complaint comes back with Chiave zero or less and produces a
            ' 404.
            If reclamo.Chiave <= 0 Then _
                Throw WSDescException.GenericError(HttpStatusCode.NotFound, "er_RecuperaReclamo_{0}", key)


            ' Flattens every entity list in the returned dictionary; the complaint's Elemento must
            ' appear in at least one of them, otherwise the call ends with 403. This check runs
            ' before any company switch.
            Dim entitaPerUtente = RecuperaEntitaCollegate(Db_connectionMapping)

            If Not entitaPerUtente.Values.SelectMany(Function(V) V).Contains(reclamo.Elemento) Then _
                Throw WSDescException.NoLog(HttpStatusCode.Forbidden, Resources.CommercialComplaints.nonAutorizzatoAReclamo)



            ' When the complaint belongs to another company, Login is replaced by that company's
            ' configuration. The caller's group, user and language are kept, and validLicense is
            ' forced on. FR and Utility are rebuilt so the calls below use the new Login; the
            ' connection and transaction opened above stay the ones in use.
            If reclamo.DittaOrigine <> Login.Azienda Then
                'Aggancio comunque il responsabile anche se ditta diversa dall'utente
                Dim tempLogin = Utility.CaricaLoginWebConfigDaAzienda(ConfigurationManager.AppSettings, reclamo.DittaOrigine)
                If tempLogin Is Nothing Then
                    Throw WSDescException.GenericError("er_CaricaLoginWebConfigDaAzienda_{0}", reclamo.DittaOrigine)
                End If
                tempLogin.Gruppo = Login.Gruppo
                tempLogin.Utente = Login.Utente
                tempLogin.Lingua = Login.Lingua
                tempLogin.validLicense = True

                ' Login is a member of the instance, so the replacement stays in effect after this
                ' method returns.
                Login = tempLogin

                FR = New FunzioniReclami(Login, Nothing)
                Utility = New TelnoVan.TelnoVan(Login)
            End If

            ' The new comment's key is returned; zero or less means the insert failed and the
            ' transaction is rolled back in the catch.
            Dim commentoKey = FR.InserisciCommento(Db_connection, transaction, key, content, FunzioniCommenti.TipoNota.Commento,
                                                   0)
            If commentoKey <= 0 Then _
                Throw WSDescException.GenericError("er_InserisciCommento_{0}", key)


            Dim commento = FR.RecuperaCommento(Db_connection, transaction, commentoKey)
            ' The checks short-circuit: a null or empty result, or a first element with a
            ' non-positive key, counts as a failure. Only the first element is used.
            If (commento Is Nothing OrElse commento.Count <= 0) OrElse CType(commento(0), FunzioniCommenti.Nota).Chiave <= 0 Then _
                Throw WSDescException.GenericError("er_RecuperaCommento_{0}", key)

            Dim comment = CType(commento(0), FunzioniCommenti.Nota)

            ' Looks up the creator code in an_utenti and builds the display name as first name, a
            ' space, then last name.
            Dim authorName = Utility.GetCodeValue(Db_connectionMapping, "an_utenti", comment.CampiCodice("UTENTECREAZIONE"), "CODICE", "CONCAT(NOME,' ',COGNOME) ")

            Dim comm = New TelnoVanWS.ComplaintPortal.ComplaintComment()

            comm.Key = CInt(comment.Chiave)

            comm.CreatedBy = New GenericCodeValue(Of String)(comment.CampiCodice("UTENTECREAZIONE"), authorName)

            ' CDate throws if DATACREAZIONE cannot be converted; that sends the call to the catch
            ' and undoes the insert.
            comm.CreatedAt = CDate(comment.CampiCodice("DATACREAZIONE"))
            comm.Content = comment.Nota

            ' The commit comes only after the comment has been read back and mapped, so a failure
            ' in any earlier step leaves no comment behind.
            transaction.Commit()

            Db_connection.Close()
            Db_connectionMapping.Close()

            ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK

            Return New GetResult(Of TelnoVanWS.ComplaintPortal.ComplaintComment)(comm, "")

        Catch ex As Exception
            Log(ex)

            ' The transaction is Nothing when the failure happened before BeginTransaction, for
            ' example during validation, so there is nothing to roll back.
            If transaction IsNot Nothing Then
                transaction.Rollback()
            End If

            ctx.OutgoingResponse.StatusCode = ex.StatusCode
            Return New GetResult(Of TelnoVanWS.ComplaintPortal.ComplaintComment)(Nothing, ex.Description())
        Finally
            ' On success both connections are already closed and these checks skip them; on
            ' failure they close whatever is still open.
            If Not Db_connection.State = ConnectionState.Closed Then Db_connection.Close()
            If Not Db_connectionMapping.State = ConnectionState.Closed Then Db_connectionMapping.Close()
        End Try


    End Function

    ''' <summary>
    ''' Decodes each uploaded base64 file into a temporary file and inserts it as an attachment of
    ''' the complaint. Each insert spans both the company and the archive transactions. New
    ''' attachments are numbered after the existing ones of the portal document type. Both
    ''' transactions are committed only if every file is inserted.
    ''' </summary>
    Function AddAttachment(stringKey As String, Files As List(Of TelnoVanWS.ComplaintPortal.ComplaintCreateAttachment)) _
        As GetResult(Of Boolean) Implements TelnoVanWS.ComplaintPortal.ICommercialComplaintsAPI.AddAttachment
        ' Impostiamo gli oggetti della classe Utility da utilizzare per il recupero dei parametri

        Dim Db_connection As New OdbcConnection
        Dim transaction As OdbcTransaction = Nothing

        Dim Db_connectionMapping As New OdbcConnection

        ' The archive database gets its own connection and transaction, which are committed and
        ' rolled back separately from the company ones.
        Dim Db_connectionArchivio As New OdbcConnection

        Dim transactionArchivio As OdbcTransaction = Nothing

        Try

            ' Impostiamo gli oggetti della classe Utility da utilizzare per il recupero dei parametri

            FunzioniWS.InterceptRequest(ctx)
            Db_connectionMapping.ConnectionString = Login.DBString
            Db_connectionMapping.Open()
            Dim RequestInfo = FunzioniWS.ValidaRequest(Db_connectionMapping, ctx, Login)
            Utility = New TelnoVan.TelnoVan(Login)
            ' The device string is validated, padded with spaces to 20 characters, cut to 20 and
            ' trimmed. A 3-character device stays as it is, while a 25-character device keeps its
            ' first 20 characters.
            Login.SessionID = Utility.ValidateString(RequestInfo.Device, TelnoVan.TelnoVan.MatchType.Standard).PadRight(20, " "c).Substring(0, 20).Trim()


            ' Decoded files are written to this temporary folder before their insert.
            Dim tmpPath = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Temporary, "GENERIC")

            Dim function_list As Dictionary(Of String, String) = Utility.GetFunctions(Db_connectionMapping, "GestioneReclami", "", True)
            Dim parameter_list As Dictionary(Of String, String) = Utility.GetParameters(Db_connectionMapping, "GestioneReclami", "", True)
            Dim dizionario_link As Dictionary(Of String, String) = Utility.GetDictionary(Me.Login.Lingua, Me.Login.RootPath & "\PWNET\Applications\GestioneReclami\Dictionary", "application")
            ' Istanzio le funzioni che mi servono
            Dim FR As New FunzioniReclami(Login, Nothing)
            Dim FR_Rapportini As New FunzioniRapportini(Login)
            Dim FR_PegasoWeb As New FunzioniPegasoWeb(Login)
            Dim key As Integer = 0


            ' Validazione della chiave e dei dati costanti
            If Not Integer.TryParse(stringKey, key) Then
                Throw WSDescException.NoLog(HttpStatusCode.BadRequest, "Invalid claim key")
            End If
            ' The company connection is opened only after the key is valid; the complaint read
            ' below runs without a transaction.
            Db_connection.ConnectionString = Login.DBAziendaString
            Db_connection.Open()
            ' Recupero il reclamo originale
            Dim reclamo = FR.RecuperaReclamo(Db_connection, Nothing, key)
            If reclamo.Chiave <= 0 Then _
                Throw WSDescException.GenericError(HttpStatusCode.NotFound, "er_RecuperaReclamo_{0}", key)


            Dim entitaPerUtente = RecuperaEntitaCollegate(Db_connectionMapping)

            If Not entitaPerUtente.Values.SelectMany(Function(V) V).Contains(reclamo.Elemento) Then _
                Throw WSDescException.NoLog(HttpStatusCode.Forbidden, "Unatuhrized to see this claim")

            ' Unlike AddComment, the company connection is closed and reopened here on the new
            ' company's DBAziendaString. Because of this, the transactions begun below belong to
            ' the complaint's own database.
            If reclamo.DittaOrigine <> Login.Azienda Then
                'Aggancio comunque il responsabile anche se ditta diversa dall'utente
                Dim tempLogin = Utility.CaricaLoginWebConfigDaAzienda(ConfigurationManager.AppSettings, reclamo.DittaOrigine)
                If tempLogin Is Nothing Then
                    Throw WSDescException.GenericError("er_CaricaLoginWebConfigDaAzienda_{0}", reclamo.DittaOrigine)
                End If
                tempLogin.Gruppo = Login.Gruppo
                tempLogin.Utente = Login.Utente
                tempLogin.Lingua = Login.Lingua
                tempLogin.validLicense = True

                Login = tempLogin

                FR = New FunzioniReclami(Login, Nothing)
                Utility = New TelnoVan.TelnoVan(Login)
                Db_connection.Close()
                Db_connection.ConnectionString = Login.DBAziendaString
                Db_connection.Open()
            End If

            '---------------> Connessione Azienda
            transaction = Db_connection.BeginTransaction()

            '---------------> Connessione Archivio
            Db_connectionArchivio.ConnectionString = Login.DBArchivioString
            Db_connectionArchivio.Open()
            ' The archive connection is opened after any company switch, so it uses the
            ' DBArchivioString of the Login then in effect.
            transactionArchivio = Db_connectionArchivio.BeginTransaction()
            'Recupero il caricamento massivo allegati
            Dim caricamentoMassivoAllegati As String = ""
            ' TIPODOCPORTALE must exist and be non-empty. Its value is the document type used both
            ' to count existing attachments and to insert new ones.
            If parameter_list.TryGetValue("TIPODOCPORTALE", caricamentoMassivoAllegati) = False OrElse caricamentoMassivoAllegati.IsEmpty() Then _
                    Throw WSDescException.GenericError("Tipo documento portale non valido, TIPODOCPORTALE")


            ' Recupero gli allegati già esistenti, per contarli
            Dim allegati_reclami_list As ArrayList = FR.RecuperaAllegatiReclamo(Db_connection, transaction, reclamo.Chiave, {caricamentoMassivoAllegati}, FunzioniDocumentale.Pubblicazione.NessunFiltro)
            If allegati_reclami_list Is Nothing Then _
                Throw WSDescException.GenericError("er_RecuperaAllegatiReclamo_{0}", reclamo.Chiave)

            ' Only attachments of that document type are counted. If three already exist, the
            ' uploaded files are numbered 4, 5 and so on.
            Dim progressivo_allegati As Integer = allegati_reclami_list.Count + 1
            For i = 0 To Files.Count - 1
                ' The name is the dictionary's "allegato" entry, or "Allegato" when it is missing,
                ' followed by the number, for example "Allegato 4". It is passed as both name
                ' arguments of the insert.
                Dim nome = If(dizionario_link.ContainsKey("allegato"), dizionario_link("allegato"), "Allegato") & " " & progressivo_allegati

                Dim file = Files(i)

                ' The temporary file is named after the running number, for example File_4.
                Dim Path = IO.Path.Combine(tmpPath, String.Format("File_{0}", progressivo_allegati))

                Try
                Using fs As IO.FileStream = IO.File.Create(Path)
                    ' Convert.FromBase64String throws on malformed data. The outer catch then
                    ' rolls back both transactions, including files already inserted earlier in
                    ' this request.
                    Dim buffer() As Byte = Convert.FromBase64String(file.Base64Data)
                    fs.Write(buffer, 0, buffer.Length)
                    fs.Flush()
                    fs.Close()
                End Using


                ' The insert receives both connections and transactions, today's date as an
                ' integer string, the document type, the client's original file name and the
                ' temporary path passed through Utility.CryptData. A False return stops the loop
                ' with an error.
                If Not FR.InserisciAllegatoReclamo(Db_connection, transaction,
                                                   Db_connectionArchivio, transactionArchivio,
                                                   reclamo.Chiave,
                                                   nome, nome,
                                                   TelnoVan.Extensions.DateTimeExtensions.ToIntStr(Date.Today),
                                                   caricamentoMassivoAllegati,
                                                   file.FileName,
                                                   Utility.CryptData(Path),
                                                   False) Then
                    Throw WSDescException.GenericError("er_InserisciAllegatoReclamo_{0}", reclamo.Chiave)
                End If
                Finally
                ' The temporary file is removed once its insert has been attempted.
                If IO.File.Exists(Path) Then
                    ' The deletion runs even when decoding or the insert throws, before the
                    ' exception reaches the outer catch.
                    IO.File.Delete(Path)
                End If
                End Try


                ' The number advances once per file, so names follow the order of Files.
                progressivo_allegati += 1
            Next

            ' The archive is committed first and its variable cleared. If the company commit then
            ' throws, the catch does not try to roll back an archive transaction that is already
            ' committed.
            transactionArchivio.Commit()
            transactionArchivio = Nothing
            transaction.Commit()
            Db_connection.Close()
            Db_connectionMapping.Close()
            Db_connectionArchivio.Close()


            ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK
            Return New GetResult(Of Boolean)(True, "")
        Catch ex As Exception
            Log(ex)
            If transaction IsNot Nothing Then
                transaction.Rollback()
            End If
            ' This is still set only if the failure came before the archive commit.
            If transactionArchivio IsNot Nothing Then
                transactionArchivio.Rollback()
            End If

            ctx.OutgoingResponse.StatusCode = ex.StatusCode
            Return New GetResult(Of Boolean)(False, ex.Description())
        Finally
            If Not Db_connection.State = ConnectionState.Closed Then Db_connection.Close()
            If Not Db_connectionArchivio.State = ConnectionState.Closed Then Db_connectionArchivio.Close()
            If Not Db_connectionMapping.State = ConnectionState.Closed Then Db_connectionMapping.Close()
        End Try

    End Function
#End Region

#Region "HumanResources"

    ''' <summary>
    ''' Builds a query on dt_giustif_rich from the company, visibility rules, permit type, optional
    ''' text search and paging headers. Each row is mapped to a PermitInfo. The key of the last row
    ''' is returned in the pw-last-id response header, which the client sends back to get the next
    ''' page.
    ''' </summary>
    Function GetPermits(query As String, Type As TelnoVanWS.HumanResources.PermitInfoType) As GetResult(Of System.Collections.Generic.List(Of TelnoVanWS.HumanResources.PermitInfo)) Implements TelnoVanWS.HumanResources.IHumanResourcesAPI.GetPermits
        ' This stays OK unless the row enumerator cannot be created; the catch then uses it
        ' instead of the exception's status.
        Dim status = HttpStatusCode.OK

        Dim Db_connection As New Odbc.OdbcConnection
        Dim Db_connectionMapping As New OdbcConnection

        Try
            ' Impostiamo gli oggetti della classe Utility da utilizzare per il recupero dei parametri
            FunzioniWS.InterceptRequest(ctx)
            Db_connectionMapping.ConnectionString = Login.DBString
            Db_connectionMapping.Open()
            Dim RequestInfo = FunzioniWS.ValidaRequest(Db_connectionMapping, ctx, Login)
            Utility = New TelnoVan.TelnoVan(Login)
            Db_connection.ConnectionString = Login.DBAziendaString
            Db_connection.Open()

            Dim function_list As Dictionary(Of String, String) = Utility.GetFunctions(Db_connectionMapping, "HR_GestDipendenti", "", True)
            Dim parameter_list As Dictionary(Of String, String) = Utility.GetParameters(Db_connectionMapping, "HR_GestDipendenti", "", True)
            Dim dizionario_link As Dictionary(Of String, String) = Utility.GetDictionary(Me.Login.Lingua, Me.Login.RootPath & "\PWNET\Applications\HR_GestDipendenti\Dictionary", "application")


            Dim FR_HR As New PWKernel.FunzioniHR(Login)
            Dim FR_Rapportini As New FunzioniRapportini(Login)
            Dim FR_PegasoWeb As New FunzioniPegasoWeb(Login)

            'controllo per utenti abilitati a vedere tutti i dipendenti
            Dim AllUsers As String = ""
            ' LISTAUTENTIHR holds a comma-separated list of users who see every employee. A null
            ' or blank value leaves AllUsers empty.
            If parameter_list.ContainsKey("LISTAUTENTIHR") AndAlso If(parameter_list("LISTAUTENTIHR"), "").Trim <> "" Then AllUsers = If(parameter_list("LISTAUTENTIHR"), "").Trim

            'recupero il codice dipe del responsabile loggato autenticato
            Dim codice_dipendente_loggato As String = FR_PegasoWeb.RecuperaDipendenteLegatoAdUtente(Db_connectionMapping, Login.Azienda, Login.Utente)
            Dim Collaboratori As New ArrayList
            ' With no employee linked to the user, Collaboratori stays an empty list and the
            ' employee code used below is empty.
            If Not If(codice_dipendente_loggato, "").Trim = "" Then
                ' Loads the whole tree of employees under this responsible; Nothing signals a
                ' failure and aborts the call.
                Collaboratori = FR_HR.RecuperaAlberoCompletoDipendentiSottopostiDaResponsabile(Db_connection, If(codice_dipendente_loggato, "").Trim)
                If Collaboratori Is Nothing Then
                    Throw New Exception("er_RecuperaAlberoCompletoDipendentiSottopostiDaResponsabile_" & If(codice_dipendente_loggato, "").Trim())
                End If

            End If

            Dim SqlQuery As String = "SELECT * FROM dt_giustif_rich"
            ' Keeps rows with no company or with the login's company.
            Dim SqlQueryAppo As String = " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"

            ' Surrounding both strings with commas makes this an exact match. For a list "U1,U2",
            ' user "U2" is found in ",U1,U2,", but user "U" is not.
            If Not ("," & AllUsers & ",").Contains("," & If(Login.Utente, "").Trim & ",") Then
                ' For users outside the list, a VISUALIZZATUTTIDIP function that is missing, blank
                ' or false limits rows to the user's subordinates and the user, or to rows where
                ' the user is responsible or approving user. Boolean.Parse throws on any value
                ' other than true or false.
                If Not function_list.ContainsKey("VISUALIZZATUTTIDIP") OrElse If(function_list("VISUALIZZATUTTIDIP"), "").Trim = "" OrElse Boolean.Parse(If(function_list("VISUALIZZATUTTIDIP"), "").Trim) = False Then
                    ' With subordinates D1 and D2 and own code D9, this gives DIPENDENTE IN
                    ' ('D1','D2', 'D9'). With no subordinates it gives IN ('', 'D9').
                    SqlQueryAppo = SqlQueryAppo & " AND (DIPENDENTE IN ('" & String.Join("','", Collaboratori.ToArray) & "', '" & If(codice_dipendente_loggato, "").Trim & "')"
                    SqlQueryAppo = SqlQueryAppo & " OR RESPONSABILE = '" & Utility.ValidateString(If(codice_dipendente_loggato, ""), TelnoVan.TelnoVan.MatchType.StrongString) & "'"
                    SqlQueryAppo = SqlQueryAppo & " OR USERAPPROVAZIONE = '" & Utility.ValidateString(If(Login.Utente, ""), TelnoVan.TelnoVan.MatchType.StrongString) & "')"
                End If
            End If

            ' All, Mine and Approved limit rows to the logged employee's own requests.
            ' ApprovedLogged, Approving and Consumed show requests where the user is responsible
            ' or the employee is a subordinate, unless the user is in LISTAUTENTIHR.
            Select Case Type
                Case HumanResources.PermitInfoType.All
                    ' All uses the same employee filter as Mine, without the approval-state
                    ' condition.
                    SqlQueryAppo = SqlQueryAppo & " AND DIPENDENTE = '" & codice_dipendente_loggato & "'"

                Case HumanResources.PermitInfoType.Mine
                    SqlQueryAppo = SqlQueryAppo & " AND DIPENDENTE = '" & codice_dipendente_loggato & "'"
                    ' Mine excludes the NonChiuso and NonConsuntivato states, while Approved below
                    ' keeps only those two states.
                    SqlQueryAppo = SqlQueryAppo & " AND STATOAPPROVAZIONE NOT IN (" & CInt(RichiestaPermessoStatoApprovazione.NonChiuso) & "," & CInt(RichiestaPermessoStatoApprovazione.NonConsuntivato) & ")"
                Case HumanResources.PermitInfoType.Approved
                    SqlQueryAppo = SqlQueryAppo & " AND DIPENDENTE = '" & codice_dipendente_loggato & "'"
                    SqlQueryAppo = SqlQueryAppo & " AND STATOAPPROVAZIONE IN (" & CInt(RichiestaPermessoStatoApprovazione.NonChiuso) & "," & CInt(RichiestaPermessoStatoApprovazione.NonConsuntivato) & ")"
                Case HumanResources.PermitInfoType.ApprovedLogged
                    ' ApprovedLogged also includes requests still DaApprovare.
                    SqlQueryAppo = SqlQueryAppo & " AND STATOAPPROVAZIONE IN (" & CInt(RichiestaPermessoStatoApprovazione.DaApprovare) & "," & CInt(RichiestaPermessoStatoApprovazione.NonChiuso) & "," & CInt(RichiestaPermessoStatoApprovazione.NonConsuntivato) & ")"
                    If Not ("," & AllUsers & ",").Contains("," & If(Login.Utente, "").Trim & ",") Then
                        SqlQueryAppo = SqlQueryAppo & " AND (RESPONSABILE = '" & codice_dipendente_loggato & "'"

                        If Collaboratori IsNot Nothing Then
                            SqlQueryAppo = SqlQueryAppo & " OR DIPENDENTE IN ('" & String.Join("','", Collaboratori.Cast(Of String)) & "')"
                        End If
                        SqlQueryAppo = SqlQueryAppo & ")"
                    End If

                Case HumanResources.PermitInfoType.Approving
                    SqlQueryAppo = SqlQueryAppo & " AND STATOAPPROVAZIONE IN (" & CInt(RichiestaPermessoStatoApprovazione.DaApprovare) & ")"

                    If Not ("," & AllUsers & ",").Contains("," & If(Login.Utente, "").Trim & ",") Then
                        SqlQueryAppo = SqlQueryAppo & " AND (RESPONSABILE = '" & codice_dipendente_loggato & "'"

                        If Collaboratori IsNot Nothing Then
                            SqlQueryAppo = SqlQueryAppo & " OR DIPENDENTE IN ('" & String.Join("','", Collaboratori.Cast(Of String)) & "')"
                        End If
                        SqlQueryAppo = SqlQueryAppo & ")"
                    End If

                Case HumanResources.PermitInfoType.Consumed ' Consuntivate

                    SqlQueryAppo = SqlQueryAppo & " AND STATOAPPROVAZIONE IN (" & CInt(RichiestaPermessoStatoApprovazione.NonChiuso) & "," & CInt(RichiestaPermessoStatoApprovazione.NonConsuntivato) & ")"

                    If Not ("," & AllUsers & ",").Contains("," & If(Login.Utente, "").Trim & ",") Then
                        SqlQueryAppo = SqlQueryAppo & " AND (RESPONSABILE = '" & codice_dipendente_loggato & "'"

                        If Collaboratori IsNot Nothing Then
                            SqlQueryAppo = SqlQueryAppo & " OR DIPENDENTE IN ('" & String.Join("','", Collaboratori.Cast(Of String)) & "')"
                        End If
                        SqlQueryAppo = SqlQueryAppo & ")"
                    End If


                Case Else
                    ' Any other enum value ends the call with an error response.
                    Throw New Exception("Invalid type value" & CInt(Type))
            End Select

            ' Searches the note text. For the three manager-facing types it also matches employees
            ' whose full name contains the query. The outer parentheses keep the OR from escaping
            ' the AND conditions built above.
            If query.IsNotEmpty Then
                SqlQueryAppo &= $" AND (NOTA LIKE '%{Utility.ValidateString(query, TelnoVan.TelnoVan.MatchType.StrongString)}%'"

                If Type = HumanResources.PermitInfoType.ApprovedLogged OrElse
                    Type = HumanResources.PermitInfoType.Consumed OrElse
                    Type = HumanResources.PermitInfoType.Approving Then
                    SqlQueryAppo &= $" OR DIPENDENTE IN (SELECT CODICE FROM an_hr_dipendenti WHERE CONCAT(NOME,' ',COGNOME) LIKE '%{Utility.ValidateString(query, TelnoVan.TelnoVan.MatchType.StrongString)}%')"
                End If

                SqlQueryAppo &= ")"
            End If


            SqlQuery = SqlQuery & SqlQueryAppo
            Dim last_elem As Integer = 0
            ' Keyset paging: only rows that come after the row with the key from pw-last-id in the
            ' order below are returned (CHIAVE below it, or for Consumed and Approved approval date
            ' and CHIAVE below its own). A missing, non-numeric, zero or negative header gives the
            ' first page.
            Integer.TryParse(If(GetDataFromHeaders(ctx, "pw-last-id"), ""), last_elem)
            If last_elem > 0 Then
                If Type = HumanResources.PermitInfoType.Consumed OrElse Type = HumanResources.PermitInfoType.Approved Then
                    ' The row-value comparison follows the DATAAPPROVAZIONE DESC, CHIAVE DESC
                    ' order. If the last row had date D and key 50, the next page holds rows with
                    ' an earlier date, or with date D and a key below 50.
                    SqlQuery &= $" AND (DATAAPPROVAZIONE, CHIAVE) < (SELECT DATAAPPROVAZIONE, CHIAVE FROM dt_giustif_rich WHERE CHIAVE = {last_elem})"
                Else
                    SqlQuery &= $" AND CHIAVE < {last_elem}"
                End If
            End If


            SqlQuery = SqlQuery & " ORDER BY "

            ' The sort order must match the paging filter above, or pages would skip or repeat
            ' rows.
            If Type = HumanResources.PermitInfoType.Consumed OrElse Type = HumanResources.PermitInfoType.Approved Then
                SqlQuery = SqlQuery & " DATAAPPROVAZIONE DESC, "
            End If

            SqlQuery = SqlQuery & " CHIAVE DESC"
            Dim items_per_pageTMP As String = GetDataFromHeaders(ctx, "pw-max-elements")

            Dim max_element As Integer = 0
            ' A missing, non-numeric, zero or negative pw-max-elements header gives pages of 100
            ' rows.
            Int32.TryParse(If(items_per_pageTMP, ""), max_element)

            If max_element <= 0 Then
                max_element = 100
            End If

            ' The offset is always 0, because paging moves through the pw-last-id filter, not through
            ' the offset.
            SqlQuery &= Utility.SQL_Paginate(0, max_element)

            ' A Nothing enumerator marks a query failure and is reported as 500 through the status
            ' variable.
            Dim Rs_Elenco_permessi As IEnumerator(Of DataRow) = Utility.GetIEnumerator(Db_connection, SqlQuery)
            If Rs_Elenco_permessi Is Nothing Then
                status = HttpStatusCode.InternalServerError
                Throw New Exception("er_GetIEnumerable_GetReports")
            End If


            Dim login_list As New Dictionary(Of String, Utente)

            Dim last_id As Integer = 0

            Dim permit_list As New List(Of HumanResources.PermitInfo)

            While Rs_Elenco_permessi.MoveNext()
                Dim richiesta As FunzioniHR.RichiestaPermesso = FR_HR.RiempiStrutturaRichiestaPermesso(Rs_Elenco_permessi)
                ' PermitInfo reads through both connections, so they must stay open until this
                ' loop ends.
                Dim pinfo = New HumanResources.PermitInfo(richiesta, Me.Login, Utility, Db_connection, Db_connectionMapping, dizionario_link, Me.Login.Lingua)

                permit_list.Add(pinfo)
                ' last_id ends as the key of the last row returned. With no rows it stays 0, and
                ' sending 0 back returns the first page again.
                last_id = pinfo.Key
            End While

            ctx.OutgoingResponse.Headers("pw-last-id") = CStr(last_id)
            Db_connection.Close()
            Db_connectionMapping.Close()

            ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK
            Return New GetResult(Of List(Of TelnoVanWS.HumanResources.PermitInfo))(permit_list, "")

        Catch ex As Exception
            Log(ex)
            ctx.OutgoingResponse.StatusCode = If(status <> HttpStatusCode.OK, status, ex.StatusCode)
            ' This method returns the exception's Message, not its Description as the complaint
            ' methods do.
            Return New GetResult(Of List(Of TelnoVanWS.HumanResources.PermitInfo))(Nothing, ex.Message)
        Finally
            If Not Db_connection.State = ConnectionState.Closed Then Db_connection.Close()
            If Not Db_connectionMapping.State = ConnectionState.Closed Then Db_connectionMapping.Close()
        End Try
    End Function

#End Region

End Class
