' Serves the HR and mobile endpoints of this service over ODBC: bulk approval or rejection of
' permit requests, reading, creating, updating and deleting expense notes, a code and description
' lookup driven by request headers, and notifications since a last sync. Every public endpoint
' except getNotes first passes the request to FunzioniWS.InterceptRequest, then opens its own
' connections from the strings held in Login and closes them again in a Finally block. The
' constructor loads Login from web.config, captures the current WebOperationContext into ctx and
' fills tableLookUp, which getCodeValueList reads. Writing endpoints commit their transactions at
' the end and roll them back in the catch, and most failures are logged through Log.
Imports System.Data.Odbc
Imports TelnoVan.Extensions
Imports TelnoVanWS.HumanResources
Imports TelnoVanWS.ActivityReport
Imports System.Net
Imports TelnoVanWS.PegasoMobile
Imports System.Runtime.Caching
Imports PWReport
Imports Newtonsoft.Json
Imports System.Data.OleDb
Imports TelnoVanWS
Imports TelnoVan
Imports System.Web
Imports System.IO
Imports PWKernel
Imports System.ServiceModel.Web
Imports System.Text.Encoding
Imports PWKernel.FunzioniMagazzino
Imports PWReport.PWReport
Imports PWKernel.FunzioniPegasoWeb
Imports System.Runtime.Remoting.Channels
Imports PWKernel.FunzioniScadenziario
Imports PWKernel.FunzioniFatture
Imports PWKernel.FunzioniTabelle
Imports PWKernel.FunzioniProduzione
Imports PWKernel.FunzioniConfigWritings
Imports TelnoVanWS.ComplaintPortal
Imports PWKernel.FunzioniModuloAdmin
Imports PWKernel.FunzioniHR
Imports PWKernel.FunzioniNoteSpesa

Partial Public Class PegasoMobile
    Implements TelnoVanWS.ActivityReport.IActivityReport
    Implements TelnoVanWS.ComplaintPortal.ICommercialComplaintsAPI
    Implements TelnoVanWS.PegasoMobile.IPegasoMobile
    Implements IHumanResourcesAPI

    ''' <summary>
    ''' Connection strings, company, user and language used by every method of the instance; the
    ''' constructor replaces this starting value with the one read from web.config.
    ''' </summary>
    Private Login As New TelnoVan.TelnoVan.StrutturaLogin

#Region "Endpoint per Gestione Presenze"
    ''' <summary>
    ''' Sets every request key in Obj.Keys to Approved or Rejected, according to Obj.Approved, and
    ''' returns the keys actually changed. A key that is missing, no longer pending or outside the
    ''' caller's authority is left out of the list rather than failing the call.
    ''' </summary>
    Public Function ChangeMultiApproval(Obj As MultiPermitApproval) As TelnoVanWS.GetResult(Of List(Of Integer)) Implements IHumanResourcesAPI.ChangeMultiApproval
        ' This holds the status the response should carry if the call fails. Checks set it just
        ' before they throw, and only the outer catch reads it.
        Dim HttpStatusCode As HttpStatusCode = HttpStatusCode.OK

        'Dichiara le connessioni al DB
        Dim DBAtz As OdbcConnection = New OdbcConnection
        ' DBAziendaData and DBAtz both open the company database. Only DBAziendaData gets a
        ' transaction; DBAtz is used for employee reads and is handed to the state change as well.
        Dim DBAziendaData As OdbcConnection = New OdbcConnection
        Dim DBAziendaDataTran As OdbcTransaction = Nothing

        ' DBPw and DBData both open the main database, each with its own transaction, and all
        ' three transactions go to CambiaStatoApprovazioneRichiesta.
        Dim DBPw As OdbcConnection = New OdbcConnection
        Dim DBPWTran As OdbcTransaction = Nothing

        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try

            ' This runs before any check or connection, as in the other endpoints of this class.
            FunzioniWS.InterceptRequest(ctx)

            If Obj Is Nothing Then
                HttpStatusCode = HttpStatusCode.BadRequest
                Throw New Exception("Invalid data")
            End If

            'Apre la connessione al DB
            DBPw.ConnectionString = Login.DBString
            ' DBPw has to be open before ValidaRequest, which takes it together with ctx and
            ' Login.
            DBPw.Open()

            Dim UtenteLogin As PWKernel.FunzioniWS.MobileAccess = FunzioniWS.ValidaRequest(DBPw, ctx, Login)

            Utility = New TelnoVan.TelnoVan(Login)

            DBAziendaData.ConnectionString = Login.DBAziendaString
            DBAziendaData.Open()

            DBAtz.ConnectionString = Login.DBAziendaString
            DBAtz.Open()
            DBAziendaDataTran = DBAziendaData.BeginTransaction

            Dim Sicurezza As Dictionary(Of String, String) = Utility.GetFunctions(DBPw, "HR_GestDipendenti", "", True) 'Dictionary(Of Sottokey, Value) Value = "" (Accessibile), Value = Not "" (NON Accessibile) Sempre case OFF
            Dim Parametri As Dictionary(Of String, String) = Utility.GetParameters(DBPw, "HR_GestDipendenti", "", True) 'Dictionary(Of Param, Valore) Tutti i parametri con le relative chiavi Sempre case OFF

            'Funzioni HR
            Dim FunzioniHR As FunzioniHR = New FunzioniHR(Login)

            Dim FunzioniPW As New FunzioniPegasoWeb(Login)

            'Imposta utenti supervisori da Param
            Dim AdminManager As String = ""
            ' LISTAUTENTIHR is read as a comma-separated list of user names whose holders may
            ' approve any request. Appending "" turns a Nothing value into an empty string before
            ' Trim.
            If Parametri.ContainsKey("LISTAUTENTIHR") AndAlso (Parametri("LISTAUTENTIHR") & "").Trim <> "" Then AdminManager = (Parametri("LISTAUTENTIHR") & "").Trim

            'recupero localizer
            Dim dicLocalizer As Dictionary(Of String, String) = Utility.GetDictionary(Login.Lingua, Login.RootPath & "\PWNET\Applications\HR_GestDipendenti\Dictionary", "application")


            'Utente loggato
            Dim IdDipendente = FunzioniPW.RecuperaDipendenteLegatoAdUtente(DBPw, Login.Azienda, Login.Utente)

            ' A login user with no linked employee cannot be placed in the hierarchy, so the call
            ' stops with 500.
            If IdDipendente Is Nothing Then
                HttpStatusCode = HttpStatusCode.InternalServerError
                Throw New Exception("Errore nel recupero del dipendente")
            End If

            Dim DatiDipendenteLoggato As DatiHrDipendente = FunzioniHR.PrelevaAnagraficaDatiHR(DBAtz, IdDipendente)

            ' An employee code that yields no HR record gives 400.
            If DatiDipendenteLoggato.Codice.IsEmpty Then
                HttpStatusCode = HttpStatusCode.BadRequest
                Throw New Exception($"Impossibile trovare il dipendente con codice '{IdDipendente}'")
            End If

            ' Users with no approval right are refused outright. This also makes the
            ' ApprovazionePermessi test in the per-key check below always true.
            If DatiDipendenteLoggato.ApprovazionePermessi = PermessoApprovazione.None Then
                HttpStatusCode = HttpStatusCode.Unauthorized
                Throw New Exception("Non autorizzato ad approvare permessi")
            End If

            'Recupera nodi sottostanti Approvatori
            Dim NodiSottostanti As New ArrayList
            ' The subtree holds the employee codes under the logged employee, and it is used only
            ' by the per-key authority check. If the lookup returns Nothing, the exception carries
            ' no status of its own, so the outer catch falls back to the exception's StatusCode.
            If IdDipendente.Trim <> "" Then

                'Albero dei nodi sottostanti
                NodiSottostanti = FunzioniHR.RecuperaAlberoCompletoDipendentiSottopostiDaResponsabile(DBAtz, IdDipendente.Trim)

                If NodiSottostanti Is Nothing Then Throw New Exception($"er_RecuperaAlberoCompletoDipendentiSottopostiDaResponsabile_{IdDipendente.Trim}")
            End If

            Dim ChiaviProcesse As New List(Of Integer)

            DBData.ConnectionString = Login.DBString
            DBData.Open()
            ' The main-database transactions start only after the read-only checks above have
            ' passed. The company transaction was already opened with its connection.
            DBDataTran = DBData.BeginTransaction


            DBPWTran = DBPw.BeginTransaction

            ' Each key is handled on its own. HttpStatusCode is not reset between keys, so after a
            ' refused key it keeps that key's code (for example 404) for any later failure.
            For Each ChiaveRichiesta As Integer In Obj.Keys

                ' Only a failure flagged InternalServerError leaves the loop. Any other exception,
                ' including one raised inside the helper calls while the status is still OK, just
                ' drops that key from the result.
                Try

                    'Recupera richiesta permesso
                    Dim RichiestaPermesso As RichiestaPermesso = FunzioniHR.RecuperaRichiestaPermesso(DBAziendaData, DBAziendaDataTran, ChiaveRichiesta)

                    'Controllo la richiesta
                    If RichiestaPermesso.Chiave <= 0 Then
                        HttpStatusCode = HttpStatusCode.NotFound
                        Throw New Exception($"er_RecuperaRichiestaPermesso_{ChiaveRichiesta}")
                    End If

                    ' Only requests still in the Requested state can be changed, so a request that
                    ' was already approved or rejected is skipped.
                    If RichiestaPermesso.StatoApprovazione <> Approvazione.Requested Then
                        HttpStatusCode = HttpStatusCode.Forbidden
                        Throw New Exception($"Impossibile approvare una richiesta non rilasciata")
                    End If

                    'Controlli utente 
                    If RichiestaPermesso.Responsabile <> IdDipendente AndAlso Not AdminManager.Split(","c).Contains(Login.Utente) AndAlso
                        (Not (((DatiDipendenteLoggato.Codice & "") = "" OrElse
                        DatiDipendenteLoggato.ApprovazionePermessi <> PermessoApprovazione.None) AndAlso
                        (NodiSottostanti IsNot Nothing AndAlso NodiSottostanti.Contains(RichiestaPermesso.Dipendente))) OrElse
                        Not NodiSottostanti.Contains(RichiestaPermesso.Responsabile)) Then
                        HttpStatusCode = HttpStatusCode.Unauthorized
                        Throw New Exception("Non autorizzato ad approvare la richiesta")
                    End If

                    'cambio stato
                    Dim NuovoStatoApprovato As Approvazione = If(Obj.Approved, Approvazione.Approved, Approvazione.Rejected)

                    ' The state change writes through all three connections inside their
                    ' transactions. A False result is flagged 500, so the loop is left and
                    ' everything written so far is rolled back.
                    If Not FunzioniHR.CambiaStatoApprovazioneRichiesta(DBAtz, DBAziendaData, DBAziendaDataTran, DBPw, DBPWTran, DBData, DBDataTran, ChiaveRichiesta, NuovoStatoApprovato, "") Then
                        HttpStatusCode = HttpStatusCode.InternalServerError
                        Throw New Exception($"er_CambiaStatoApprovazioneRichiesta_{ChiaveRichiesta}_{CInt(NuovoStatoApprovato)}")
                    End If

                    ChiaviProcesse.Add(RichiestaPermesso.Chiave)
                Catch ex As Exception
                    ' A request refused by the checks above is skipped, as nothing of it is written yet; a
                    ' state change that failed partway fails the whole call, so that it is rolled back.
                    If HttpStatusCode = HttpStatusCode.InternalServerError Then Throw
                End Try

            Next

            ' The transactions are committed one after another. The first two are cleared after
            ' their commit so that the catch block will not try to roll them back.
            DBAziendaDataTran.Commit()
            DBAziendaDataTran = Nothing
            DBPWTran.Commit()
            DBPWTran = Nothing
            DBDataTran.Commit()

            DBAziendaData.Close()
            DBPw.Close()
            DBData.Close()
            DBAtz.Close()

            'Return
            Return New GetResult(Of List(Of Integer))(ChiaviProcesse, "")

        Catch ex As Exception
            Log(ex)

            If DBAziendaDataTran IsNot Nothing Then DBAziendaDataTran.Rollback()
            If DBPWTran IsNot Nothing Then DBPWTran.Rollback()
            ' After the rollback, the response status is the one set by the failing check, or,
            ' when none was set, the one the StatusCode extension derives from the exception. The
            ' body then carries no data and only the message.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()

            'Visualizza errore
            ctx.OutgoingResponse.StatusCode = If(HttpStatusCode = HttpStatusCode.OK, ex.StatusCode, HttpStatusCode)

            Return New GetResult(Of List(Of Integer))(Nothing, ex.Message)
        Finally
            ' Closing runs on both paths, so a connection left open by an early throw is released.
            If DBAziendaData.State <> ConnectionState.Closed Then DBAziendaData.Close()
            If DBAtz.State <> ConnectionState.Closed Then DBAtz.Close()
            If DBPw.State <> ConnectionState.Closed Then DBPw.Close()
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function


#End Region

    ''' <summary>
    ''' Log uses this name when Login.Utente is empty.
    ''' </summary>
    Private Const LogUser As String = "WS_Pegaso"

    ''' <summary>
    ''' Utility is rebuilt after each change to Login, and the last build follows setting the user
    ''' to WFCService. FunzioniWS, ctx and tableLookUp are filled only after Login is final.
    ''' </summary>
    Public Sub New()

        'Inizializza i parametri per leggere le funzioni
        Utility = New TelnoVan.TelnoVan(Login)
        Login = Utility.CaricaLoginWebConfig(System.Configuration.ConfigurationManager.AppSettings)
        Utility = New TelnoVan.TelnoVan(Login)

        Login.Utente = "WFCService"
        Utility = New TelnoVan.TelnoVan(Login)

        'Inizializza le funzioni di controllo accessi.
        FunzioniWS = New FunzioniAccessiWS(Login)

        ' ctx is taken once, from the operation context that is current when the instance is
        ' built, and all the endpoints read headers from it and write statuses to it.
        ctx = WebOperationContext.Current
        initTableLookUp()
    End Sub

#Region "NoteSpeseMobile"
    ''' <summary>
    ''' Returns the expense-note headers stored for one user. A Nothing user becomes an empty
    ''' string, and the query has no error handling, so any failure propagates to the caller.
    ''' </summary>
    Public Function getNotes(ByVal User As String) As List(Of SelnovanMobile.notaSpesa)
        Dim result As New List(Of SelnovanMobile.notaSpesa)
        Using DBAzienda As New OdbcConnection(Login.DBAziendaString)
            DBAzienda.Open()
            Using DBCommand = DBAzienda.CreateCommand()
                DBCommand.CommandText = "SELECT * FROM dt_notaspesa WHERE USER = ?"
                ' ODBC binds parameters by position to the ?, so the name given here has no
                ' effect.
                DBCommand.Parameters.AddWithValue("@USER", If(User, ""))
                Dim DBDA As New OdbcDataAdapter(DBCommand)
                Dim DBTable As New DataTable
                DBDA.Fill(DBTable)
                For Each row As DataRow In DBTable.Rows
                    ' A NULL in any mapped column makes its conversion throw, which ends the whole
                    ' call. key carries the app's own userKey, while pwKey carries the server-side
                    ' id that updateNote and deleteNote expect.
                    result.Add(New SelnovanMobile.notaSpesa With {
                        .key = CInt(row("userKey")),
                        .number = CStr(row("number")),
                        .date = CInt(row("date")),
                        .description = CStr(row("description")),
                        .paymentState = CType(CInt(row("paymentState")), FunzioniNoteSpesa.StatoPagamento),
                        .total = CDec(row("total")),
                        .approvedTotal = CDec(row("approvedTotal")),
                        .paidTotal = CDec(row("paidTotal")),
                        .user = CStr(row("user")),
                        .pwKey = DirectCast(row("id"), Integer?)
                    })
                Next
            End Using
            DBAzienda.Close()
        End Using
        Return result
    End Function
    ''' <summary>
    ''' Maps a search application and then a search type to the table that getCodeValueList queries.
    ''' The keys use the default case-sensitive comparer, so the headers must read exactly NotaSpese
    ''' and TipoSpesa.
    ''' </summary>
    Private Sub initTableLookUp()
        tableLookUp = New Dictionary(Of String, Dictionary(Of String, TableDefinition))
        tableLookUp.Add("NotaSpese", New Dictionary(Of String, TableDefinition))
        tableLookUp("NotaSpese").Add("TipoSpesa", New TableDefinition With {.DBConnString = Login.DBAziendaString, .TableName = "an_notespesa_tipo", .CodeField = "CODICE", .DescriptionField = "DESCRIZIONE"})
    End Sub

    ''' <summary>
    ''' Both levels of tableLookUp are chosen from request headers, and searchQuery only narrows the
    ''' rows. Every failure is returned as success False with the message in strError, and the HTTP
    ''' status is left untouched.
    ''' </summary>
    Public Function getCodeValueList(searchQuery As String) As searchResult Implements IPegasoMobile.getCodeValueList
        Dim DBAzienda As New OdbcConnection
        Dim searchRes As New searchResult

        Try
            FunzioniWS.InterceptRequest(ctx)
            'ricerca dati applicazione
            Dim searchApp As String = (ctx.IncomingRequest.Headers("Search-Application") & "").Trim
            ' An empty header and an unknown name give different errors, so a client can tell
            ' which header is wrong. The same holds for Search-Type below.
            If searchApp = "" Then Throw New Exception("er_SearchApplicationNotSet")
            If Not tableLookUp.ContainsKey(searchApp) Then Throw New Exception("er_SearchApplicationNotFound")

            'ricerca tipo dato applicazione
            Dim searchType As String = (ctx.IncomingRequest.Headers("Search-Type") & "").Trim
            If searchType = "" Then Throw New Exception("er_SearchTypeNotSet")
            If Not tableLookUp(searchApp).ContainsKey(searchType) Then Throw New Exception("er_SearchTypeNotFound")

            'recupera tabella
            Dim TableDefinition As TableDefinition = tableLookUp(searchApp)(searchType)
            Dim Conditions As New List(Of String)

            'filtra per soggetto comune se previsto
            If TableDefinition.FilterCompany AndAlso (TableDefinition.CompanyField & "").Trim <> "" Then
                ' This keeps rows with no company or with the login's company. For example, with
                ' company field AZ and company 01, it adds (AZ IS NULL OR AZ = '' OR AZ = '01' ).
                Conditions.Add("(" & (TableDefinition.CompanyField & "").Trim & " IS NULL OR " & (TableDefinition.CompanyField & "").Trim & " = '' OR " & (TableDefinition.CompanyField & "").Trim & " = '" & Login.Azienda & "' )")
            End If

            'filtra su dato attivo
            If TableDefinition.OnlyActiveData Then
                ' Active rows are those whose STATO column is NULL or empty. The column name is
                ' fixed here, so it must exist in any table where OnlyActiveData is set.
                Conditions.Add("(STATO IS NULL OR STATO = '')")
            End If

            'filtra da query ricerca
            If (searchQuery & "").Trim <> "" Then
                ' The cleaned query text is matched as a substring of either the code or the
                ' description.
                Conditions.Add(" (" & TableDefinition.CodeField & " LIKE '%" & Utility.ValidateString(searchQuery, TelnoVan.TelnoVan.MatchType.ALLOW_ONLY_ALPHANUMERIC_DOT_COMMA_AND_SPACE) & "%' OR " & TableDefinition.DescriptionField & " LIKE '%" & Utility.ValidateString(searchQuery, TelnoVan.TelnoVan.MatchType.ALLOW_ONLY_ALPHANUMERIC_DOT_COMMA_AND_SPACE) & "%')")
            End If

            'filtra condizioni
            If (TableDefinition.OtherConditions & "").Trim <> "" Then
                ' OtherConditions is added as written, wrapped in no parentheses, and joined to
                ' the others with AND.
                Conditions.Add(TableDefinition.OtherConditions)
            End If

            DBAzienda.ConnectionString = TableDefinition.DBConnString
            DBAzienda.Open()

            Dim strQuery = "SELECT " & TableDefinition.CodeField & " AS CODICE," & TableDefinition.DescriptionField & " AS DESCRIZIONE FROM " & TableDefinition.TableName

            If Conditions.Count > 0 Then
                ' For TipoSpesa with the company and active filters off and a query of taxi, which
                ' holds only letters, the statement becomes: SELECT CODICE AS CODICE,DESCRIZIONE
                ' AS DESCRIZIONE FROM an_notespesa_tipo WHERE (CODICE LIKE '%taxi%' OR DESCRIZIONE
                ' LIKE '%taxi%').
                strQuery &= " WHERE " & String.Join(" AND ", Conditions.ToArray)
            End If

            ' A Nothing enumerator from Utility means the query failed, which is reported
            ' separately from an empty result.
            Dim DBData As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBAzienda, strQuery)

            If DBData Is Nothing Then
                Throw New Exception("er_CouldNotLoadData")
            End If

            searchRes.resultList = New List(Of searchCodeValue)

            While DBData.MoveNext
                ' The CODICE and DESCRIZIONE aliases set in the SELECT let this mapping work the
                ' same for every table definition.
                searchRes.resultList.Add(New searchCodeValue With {.code = DBData.Current("CODICE"), .value = DBData.Current("DESCRIZIONE")})
            End While

            DBAzienda.Close()

            searchRes.success = True
            searchRes.strResult = ""
            searchRes.strError = ""

            Return searchRes
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            searchRes.success = False
            searchRes.strError = ex.Message
            Return searchRes
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts the header and then each row inside one transaction, and answers with the note
    ''' carrying the new server ids in pwKey. Any failed insert rolls everything back and returns
    ''' the note with result False and the error text.
    ''' </summary>
    Public Function createNote(ByVal note As notaSpesaSync) As notaSpesaSync Implements IPegasoMobile.createNote
        'apre connessione database azienda
        Dim DBAzienda As New OdbcConnection
        Dim DBAziendaTran As OdbcTransaction = Nothing
        Dim output As notaSpesaSync = note
        Try
            FunzioniWS.InterceptRequest(ctx)
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction

            'inserisce nota
            Dim newNotaKey = inserisciNotaSpesa(DBAzienda, DBAziendaTran, note.header)
            ' The insert helpers log their own failures and return Integer.MinValue, so any value
            ' of zero or below means the insert failed.
            If newNotaKey <= 0 Then Throw New Exception("er_inseriscinotaspesa")

            output.header = New SelnovanMobile.notaSpesa(output.header) With {.pwKey = newNotaKey}

            'inserisce righe
            output.rows = New List(Of notaSpesaRow)
            For Each r In note.rows
                Dim newRowKey = inserisciRigaNotaSpesa(DBAzienda, DBAziendaTran, r)
                If newRowKey <= 0 Then Throw New Exception("er_inserisciriganotaspesa")

                output.rows.Add(New notaSpesaRow(r) With {.pwKey = newRowKey})
            Next

            DBAziendaTran.Commit()
            DBAzienda.Close()

            output.result = True

            Return output
        Catch ex As Exception
            Log(ex)
            If DBAziendaTran IsNot Nothing Then DBAziendaTran.Rollback()
            output.result = False
            output.error = ex.Message
            Return output
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function
    ''' <summary>
    ''' Both updateNote and deleteNote go through salvaNotaSpesa and report only success or failure.
    ''' The details of a failure are left in the log.
    ''' </summary>
    Public Function updateNote(ByVal note As notaSpesaSync) As Boolean Implements IPegasoMobile.updateNote
        Return salvaNotaSpesa(note, True)
    End Function
    Public Function deleteNote(ByVal note As notaSpesaSync) As Boolean Implements IPegasoMobile.deleteNote
        Return salvaNotaSpesa(note, False)
    End Function

    ''' <summary>
    ''' Toglie le righe della nota (legate come le scrive createNote: noteId = chiave della nota
    ''' nell'app, userKey), poi aggiorna la testata e inserisce le righe inviate, o elimina la nota.
    ''' Una nota sconosciuta risponde False.
    ''' </summary>
    Private Function salvaNotaSpesa(ByVal note As notaSpesaSync, ByVal Aggiorna As Boolean) As Boolean
        Dim DBAzienda As New OdbcConnection
        Dim DBAziendaTran As OdbcTransaction = Nothing
        Try
            FunzioniWS.InterceptRequest(ctx)
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction
            Dim h = note.header
            ' The note's rows are found through its userKey, because rows store the app's note key
            ' rather than the server id. A pwKey of Nothing becomes 0, which matches no header,
            ' since inserisciNotaSpesa hands out ids starting at 1.
            Dim DBCommand = New OdbcCommand("DELETE FROM dt_notaspesa_rows WHERE noteId = (SELECT userKey FROM dt_notaspesa WHERE id = ?)", DBAzienda, DBAziendaTran)
            DBCommand.Parameters.AddWithValue("@id", If(h.pwKey, 0))
            DBCommand.ExecuteNonQuery()
            DBCommand = New OdbcCommand("DELETE FROM dt_notaspesa WHERE id = ?", DBAzienda, DBAziendaTran)
            ' The command starts as the DELETE. For an update, its text is replaced and the six
            ' values are added before the id, matching the order of the ? marks, so the id is
            ' always bound last.
            If Aggiorna Then
                DBCommand.CommandText = "UPDATE dt_notaspesa SET number = ?, date = ?, description = ?, total = ?, user = ?, userKey = ? WHERE id = ?"
                For Each v As Object In {h.number & "", h.date, h.description & "", h.total, h.user & "", h.key}
                    DBCommand.Parameters.AddWithValue("@v", v)
                Next
            End If
            DBCommand.Parameters.AddWithValue("@id", If(h.pwKey, 0))
            ' Exactly one header row must be hit. For an unknown pwKey the count is 0, the
            ' exception rolls back the row deletion, and the caller gets False.
            If DBCommand.ExecuteNonQuery() <> 1 Then Throw New Exception("er_notaspesa_" & h.pwKey)
            ' Rows are written again only on update and only when the client sent a list. An
            ' update with rows set to Nothing therefore leaves the note with no rows.
            For Each r In If(Aggiorna AndAlso note.rows IsNot Nothing, note.rows, New List(Of notaSpesaRow))
                If inserisciRigaNotaSpesa(DBAzienda, DBAziendaTran, r) <= 0 Then Throw New Exception("er_inserisciriganotaspesa")
            Next
            DBAziendaTran.Commit()
            Return True
        Catch ex As Exception
            Log(ex)
            If DBAziendaTran IsNot Nothing Then DBAziendaTran.Rollback()
            Return False
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the new header id, or Integer.MinValue after logging any failure, and leaves commit
    ''' or rollback to the caller's transaction.
    ''' </summary>
    Private Function inserisciNotaSpesa(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal header As SelnovanMobile.notaSpesa) As Integer
        Try
            Dim DBCommand = DBData.CreateCommand
            DBCommand.Transaction = DBDataTran
            ' The new id is MAX(id)+1, read through a nested derived table because some engines
            ' refuse an INSERT whose direct subquery reads its own target table. An empty table
            ' gives 1, and ids up to 7 give 8. paymentState, approvedTotal and paidTotal all start
            ' at 0. Decimals are rounded to 6 places and any comma is turned into a dot, so
            ' 12.3456789 written under a comma culture as 12,345679 reaches SQL as 12.345679.
            DBCommand.CommandText = "INSERT INTO dt_notaspesa " &
                    "(id, number, date, description, paymentState, total, approvedTotal, paidTotal, user, userKey) " &
                    "VALUES ( " &
                    "  (SELECT COALESCE(MAX(id)+1,1) FROM (SELECT id FROM dt_notaspesa) AS NEWK), " &
                    "  '" & Utility.ValidateString(header.number, TelnoVan.TelnoVan.MatchType.ALLOW_ONLY_ALPHANUMERIC_DOT_COMMA_AND_SPACE) & "', " &
                    "  " & header.date & ", " &
                    "  '" & Utility.ValidateString(header.description, TelnoVan.TelnoVan.MatchType.ALLOW_ONLY_ALPHANUMERIC_DOT_COMMA_AND_SPACE) & "', " &
                    "  " & 0 & ", " &
                    "  " & Math.Round(header.total, 6).ToString.Replace(",", ".") & ", " &
                    "  0, " &
                    "  0, " &
                    "  '" & Utility.ValidateString(header.user, TelnoVan.TelnoVan.MatchType.ALLOW_ONLY_ALPHANUMERIC_DOT_COMMA_AND_SPACE) & "', " &
                    "  " & header.key &
                    ");"
            If DBCommand.ExecuteNonQuery() <> 1 Then Throw New Exception("er_INSERT dt_notaspesa")
            ' The key is read back as the highest id stored for the same user, inside the same
            ' transaction as the insert.
            DBCommand.CommandText = "SELECT MAX(id) FROM dt_notaspesa WHERE user = '" & Utility.ValidateString(header.user, TelnoVan.TelnoVan.MatchType.ALLOW_ONLY_ALPHANUMERIC_DOT_COMMA_AND_SPACE) & "'"
            Dim res = DBCommand.ExecuteScalar()
            If res Is DBNull.Value OrElse Not Integer.Parse(res) > 0 Then Throw New Exception("er_GET NEW KEY")
            Return Integer.Parse(res)
        Catch ex As Exception
            Log(ex)
            Return Integer.MinValue
        End Try
    End Function

    ''' <summary>
    ''' Rows are keyed like headers, with MAX(id)+1 over the whole rows table. noteId takes the
    ''' app-side noteKey, the same value salvaNotaSpesa matches against the header's userKey.
    ''' </summary>
    Private Function inserisciRigaNotaSpesa(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal row As notaSpesaRow) As Integer
        Try
            Dim DBCommand = DBData.CreateCommand
            DBCommand.Transaction = DBDataTran
            DBCommand.CommandText = "INSERT INTO dt_notaspesa_rows " &
                    "(id, noteId, type, date, expenceType, description, location, quantity, price, currency, exchangeRate, value, userKey) " &
                    "VALUES ( " &
                    "  (SELECT COALESCE(MAX(id)+1,1) FROM (SELECT id FROM dt_notaspesa_rows) AS NEWK), " &
                    "  " & row.noteKey & ", " &
                    "  " & row.type & ", " &
                    "  " & row.date & ", " &
                    "  '" & Utility.ValidateString(row.expenceType, TelnoVan.TelnoVan.MatchType.ALLOW_ONLY_ALPHANUMERIC_DOT_COMMA_AND_SPACE) & "', " &
                    "  '" & Utility.ValidateString(row.description, TelnoVan.TelnoVan.MatchType.ALLOW_ONLY_ALPHANUMERIC_DOT_COMMA_AND_SPACE) & "', " &
                    "  '" & Utility.ValidateString(row.location, TelnoVan.TelnoVan.MatchType.ALLOW_ONLY_ALPHANUMERIC_DOT_COMMA_AND_SPACE) & "', " &
                    "  " & Math.Round(row.quantity, 6).ToString.Replace(",", ".") & ", " &
                    "  " & Math.Round(row.unitPrice, 6).ToString.Replace(",", ".") & ", " &
                    "  '" & Utility.ValidateString(row.currency, TelnoVan.TelnoVan.MatchType.ALLOW_ONLY_ALPHANUMERIC_DOT_COMMA_AND_SPACE) & "', " &
                    "  " & Math.Round(row.exchangeRate, 6).ToString.Replace(",", ".") & ", " &
                    "  " & Math.Round(row.value, 6).ToString.Replace(",", ".") & ", " &
                    "  " & row.key &
                    ");"
            If DBCommand.ExecuteNonQuery() <> 1 Then Throw New Exception("er_INSERT dt_notaspesa")
            ' The new id is read back as the highest row id under that noteKey.
            DBCommand.CommandText = "SELECT MAX(id) FROM dt_notaspesa_rows WHERE noteId = " & row.noteKey
            Dim res = DBCommand.ExecuteScalar()
            If res Is DBNull.Value OrElse Not Integer.Parse(res) > 0 Then Throw New Exception("er_GET NEW KEY")
            Return Integer.Parse(res)
        Catch ex As Exception
            Log(ex)
            Return Integer.MinValue
        End Try
    End Function

#End Region

#Region "Notifications"
    ''' <summary>
    ''' Ritorna elenco notifiche da ora di ultima sincronizzazione
    ''' </summary>
    ''' <param name="lastSync">timestamp ultima sincronizzazione</param>
    Public Function getNotifications(ByVal lastSync As String) As GetResult(Of List(Of TelnoVanWS.PegasoMobile.Notifica)) Implements IPegasoMobile.getNotifications
        ' Returns the logged-in user's notifications created since lastSync, each with its
        ' application's colour code. Any failure, including an unparsable date, answers 400.
        Dim DBPW As New OdbcConnection
        Try
            FunzioniWS.InterceptRequest(ctx)
            DBPW.ConnectionString = Login.DBString
            DBPW.Open()


            ' The user comes from the pw-user header rather than from Login.
            Dim utente As String = TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "pw-user")

            If utente Is Nothing OrElse (utente & "").Trim = "" Then
                ctx.OutgoingResponse.StatusCode = HttpStatusCode.BadRequest
                Throw New Exception("User not provided")
            End If


            Dim lastSyncDate As Date
            ' In VB, Nothing compares equal to "", so an absent lastSync also leaves the date at
            ' its default value. Any other text is parsed with the server's current culture.
            If lastSync = "" Then
                lastSyncDate = Nothing
            Else
                lastSyncDate = Date.Parse(lastSync)
            End If

            Dim funzPwk As New FunzioniPegasoWeb(Login)

            Dim listaNot As List(Of FunzioniPegasoWeb.Notifica) = funzPwk.RecuperaNotifichePerUtente(utente, lastSyncDate)
            If listaNot Is Nothing Then Throw New Exception("er_RecuperaNotifichePerUtente_" & utente & "_" & lastSync)

            'recupera hex codes
            Dim appHexMap As New Dictionary(Of String, String)
            ' The colour map is loaded only when there is something to decorate. The first HEX
            ' read for a program wins, and a NULL HEX is stored as an empty string.
            If listaNot.Count > 0 Then
                'recupera codici esadecimali configurati per le applicazioni
                Dim strQueryHex = "SELECT DISTINCT PROGRAMMA, HEX FROM vl_app_argo"
                Dim hexdata = Utility.GetIEnumerator(DBPW, strQueryHex)
                While hexdata.MoveNext
                    If Not appHexMap.ContainsKey(hexdata.Current("PROGRAMMA")) Then
                        appHexMap.Add(hexdata.Current("PROGRAMMA"), hexdata.Current("HEX") & "")
                    End If
                End While
            End If

            ' The 004 DTO maps each kernel notification, with the application's colour from appHexMap.
            Dim res As List(Of TelnoVanWS.PegasoMobile.Notifica) = listaNot.Select(Function(a) New TelnoVanWS.PegasoMobile.Notifica(a, appHexMap)).ToList

            DBPW.Close()
            Return New GetResult(Of List(Of TelnoVanWS.PegasoMobile.Notifica))(res, "")
        Catch ex As Exception
            Log(ex)
            ' This status overwrites any status set earlier, including the one set for a missing
            ' user.
            ctx.OutgoingResponse.StatusCode = HttpStatusCode.BadRequest
            Return New GetResult(Of List(Of TelnoVanWS.PegasoMobile.Notifica))(Nothing, ex.Message)
        Finally
            If DBPW.State <> ConnectionState.Closed Then DBPW.Close()
        End Try

    End Function

#End Region


    ''' <summary>
    ''' Logs under the current login user, or under LogUser when Login.Utente is empty, at the level
    ''' the LogLevel extension takes from the exception.
    ''' </summary>
    Private Sub Log(ex As Exception)
        Utility.LogRecord(ex, If(Not Login.Utente.IsEmpty(), Login.Utente, LogUser), ex.LogLevel)
    End Sub

End Class
