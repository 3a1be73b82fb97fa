' Serves two web contracts. One is a code/description lookup that builds its SQL query from two
' request headers. The other is a support portal API that lists, reads, creates, comments on,
' attaches to, closes and reopens tickets across the companies a user is linked to. Portal
' operations follow one order: InterceptRequest, open the system connection, ValidaRequest to fill
' Login with the caller, rebuild Utility, open the company data connection. When the requested
' company differs from Login.Azienda, Login and Utility are swapped to that company's login, with
' the caller's user, group and language copied over. RecuperaConfigurazione derives the caller's
' linked entities, companies, states, arguments and types, and the single-ticket operations check
' access by matching the ticket's CodiceElemento against those entities for the requested company.
Imports System.Data.Odbc
Imports System.ServiceModel.Web
Imports System.Net
Imports System.Configuration
Imports System.Collections.Specialized
Imports PWKernel
Imports PWKernel.FunzioniTicket
Imports PWKernel.FunzioniWS
Imports TelnoVan
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions

Imports TelnoVanWS
Imports TelnoVanWS.SupportPortal
Imports TelnoVanWS.ServiceModelExt

''' <summary>
''' PerCall makes WCF build a new instance for every request, so the constructor runs each time and
''' the Login and Utility fields reassigned inside an operation only live for that one request.
''' </summary>
<System.ServiceModel.ServiceBehavior(InstanceContextMode:=System.ServiceModel.InstanceContextMode.PerCall)>
Public Class PegasoPortals
    Implements TelnoVanWS.PegasoPortals.IPegasoPortals
    Implements TelnoVanWS.SupportPortal.ISupportAPI


    ''' <summary>
    ''' Helper bound to whichever Login was current when it was built; each time Login is replaced
    ''' the code constructs a new instance so later helper calls read the new login's settings.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Starts from the web.config settings in the constructor, is filled with the real caller by
    ''' ValidaRequest, and may be replaced by another company's login while an operation runs.
    ''' </summary>
    Private Login As StrutturaLogin
    ''' <summary>
    ''' Built once in the constructor from the login as it stood then, and used by every operation
    ''' for InterceptRequest and ValidaRequest.
    ''' </summary>
    Private FunzioniWS As FunzioniAccessiWS
    ''' <summary>
    ''' Captured from WebOperationContext.Current in the constructor; since the instance is per
    ''' call, it is the context of the request being served and is used to read headers and set the
    ''' response status, headers and content type.
    ''' </summary>
    Private ReadOnly ctx As WebOperationContext = Nothing
    ''' <summary>
    ''' Fallback user name written into log records when Login.Utente is empty.
    ''' </summary>
    Const LogUser As String = "WS_Pegaso"

    Private Sub Log(ex As Exception)
        ' The log level comes from the exception itself; since the constructor sets Utente to a
        ' placeholder, LogUser is only used if a later step leaves the user empty.
        Utility.LogRecord(ex, If(Login.Utente.IsEmpty, LogUser, Login.Utente), ex.LogLevel)
    End Sub

    ' Configurazione dei tipi di tabella per effettuare le ricerche dati
    Private tableLookUp As Dictionary(Of String, Dictionary(Of String, TableDefinition))

    ''' <summary>
    ''' Describes one searchable table for getCodeValueList: where to connect, which table, which
    ''' columns to return as code and description, and an optional raw WHERE fragment.
    ''' </summary>
    Private Structure TableDefinition
        ''' <summary>
        ''' Connection string is captured when the definition is created, so it reflects the Login
        ''' loaded by the constructor.
        ''' </summary>
        Public DBConnString As String
        Public TableName As String
        Public CodeField As String
        Public DescriptionField As String
        ''' <summary>
        ''' Appended to the WHERE clause exactly as written, joined with AND to the other
        ''' conditions.
        ''' </summary>
        Public OtherConditions As String
        ''' <summary>
        ''' Shared, so this flag is one value for every TableDefinition; reading it through an
        ''' instance still reads the shared value, and turning it off removes the STATO filter from
        ''' all lookups.
        ''' </summary>
        Public Shared Property OnlyActiveData As Boolean = True
        ''' <summary>
        ''' Column used by the company filter; shared across all definitions, and an empty value
        ''' disables that filter.
        ''' </summary>
        Public Shared Property CompanyField As String = "DITTA"
        ''' <summary>
        ''' Shared switch for the company filter; both this and a non-blank CompanyField are needed
        ''' for the filter to be added.
        ''' </summary>
        Public Shared Property FilterCompany As Boolean = True
    End Structure


    ''' <summary>
    ''' The login is loaded in steps and Utility is rebuilt after each change, because Utility reads
    ''' the login object it was given.
    ''' </summary>
    Sub New()
        ' An empty login and a helper around it are needed first, since CaricaLoginWebConfig is
        ' called on a Utility instance.
        Login = New StrutturaLogin()
        Utility = New TelnoVan.TelnoVan(Login)
        ' Carica le impostazioni in web config
        Login = Utility.CaricaLoginWebConfig(System.Configuration.ConfigurationManager.AppSettings)
        ' Rebuild so the helper now works with the settings just read from AppSettings.
        Utility = New TelnoVan.TelnoVan(Login)
        ' Placeholder user; ValidaRequest later replaces it with the caller, and Log uses it until
        ' then.
        Login.Utente = "WFCService"   'NOTA: Questo verra sovrascritto una volta che viene valiadata la chiave di accesso
        ' Rebuilt again so the helper sees the placeholder user.
        Utility = New TelnoVan.TelnoVan(Login)

        ' Access functions are tied to the login as it is at this point; operations later pass
        ' Login explicitly to ValidaRequest.
        FunzioniWS = New FunzioniAccessiWS(Login)
        ' Stored in a ReadOnly field, which may only be assigned here in the constructor.
        ctx = WebOperationContext.Current
        ' Must run after the login is loaded, because each table definition copies
        ' Login.DBAziendaString.
        initTableLookUp()


    End Sub

    ' Tabelle di ricerca di getCodeValueList, come in PegasoMobile
    Private Sub initTableLookUp()
        ' Two levels: the Search-Application header selects the outer entry and the Search-Type
        ' header selects the table inside it.
        tableLookUp = New Dictionary(Of String, Dictionary(Of String, TableDefinition))
        tableLookUp.Add("NotaSpese", New Dictionary(Of String, TableDefinition))
        ' The only entry is NotaSpese/TipoSpesa, so any other header pair ends with a not-found
        ' error key.
        tableLookUp("NotaSpese").Add("TipoSpesa", New TableDefinition With {.DBConnString = Login.DBAziendaString, .TableName = "an_notespesa_tipo", .CodeField = "CODICE", .DescriptionField = "DESCRIZIONE"})
    End Sub

    ''' <summary>
    ''' Looks up code/description pairs from a table chosen by headers, optionally filtered by a
    ''' search text, and reports problems in strError instead of an HTTP status.
    ''' </summary>
    Public Function getCodeValueList(searchQuery As String) As TelnoVanWS.PegasoPortals.searchResult Implements TelnoVanWS.PegasoPortals.IPegasoPortals.getCodeValueList
        ' Despite the name, its connection string comes from the chosen table definition, not from
        ' the system database.
        Dim DBSys As New OdbcConnection       'Connessione al db di sistema
        Dim resultSearch As New TelnoVanWS.PegasoPortals.searchResult

        Try
            ' Must run before any header is read; an exception here goes to the Catch and ends up
            ' in strError.
            FunzioniWS.InterceptRequest(ctx)

            ' Appending an empty string turns a missing header (Nothing) into an empty string, so
            ' Trim does not fail and the empty check that follows applies.
            Dim searchApplication As String = (ctx.IncomingRequest.Headers("Search-Application") & "").Trim()
            ' The thrown messages are error keys; the Catch copies them into strError for the
            ' client.
            If searchApplication = "" Then Throw New Exception("er_SearchApplicationNotSet")
            If Not tableLookUp.ContainsKey(searchApplication) Then Throw New Exception("er_SearchApplicationNotFound")

            ' Read the same way as the application header; it selects a table only within the
            ' chosen application.
            Dim searchType As String = (ctx.IncomingRequest.Headers("Search-Type") & "").Trim()
            If searchType = "" Then Throw New Exception("er_SearchTypeNotSet")
            ' The application has been checked already, so indexing tableLookUp here cannot fail.
            If Not tableLookUp(searchApplication).ContainsKey(searchType) Then Throw New Exception("er_SearchTypeNotFound")

            ' TableDefinition is a structure, so this is a copy; changing it here would not alter
            ' the lookup table.
            Dim selectedTable As TableDefinition = tableLookUp(searchApplication)(searchType)
            ' Every condition collected here is wrapped or written as a full predicate, so joining
            ' them with AND keeps the logic intact.
            Dim whereCond As New List(Of String)

            ' Collect other conditions in list
            If selectedTable.FilterCompany AndAlso (selectedTable.CompanyField & "").Trim <> "" Then whereCond.Add("(" & (selectedTable.CompanyField & "").Trim & " IS NULL OR " & (selectedTable.CompanyField & "").Trim & " = '' OR " & (selectedTable.CompanyField & "").Trim & " = '" & Login.Azienda & "' )")
            ' Keeps only rows whose STATO is null or empty, which is how the query treats a row as
            ' active.
            If selectedTable.OnlyActiveData Then whereCond.Add("(STATO IS NULL OR STATO = '')")
            ' The search text is matched as a substring of either column; for searchQuery ab the
            ' fragment reads (CODICE LIKE '%ab%' OR DESCRIZIONE LIKE '%ab%'). A blank query adds
            ' nothing and returns all rows that pass the other filters.
            If (searchQuery & "").Trim <> "" Then whereCond.Add(" (" & selectedTable.CodeField & " LIKE '%" & Utility.ValidateString(searchQuery) & "%' OR " & selectedTable.DescriptionField & " LIKE '%" & Utility.ValidateString(searchQuery) & "%')")
            ' Added last and without brackets, so the fragment should be a complete predicate on
            ' its own.
            If (selectedTable.OtherConditions & "").Trim <> "" Then whereCond.Add(selectedTable.OtherConditions)

            ' The connection is opened only after all validation has passed, so header errors
            ' never touch the database.
            DBSys.ConnectionString = selectedTable.DBConnString
            DBSys.Open()

            ' Both columns are aliased to CODICE and DESCRIZIONE, so the read loop uses fixed
            ' names whatever the table's real columns are.
            Dim sqlQuery = "SELECT " & selectedTable.CodeField & " AS CODICE," & selectedTable.DescriptionField & " AS DESCRIZIONE FROM " & selectedTable.TableName
            ' Inject where string if we have any condition
            If whereCond.Count > 0 Then sqlQuery &= " WHERE " & String.Join(" AND ", whereCond.ToArray)

            ' A Nothing enumerator is treated as a load failure, separate from an empty result,
            ' which yields an empty list.
            Dim ienum = Utility.GetIEnumerator(DBSys, sqlQuery)
            ' The message is an error key returned to the client through strError.
            If ienum Is Nothing Then Throw New Exception("er_CouldNotLoadData")

            ' The list is created only on the success path, so a failed call returns a result
            ' whose resultList was never set.
            resultSearch.resultList = New List(Of TelnoVanWS.PegasoPortals.searchCodeValue)
            ' Each row becomes one code/value pair, in the order the database returns them, since
            ' the query has no ORDER BY.
            Do While ienum.MoveNext()
                resultSearch.resultList.Add(New TelnoVanWS.PegasoPortals.searchCodeValue() With {.code = ienum.Current("CODICE"), .value = ienum.Current("DESCRIZIONE")})
            Loop


            ' Closed explicitly on success; the Finally block covers every other exit.
            DBSys.Close()

            ' On success strResult and strError are both empty strings.
            resultSearch.success = True
            resultSearch.strResult = ""
            resultSearch.strError = ""
            Return resultSearch

        Catch ex As Exception
            ' Logged under the fixed name WebService rather than through Log, so the current user
            ' is not recorded here.
            Utility.LogRecord(ex, "WebService")
            ' No HTTP status is set; failure is reported only through success and strError.
            resultSearch.success = False
            resultSearch.strError = ex.Message
            Return resultSearch
        Finally
            ' Runs on both paths and closes the connection only if it is still open, so an earlier
            ' Close does no harm.
            If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
        End Try

    End Function

#Region "Gestione Ticket"

    ''' <summary>
    ''' Restituisce la lista di argomenti o tipologie collegate all'utente per la gestione Ticket
    ''' </summary>
    ''' <param name="DBData">Connessione al db dati dell'azienda</param>
    ''' <param name="UsaDittaNuovo">Indica se la funzione deve uasre ditta o DITTANUOVO</param>
    ''' <param name="Tipologia">Se valorizzata filtra per la tipologia passata, se vuota o nothing restituisce tutti gli argomenti</param>
    ''' <returns>Lista degli argomenti autorizzati per l'utente, se Tipologia è valorizzata gli argoemnti sono filtrati per la tipologia</returns>
    Private Function RecuperaArgomentiAutorizzati(DBData As OdbcConnection, UsaDittaNuovo As Boolean, Optional Tipologia As String = Nothing) As List(Of String)
        ' Collects distinct argument codes from the active ticket settings that apply to everyone,
        ' to the user's group, or to the user directly, scoped by company through SQL_DittaStato.
        Try
            Dim result As New List(Of String)
            ' A setting row counts only if it is active and has both an argument and a type; the
            ' three OR branches cover global rows (no group, no user), group rows and user rows.
            Dim sqlQuery = "SELECT DISTINCT ARGOMENTO FROM dt_ticket_imp " _
                        & "WHERE FUNZIONE = " & FunzioneImpostazione.GestioneTicket _
                        & " AND " & Utility.SQL_DittaStato(UsaDittaNuovo, True) _
                        & " AND ARGOMENTO <> '' AND TIPO <> '' AND ATTIVO = 1" _
                        & " AND ((GRUPPO = '' AND UTENTE = '') OR " _
                        & "      (GRUPPO = '" & Login.Gruppo & "' AND UTENTE = '') OR " _
                        & "      (UTENTE = '" & Login.Utente & "' AND GRUPPO = ''))"
            ' With a type given, only arguments configured together with that type are returned;
            ' CreateTicket relies on this list to check that the chosen argument belongs to the
            ' chosen type.
            If Tipologia.IsNotEmpty Then sqlQuery &= " AND TIPO = '" & Tipologia & "'"

            ' The enumerator reads from the connection passed in, so the caller picks which
            ' company's data is queried.
            Dim ienum = Utility.GetIEnumerator(DBData, sqlQuery) 'recupera i dati
            Do While ienum.MoveNext()
                result.Add(ienum.Current("ARGOMENTO"))
            Loop


            ' Duplicates are already removed by DISTINCT, so each argument appears at most once.
            Return result
        Catch ex As Exception
            ' Failures are logged and turned into an empty list, so the caller sees no authorized
            ' arguments instead of an error.
            Log(ex)
            Return New List(Of String)
        End Try
    End Function

    ''' <summary>
    ''' Restituisce le tipologie autorizzate dell'utente per la gestione ticket
    ''' </summary>
    ''' <param name="DBData">Connessione al db dati dell'azienda</param>
    ''' <param name="UsaDittaNuovo">Indica se la funzione deve uasre ditta o DITTANUOVO</param>
    ''' <param name="Argomento">Se valorizzata filtra per l'argomento passato, se vuota o nothing restituisce tutte le tipologie</param>
    ''' <returns>Le tipologie autorizzate per l'utente, se Argomento è valorizzato le tipologie sono filtrate per argomento</returns>
    Private Function RecuperaTipologieAutorizzate(DBData As OdbcConnection, UsaDittaNuovo As Boolean, Optional Argomento As String = Nothing) As List(Of String)
        ' Mirror of RecuperaArgomentiAutorizzati that returns distinct type codes from the same
        ' setting rows, with the same user/group/global rule.
        Try
            Dim result As New List(Of String)
            Dim sqlQuery = "SELECT DISTINCT TIPO FROM dt_ticket_imp " _
                        & "WHERE FUNZIONE = " & FunzioneImpostazione.GestioneTicket _
                        & " AND " & Utility.SQL_DittaStato(UsaDittaNuovo, True) _
                        & " AND ARGOMENTO <> '' AND TIPO <> '' AND ATTIVO = 1" _
                        & " AND ((GRUPPO = '' AND UTENTE = '') OR " _
                        & "      (GRUPPO = '" & Login.Gruppo & "' AND UTENTE = '') OR " _
                        & "      (UTENTE = '" & Login.Utente & "' AND GRUPPO = ''))"
            ' With an argument given, only types configured with that argument are returned.
            If Argomento.IsNotEmpty Then sqlQuery &= " AND ARGOMENTO = '" & Argomento & "'"

            ' Reads from the caller's connection, like the argument lookup.
            Dim ienum = Utility.GetIEnumerator(DBData, sqlQuery) 'recupera i dati
            Do While ienum.MoveNext()
                result.Add(ienum.Current("TIPO"))
            Loop


            ' Each type appears once because of DISTINCT.
            Return result
        Catch ex As Exception
            ' Errors are logged and an empty list is returned, so a failed lookup shows as no
            ' types.
            Log(ex)
            Return New List(Of String)
        End Try
    End Function

    ' Restituisce le enitita collegate all'utente prensete sul database di sistema
    Private Function RecuperaEntitaCollegate(DBSys As OdbcConnection, DBData As OdbcConnection) As List(Of SupportEntity)
        ' Reads the current user's links from the system database, restricted by SQL_DittaStato on
        ' the DITTA column.
        Dim sqlQuery As String = "SELECT * FROM an_utenti_leel WHERE" & Utility.SQL_DittaStato(False, True, "DITTA")
        ' Only links of the entity kind are read; other kinds of linked element are ignored.
        sqlQuery &= " AND TIPOELEMENTO = " & PWKernel.FunzioniPegasoWeb.TipoEleCollegato.Entita
        ' The user code goes through ValidateString before being put into the query text.
        sqlQuery &= " AND CODICEUTENTE = '" & Utility.ValidateString(Login.Utente) & "'"
        sqlQuery &= " ORDER BY DITTA" ' deve essere in ordine di azienda cosi ha priorità l'azienda con DITTA più grade, per la ditta TUTTE deve essere in fondo

        ' There is no Try here, so a failure propagates to the caller, whose Catch handles it.
        Dim resultList As New List(Of SupportEntity)

        ' Each link row produces one SupportEntity.
        Dim ienum = Utility.GetIEnumerator(DBSys, sqlQuery)
        Do While ienum.MoveNext()
            ' Entity names are looked up in this view in the company data database passed as
            ' DBData.
            Dim tabella As String = "vl_enti_global"
            ' EntitD è vuoto se la connettività è aperta a TUTTE
            Dim codice As Object = (ienum.Current("CODICEELEMENTO") & "").Trim()
            Dim campocod As String = "CODICE"
            Dim campodesc = "RAGIONE"
            Dim senzadel As Boolean = False
            Dim campifiltro As New StringCollection
            ' The name lookup is limited to the company stored on the link row.
            campifiltro.Add("DITTA='" & ienum.Current("DITTA") & "'")
            Dim desc As String
            ' Appending an empty string makes a missing name an empty string rather than Nothing.
            desc = Utility.GetCodeValue(DBData, tabella, codice, campocod, campodesc, senzadel, campifiltro) & ""
            ' Company comes from the link's DITTA; RecuperaConfigurazione uses these values to
            ' build the list of companies.
            resultList.Add(New SupportEntity() With {.Code = ienum.Current("CODICEELEMENTO"), .Description = desc, .Company = ienum.Current("DITTA")})
        Loop

        ' The order follows the ORDER BY DITTA of the query.
        Return resultList
    End Function

    ''' <summary>
    ''' Permette di recuperare una lista di configurazioni dell'azienda e dell'utente per il supporto
    ''' </summary>
    ''' <param name="DBSys">Connessione al database di sistema</param>
    ''' <param name="DBData">Connessione al database dati dell'azienda nativa</param>
    ''' <returns>La configurazione relativa all'utente</returns>
    Private Function RecuperaConfigurazione(DBSys As OdbcConnection, DBData As OdbcConnection) As SupportConfiguration
        ' Connections opened to other companies are kept here, reused within the call and closed
        ' in Finally.
        Dim DbCollegamenti As New Dictionary(Of String, OdbcConnection)
        ' Logins loaded for other companies, cached so each company's settings are read only once
        ' per call.
        Dim dictLogin As New Dictionary(Of String, TelnoVan.TelnoVan.StrutturaLogin)
        Try


            ' Built with the login as it is on entry; it is rebuilt later once the loop has
            ' switched company.
            Dim ft As New PWKernel.FunzioniTicket(Login)
            ' Used only to translate ticket state descriptions into the user's language.
            Dim fl As New PWKernel.FunzioniLingue(Login)
            ' Used to read another company's connection data from the system database.
            Dim FPW As New PWKernel.FunzioniPegasoWeb(Login)


            ' Crea il resultato
            Dim result As New SupportConfiguration()
            ' Recupera le entita dell'utente
            Dim entities = RecuperaEntitaCollegate(DBSys, DBData)
            ' Every later step depends on these entities: companies come from them, and callers
            ' check ticket access against them.
            result.ConnectedEntities = entities



            ' *** Recupera le aziende ricorstive per tutte le entità dell'utente
            ' Aziende collegate
            Dim companies As New List(Of GenericCodeValue(Of String))
            ' One entry per distinct company among the entities, in order of first appearance;
            ' since the codes are distinct, the Add calls on the caches in the loop below cannot
            ' hit duplicate keys.
            For Each azienda In (From cmp In result.ConnectedEntities Select cmp.Company).Distinct.ToList
                ' The company description comes from the system database; a missing one becomes an
                ' empty string.
                Dim aziendaDesc As String = Utility.GetCodeValue(DBSys, "an_aziende", azienda) & ""
                companies.Add(New GenericCodeValue(Of String)(azienda, aziendaDesc))
            Next
            ' Callers treat an empty company list as unauthorized, as GetTickets does.
            result.ConnectedCompanies = companies

            ' *** Recupera la lista degli stati 
            Dim states As New List(Of SupportState)
            ' All states are read when UsaDittaNuovo is off; when it is on, only states with no
            ' company or with the current company are read.
            Dim sqlStates As String = "SELECT * FROM an_ticket_stati"
            If ft.UsaDittaNuovo Then sqlStates &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA='" & Login.Azienda & "')"

            ' States are read from the data database passed in, not from each linked company.
            Dim ienum = Utility.GetIEnumerator(DBData, sqlStates)
            While ienum.MoveNext
                ' The state structure is filled from the current row of the enumerator.
                Dim tmpStato = New PWKernel.FunzioniTicket.StatoPrj(ienum.Current)
                ' The translated description is looked up by state code and user language.
                Dim statoDesc = (fl.RecuperaSingoloValore(DBData, "an_ticket_stati_desc", tmpStato.Codice, Login.Lingua, ft.UsaDittaNuovo) & "").Trim()
                ' Falls back to the untranslated description stored with the state when no
                ' translation exists.
                If statoDesc.IsEmpty Then statoDesc = tmpStato.Descrizione

                ' The color is converted to an HTML color string for the client.
                states.Add(New SupportState() With {
                           .Code = tmpStato.Codice,
                           .Description = statoDesc,
                           .BaseState = tmpStato.StatoBase,
                           .Color = tmpStato.Colore.ToHTML})
            End While
            ' The state list is filled once, before the per-company loop, so it is not split by
            ' company.
            result.States = states



            ' Arguments and types from every company are collected in flat lists, each item tagged
            ' with its company code.
            Dim arguments As New List(Of SupportArgument)
            Dim types As New List(Of SupportType)

            ' Per-company caches keyed by code, so each argument or type definition is read once
            ' per company within this call.
            Dim cacheArgomenti As New Dictionary(Of String, Dictionary(Of String, Argomento))
            ' Same caching scheme for types.
            Dim cacheTipologie As New Dictionary(Of String, Dictionary(Of String, Tipologia))


            ' For each company the login, connection and ticket functions are prepared, then its
            ' authorized arguments and types are read.
            For Each cmp In companies
                ' One inner cache per company; the codes are distinct, so Add does not throw.
                cacheArgomenti.Add(cmp.Code, New Dictionary(Of String, Argomento))
                ' Matching inner cache for types.
                cacheTipologie.Add(cmp.Code, New Dictionary(Of String, Tipologia))
                ' *** Recupera gli argomenti
                ' Recupera il database dati dell'azienda corretta
                Dim DbDataTmp As OdbcConnection = Nothing
                ' The company the request started with reuses the open DBData connection instead
                ' of opening a new one.
                If cmp.Code = Login.Azienda Then
                    ' The connection is borrowed; it is not added to DbCollegamenti, so Finally
                    ' does not close it.
                    DbDataTmp = DBData
                Else
                    ' Controlla se gia c'è la connessione
                    If Not DbCollegamenti.TryGetValue(cmp.Code, DbDataTmp) Then
                        ' The other company's record is read from the system database; an empty
                        ' code means it does not exist.
                        Dim aziendaConn = FPW.RecuperaAzienda(DBSys, cmp.Code)
                        ' Stops the whole configuration, and the Catch returns Nothing.
                        If aziendaConn.Codice.IsEmpty Then Throw WSDescException.GenericError("er_RecuperaAzienda_{0}", cmp.Code)

                        ' The stored connection string is decrypted before use.
                        DbDataTmp = New OdbcConnection(Utility.DecryptData(aziendaConn.DBString))
                        DbDataTmp.Open()
                        ' Registered right after opening, so Finally closes it even if a later
                        ' step fails.
                        DbCollegamenti(cmp.Code) = DbDataTmp
                    End If

                    ' The login is loaded once per company and then reused from dictLogin.
                    Dim loginTmp As StrutturaLogin = Nothing
                    ' A Nothing result is also cached, and the check just below then rejects it.
                    If Not dictLogin.TryGetValue(cmp.Code, loginTmp) Then
                        loginTmp = Utility.CaricaLoginWebConfigDaAzienda(ConfigurationManager.AppSettings, cmp.Code)
                        dictLogin(cmp.Code) = loginTmp
                    End If
                    ' Without a login for that company there is no way to build its ticket
                    ' functions, so the whole call fails.
                    If loginTmp Is Nothing Then Throw WSDescException.GenericError("er_CaricaLoginWebConfigDaAzienda_{0}", cmp.Code)
                    ' The other company's login takes over the caller's group, user and language,
                    ' and is marked as licensed.
                    loginTmp.Gruppo = Login.Gruppo
                    loginTmp.Utente = Login.Utente
                    loginTmp.Lingua = Login.Lingua
                    loginTmp.validLicense = True
                    ' The Login field is replaced. It stays replaced after this method returns, so
                    ' callers that read Login afterwards see the last company processed.
                    Login = loginTmp
                    ' Helper rebuilt so later calls use the switched login.
                    Utility = New TelnoVan.TelnoVan(Login)

                End If
                ' *** Costruisce le funzioni per aziende dati
                ft = New PWKernel.FunzioniTicket(Login)

                ' *** Arguments
                Dim ArgomentiAutorizzati As List(Of String) = RecuperaArgomentiAutorizzati(DBData, ft.UsaDittaNuovo)

                ' Each authorized argument becomes one SupportArgument tagged with the company
                ' code.
                For Each coded In ArgomentiAutorizzati
                    ' The new instance is replaced by the cached value below; it only matters
                    ' before the first lookup.
                    Dim argoTmp As New Argomento
                    ' The definition is read only on the first occurrence of a code for this
                    ' company.
                    If Not cacheArgomenti(cmp.Code).ContainsKey(coded) Then
                        ' The definition comes from RecuperaArgomento and is cached whatever it
                        ' returns, including an empty one.
                        argoTmp = ft.RecuperaArgomento(DBData, coded)
                        cacheArgomenti(cmp.Code).Add(coded, argoTmp)
                    End If
                    ' Reads back from the cache, so the first and later occurrences go through the
                    ' same path.
                    argoTmp = cacheArgomenti(cmp.Code)(coded)
                    ' The client sees the code and description from the definition, not the raw
                    ' code from the settings list.
                    arguments.Add(New SupportArgument() With {
                            .Code = argoTmp.Codice,
                            .Description = argoTmp.Descrizione,
                            .Company = cmp.Code
                        })

                Next

                ' *** Types
                Dim typesAutorizzate As List(Of String) = RecuperaTipologieAutorizzate(DBData, ft.UsaDittaNuovo)
                ' Each authorized type becomes one SupportType, again tagged with the company.
                For Each coded In typesAutorizzate
                    ' Overwritten by the cached definition below, like argoTmp.
                    Dim typeTmp As New Tipologia
                    ' Read once per code and company, as with arguments.
                    If Not cacheTipologie(cmp.Code).ContainsKey(coded) Then
                        ' The type definition comes from RecuperaTipologia and is cached as
                        ' returned.
                        typeTmp = ft.RecuperaTipologia(DBData, coded)
                        cacheTipologie(cmp.Code).Add(coded, typeTmp)
                    End If
                    ' Reads back from the cache so every occurrence uses the same definition.
                    typeTmp = cacheTipologie(cmp.Code)(coded)

                    ' Lists the arguments allowed together with this type; CreateTicket checks
                    ' that the chosen argument is in this list.
                    Dim tipoArgomenti As List(Of String) = RecuperaArgomentiAutorizzati(DBData, ft.UsaDittaNuovo, typeTmp.Codice)

                    ' Each type carries its allowed arguments, so clients can offer only valid
                    ' argument/type pairs.
                    types.Add(New SupportType() With {
                        .Code = typeTmp.Codice,
                        .Description = typeTmp.Descrizione,
                        .Arguments = tipoArgomenti,
                        .Company = cmp.Code
                    })
                Next

            Next

            ' The lists contain entries from all companies, told apart by their Company field.
            result.Arguments = arguments
            result.Types = types

            ' Finally still runs and closes the extra connections before the result reaches the
            ' caller.
            Return result

        Catch ex As Exception
            ' Any failure is logged and Nothing is returned; callers then fail when they read the
            ' configuration, and their own Catch handles it.
            Log(ex)
            ' Any lists built before the failure are dropped.
            Return Nothing
        Finally
            ' Chiude le connessioni aperte verso le altre aziende
            For Each dbRemote In DbCollegamenti.Values
                ' Only connections opened for other companies are closed here; DBSys and DBData
                ' belong to the caller.
                If dbRemote.State <> ConnectionState.Closed Then dbRemote.Close()
            Next
        End Try
    End Function

#End Region


#Region "Support Portal"

    ''' <summary>
    ''' True when the code is one of three fixed codes or starts with admin_; for example admin_x
    ''' gives True and any other plain code gives False. Callers then show a translated system label
    ''' instead of the user's real name.
    ''' </summary>
    Private Function UsaUtenteSystem(Codice As String) As Boolean
        Return Not (Codice <> "system" AndAlso Codice <> "admetm" AndAlso Codice <> "jalvevio") OrElse Codice.StartsWith("admin_")
    End Function


    ''' <summary>
    ''' Lists tickets from every linked company that involve the caller and match the optional text
    ''' search and status list, filtered by the argument/type settings of each company.
    ''' </summary>
    Public Function GetTickets(query As String, statuses As String) As GetResult(Of List(Of SupportPortal.TicketInfo)) Implements SupportPortal.ISupportAPI.GetTickets
        ' The data connection of the starting company; other companies get their own connections
        ' in DBLISt.
        Dim DBData As New OdbcConnection()
        Dim DBSys As New OdbcConnection()
        ' Connections opened for other companies, closed on both the success path and in Finally.
        Dim DBLISt As New Dictionary(Of String, OdbcConnection)
        ' Per-company logins loaded during this call.
        Dim dictLogin As New Dictionary(Of String, TelnoVan.TelnoVan.StrutturaLogin)
        Try


            ' Runs before any connection is opened, so a rejected request never opens one.
            FunzioniWS.InterceptRequest(ctx)


            ' The system database connection comes from the login loaded by the constructor.
            DBSys.ConnectionString = Login.DBString
            ' Must be open before ValidaRequest, which reads the caller's session through it.
            DBSys.Open()

            ' *** Ottiene l'accesso mobile (Contiene l'id della sessione e il device)
            Dim MobAcc As MobileAccess = FunzioniWS.ValidaRequest(DBSys, ctx, Login)


            ' rimpostazione della lingua getTickets
            If Login.Lingua.IsNotEmpty Then Resources.SupportPortal.Culture = New Globalization.CultureInfo(Login.Lingua)
            ' Rebuilt because ValidaRequest has filled Login with the caller, including the
            ' company and language.
            Utility = New TelnoVan.TelnoVan(Login)

            ' Connessione verso l'azienda dati
            DBData.ConnectionString = Login.DBAziendaString
            ' The data connection uses the company in the validated login.
            DBData.Open()

            ' Ottiene le traduzioni
            Dim lang As Dictionary(Of String, String) = Utility.GetDictionary(Login.Lingua, Login.RootPath & "\PWNET\Applications\GestioneTicket\Dictionary", "application")


            ' Built after validation so they use the caller's login.
            Dim FT As New PWKernel.FunzioniTicket(Login)
            ' Used to read other companies' connection data.
            Dim FPW As New PWKernel.FunzioniPegasoWeb(Login)


            ' *** Recupera la configurazione 
            Dim config As SupportConfiguration = RecuperaConfigurazione(DBSys, DBData)

            ' A user with no linked entity or company is refused with 401 and the refusal is not
            ' logged.
            If config.ConnectedEntities.Count <= 0 OrElse config.ConnectedCompanies.Count <= 0 Then
                ' NoLog exceptions carry their own status code, which the Catch copies to the
                ' response.
                Throw WSDescException.NoLog(HttpStatusCode.Unauthorized, "Unauthorized")
            End If


            ' *** Costruisce la lista di ticket da restituire
            ' Verifica che le imposazioni lo consentano
            Dim result As New List(Of TelnoVanWS.SupportPortal.TicketInfo)
            ' Holds the key of the last ticket read from the last company queried; it is sent in
            ' the pw-last-id response header.
            Dim lastKey As Integer = 0


            ' Per-company caches for argument and type definitions, filled while the settings are
            ' scanned.
            Dim cacheArgomenti As New Dictionary(Of String, Dictionary(Of String, Argomento))
            ' Type cache with the same layout.
            Dim cacheTipologie As New Dictionary(Of String, Dictionary(Of String, Tipologia))


            ' Each company is queried on its own and the results are merged before sorting.
            For Each cmp In config.ConnectedCompanies
                cacheArgomenti.Add(cmp.Code, New Dictionary(Of String, Argomento))
                cacheTipologie.Add(cmp.Code, New Dictionary(Of String, Tipologia))
                Dim DbDataTmp As OdbcConnection = Nothing
                ' Login.Azienda may already have been changed by RecuperaConfigurazione or by an
                ' earlier pass of this loop, so this compares against the current login.
                If cmp.Code = Login.Azienda Then
                    ' The starting connection is borrowed, so it is not stored in DBLISt.
                    DbDataTmp = DBData
                Else
                    ' Controlla se gia c'è la connessione
                    If Not DBLISt.TryGetValue(cmp.Code, DbDataTmp) Then
                        ' A company missing from the system database ends the whole call with an
                        ' error.
                        Dim aziendaConn = FPW.RecuperaAzienda(DBSys, cmp.Code)
                        If aziendaConn.Codice.IsEmpty Then Throw WSDescException.GenericError("er_RecuperaAzienda_{0}", cmp.Code)

                        ' The stored connection string is decrypted before opening.
                        DbDataTmp = New OdbcConnection(Utility.DecryptData(aziendaConn.DBString))
                        DbDataTmp.Open()
                        ' Registered at once, so the cleanup code can close it.
                        DBLISt(cmp.Code) = DbDataTmp
                    End If

                    ' The login is loaded once per company within this call.
                    Dim loginTmp As StrutturaLogin = Nothing
                    ' Cached even when Nothing; the next check rejects it.
                    If Not dictLogin.TryGetValue(cmp.Code, loginTmp) Then
                        loginTmp = Utility.CaricaLoginWebConfigDaAzienda(ConfigurationManager.AppSettings, cmp.Code)
                        dictLogin(cmp.Code) = loginTmp
                    End If
                    ' A company without a usable login stops the listing for all companies.
                    If loginTmp Is Nothing Then Throw WSDescException.GenericError("er_CaricaLoginWebConfigDaAzienda_{0}", cmp.Code)
                    ' The caller's identity and language carry over to the other company's login.
                    loginTmp.Gruppo = Login.Gruppo
                    loginTmp.Utente = Login.Utente
                    loginTmp.Lingua = Login.Lingua
                    loginTmp.validLicense = True
                    ' From here on, queries and helpers use the other company's settings.
                    Login = loginTmp
                    ' Helper rebuilt for the switched login.
                    Utility = New TelnoVan.TelnoVan(Login)

                    ' Ticket functions and company functions are rebuilt only when the login
                    ' changes.
                    FT = New PWKernel.FunzioniTicket(Login)
                    ' Rebuilt alongside the ticket functions.
                    FPW = New PWKernel.FunzioniPegasoWeb(Login)


                End If

                ' Filtri query
                Dim sqlQuery = "SELECT * FROM dt_ticket"

                ' Company scoping from SQL_DittaStato on DITTA, then a filter on the company the
                ' ticket came from.
                Dim sqlWhere = " WHERE " & Utility.SQL_DittaStato(False, True, "DITTA")
                ' Only tickets whose origin company is the one being processed are returned for
                ' it.
                sqlWhere &= " AND DITTAORIGINE='" & cmp.Code & "'"

                ' Filter per le entita collegate all'utente
                If config.ConnectedEntities.Count > 0 Then
                    ' A single filter is built for now, but the list form allows more to be ORed
                    ' in.
                    Dim entityFilters As New List(Of String)
                    ' Wrapping the list in commas makes the LIKE match whole items; for
                    ' UTENTICOINVOLTI anna,luca the text becomes ,anna,luca, which contains ,luca,
                    ' but not ,luc,.
                    entityFilters.Add(" CONCAT(',', UTENTICOINVOLTI, ',') LIKE '%," & Login.Utente & ",%'")

                    ' The OR group is bracketed so it combines correctly with the AND conditions
                    ' around it.
                    sqlWhere &= " AND (" & String.Join(" OR ", entityFilters) & " )"
                End If

                ' Statuses arrive as one comma-separated string; each item goes through
                ' ValidateString and the items are quoted into an IN list, so A,B becomes
                ' STATOTICKET IN ('A','B').
                If statuses.IsNotEmpty Then
                    ' Skipped when statuses is empty, so all statuses are returned.
                    sqlWhere &= " AND STATOTICKET IN ('" & String.Join("','", statuses.Split(","c).Select(Function(st) Utility.ValidateString(st))) & "')"
                End If

                ' Filter per la ricerca
                If query.IsNotEmpty Then
                    ' The search text is matched against the ticket number and subject joined as
                    ' NUMERO - OGGETTO, so it can hit either part.
                    sqlWhere &= " AND (CONCAT(NUMERO, ' - ', OGGETTO) LIKE '%" & Utility.ValidateString(query) & "%')"
                End If

                ' Collega le entita all'utente
                Dim entitiesDataBase = (From en In config.ConnectedEntities Where en.Company = cmp.Code).ToList()
                ' Limits tickets to the caller's entities in this company; ToSqList formats the
                ' codes into the IN list.
                sqlWhere &= " AND CODICEELEMENTO IN (" & entitiesDataBase.Select(Function(E) E.Code).ToSqList(Login) & ")"

                ' Ricostruisce gli argomenti delle tipologie invisibilità
                Dim argomentiTipologie As String = ""

                ' The ticket settings of this company decide which argument/type pairs may be
                ' listed.
                Dim impostazioniDefinite = FT.RecuperaListaImpostazioniTicketDaFunzione(DBData, FunzioneImpostazione.GestioneTicket, False)
                ' Se non ci sono filtri non mostra nulla
                Dim haveFilters As Boolean = False
                ' With no settings at all, haveFilters stays False and the company is skipped.
                If impostazioniDefinite IsNot Nothing AndAlso impostazioniDefinite.Count > 0 Then
                    For Each imp In impostazioniDefinite
                        ' Mette in cache argomento e tipologia correnti, serviranno dopo
                        If imp.Argomento.IsNotEmpty AndAlso Not cacheArgomenti(cmp.Code).ContainsKey(imp.Argomento) Then
                            ' Read from the current company's data connection.
                            Dim argoTmp = FT.RecuperaArgomento(DBData, imp.Argomento)
                            ' An empty code means the definition was not found.
                            If argoTmp.Codice.IsEmpty Then Throw WSDescException.GenericError("er_RecuperaArgomento: {0}", imp.Argomento)
                            cacheArgomenti(cmp.Code).Add(imp.Argomento, argoTmp)
                        End If
                        ' The same caching and check for the type.
                        If imp.Tipo.IsNotEmpty AndAlso Not cacheTipologie(cmp.Code).ContainsKey(imp.Tipo) Then
                            ' Read with the same connection as the argument.
                            Dim tipoTmp = FT.RecuperaTipologia(DBData, imp.Tipo)
                            ' A missing type definition also aborts the listing.
                            If tipoTmp.Codice.IsEmpty Then Throw WSDescException.GenericError("er_RecuperaTipologia: {0}", imp.Tipo)
                            ' Stored under the type code for this company.
                            cacheTipologie(cmp.Code).Add(imp.Tipo, tipoTmp)
                        End If

                        ' Se Argomento è valorizzato allora only argomento
                        ' se tipo è valorizzato e Argomento è vuoto only TIPO
                        ' Se tipo è valorizzato e argomento è valorizzato allor argomento+tipo
                        If (imp.Argomento.IsNotEmpty AndAlso cacheArgomenti(cmp.Code)(imp.Argomento).IsArgoGlobale) OrElse (imp.Tipo.IsNotEmpty AndAlso cacheTipologie(cmp.Code)(imp.Tipo).IsTipoGlobale) Then
                            ' In questo caso restituisce tutti gli oggetti
                        Else
                            ' Only non-global settings add a condition; a global argument or type
                            ' adds none and does not set haveFilters, so a company whose settings
                            ' are all global returns no tickets here.
                            haveFilters = True
                            ' Pairs are joined with OR; for settings (A1,T1) and (A2,T2) the text
                            ' becomes (ARGOMENTO='A1' AND TIPO='T1') OR (ARGOMENTO='A2' AND
                            ' TIPO='T2').
                            If argomentiTipologie.IsNotEmpty Then argomentiTipologie &= " OR "
                            ' Apre una parentesi
                            argomentiTipologie &= "(ARGOMENTO='" & imp.Argomento & "' AND TIPO='" & imp.Tipo & "')"
                        End If

                    Next
                End If

                ' Without any pair condition the company contributes no tickets.
                If Not haveFilters Then
                    ' NON AGGIUNGE NESSUN RECORD AL RESTITUITO
                    ' NON DOVREBBE POTERE ACCEDERE
                    Continue For
                End If

                ' The OR group is bracketed before being ANDed onto the other filters.
                sqlWhere &= " AND (" & argomentiTipologie.ToString & ")"

                ' The WHERE clause is complete at this point; ordering and paging follow.
                sqlQuery &= sqlWhere

                ' Ordinamento query
                sqlQuery &= " ORDER BY  DATAIMMISSIONE DESC, NUMERO DESC, CHIAVE DESC"

                ' The pw-max-elements header caps the row count; a missing, invalid or
                ' non-positive value gives 100.
                Dim maxCountToSend As Integer = 0
                ' TryParse leaves the value at 0 on failure, and the next line then applies the
                ' default.
                Integer.TryParse(GetDataFromHeaders(ctx, "pw-max-elements") & "", maxCountToSend)
                ' The cap applies per company, so the merged list can hold up to the cap times the
                ' number of companies.
                If maxCountToSend <= 0 Then maxCountToSend = 100

                ' Paginazioen della query
                sqlQuery &= Utility.SQL_Paginate(0, maxCountToSend)



                ' *** Recupera i dati 
                Dim ienum = Utility.GetIEnumerator(DBData, sqlQuery)
                ' A Nothing enumerator aborts the call, and the failed query text goes into the
                ' error.
                If ienum Is Nothing Then
                    Throw WSDescException.GenericError("er_GetIEnumerable_GetTickets SQL: {0}", sqlQuery)
                End If

                Do While ienum.MoveNext()
                    ' The ticket structure is filled from the current row.
                    Dim tk As Ticket = FT.RiempiStrutturaTicket(ienum)


                    ' A new description helper is created for each ticket.
                    Dim hashDesc As New TicketInfo.HashDesc(Utility, Login, Login.Lingua, lang)


                    ' True asks TicketInfo for the list form; GetTicket passes False for the
                    ' single-ticket form.
                    Dim retTicket = New TicketInfo(tk, Login, Utility, DBData, DBSys, lang, True, hashDesc)

                    ' Tickets from all companies go into one list.
                    result.Add(retTicket)
                    ' Overwritten on each row, so only the last row read is kept.
                    lastKey = retTicket.Key
                Loop

            Next

            ' Sorts the merged list newest first by CreationeDate; reading .Value requires every
            ' ticket to have a creation date.
            result.Sort(Function(x, y) DateTime.Compare(y.CreationeDate.Value, x.CreationeDate.Value))


            ' The header carries the key of the last ticket read before sorting, not of the last
            ' item in the sorted list.
            ctx.OutgoingResponse.Headers("pw-last-id") = lastKey
            ' Chiude eventuali conessioni remote aperte
            For Each dbRemotes In DBLISt.Values
                ' Other companies' connections are closed before returning; Finally repeats this
                ' for the error path.
                If dbRemotes.State <> ConnectionState.Closed Then dbRemotes.Close()
            Next


            ' DBData is the starting company's connection, which was borrowed rather than stored
            ' in DBLISt.
            DBData.Close()
            DBSys.Close()

            ' The status is set to 200 only on success; the Catch sets it from the exception.
            ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK
            ' The list is returned with an empty error text.
            Return New GetResult(Of List(Of SupportPortal.TicketInfo))(result, "")

        Catch ex As Exception
            ' Failures are logged under the current user before the response is built.
            Log(ex)
            ' StatusCode and Description come from the exception, so NoLog and GenericError
            ' exceptions decide the HTTP status.
            ctx.OutgoingResponse.StatusCode = ex.StatusCode
            ' On failure the payload is Nothing and the message is in the error text.
            Return New GetResult(Of List(Of SupportPortal.TicketInfo))(Nothing, ex.Description)
        Finally
            ' Closes whatever is still open, whichever path was taken.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
            ' DBLISt is always created at the start, so this check always passes.
            If Not DBLISt Is Nothing Then
                For Each dbRemotes In DBLISt.Values
                    If dbRemotes.State <> ConnectionState.Closed Then dbRemotes.Close()
                Next
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns one ticket of the given company after checking that it belongs to one of the
    ''' caller's entities in that company.
    ''' </summary>
    Public Function GetTicket(Company As String, Key As String) As GetResult(Of SupportPortal.TicketInfo) Implements SupportPortal.ISupportAPI.GetTicket
        Dim DBData As New OdbcConnection()
        Dim DBSys As New OdbcConnection()
        ' Points either at DBData or at a new connection to another company; Finally closes it in
        ' both cases.
        Dim DBRemote As OdbcConnection = Nothing
        Try
            ' Rejects the request before any database work.
            FunzioniWS.InterceptRequest(ctx)

            ' An empty company is rejected with 400 before any connection opens.
            If Company.IsEmpty Then Throw WSDescException.NoLog(HttpStatusCode.BadRequest, Resources.SupportPortal.dittaNonValida)
            Dim CodTicket As Integer = 0
            ' The key must parse as a positive integer; 0, negative or non-numeric keys get 400.
            If Not Integer.TryParse(Key, CodTicket) OrElse CodTicket <= 0 Then Throw WSDescException.NoLog(HttpStatusCode.BadRequest, Resources.SupportPortal.ticketNonValido)


            ' Apre il collegamento
            DBSys.ConnectionString = Login.DBString
            ' Needed by ValidaRequest to check the caller's session.
            DBSys.Open()


            ' *** Ottiene l'accesso mobile (Contiene l'id della sessione e il device)
            Dim MobAcc As MobileAccess = FunzioniWS.ValidaRequest(DBSys, ctx, Login)

            ' rimpostazione della lingua getTickets
            If Login.Lingua.IsNotEmpty Then Resources.SupportPortal.Culture = New Globalization.CultureInfo(Login.Lingua)
            ' Rebuilt after ValidaRequest has set the caller in Login.
            Utility = New TelnoVan.TelnoVan(Login)

            ' connessione verso l'azienda dati
            DBData.ConnectionString = Login.DBAziendaString
            ' The data connection uses the validated login's company.
            DBData.Open()


            ' Used only to look up another company.
            Dim FPW As New PWKernel.FunzioniPegasoWeb(Login)

            ' The same company reuses the open connection.
            If Company = Login.Azienda Then
                ' A shared reference, so closing DBRemote also closes DBData.
                DBRemote = DBData
            Else
                ' A company unknown to the system database is reported as an error.
                Dim aziendaConn = FPW.RecuperaAzienda(DBSys, Company)
                ' An empty code means the company was not found.
                If aziendaConn.Codice.IsEmpty Then Throw WSDescException.GenericError("er_RecuperaAzienda_{0}", Company)

                ' Crea una connessione per l'azienda
                Dim loginTmp = Utility.CaricaLoginWebConfigDaAzienda(ConfigurationManager.AppSettings, aziendaConn.Codice)
                ' No login for that company means the request cannot be served.
                If loginTmp Is Nothing Then Throw WSDescException.GenericError("er_CaricaLoginWebConfigDaAzienda_{0}", aziendaConn.Codice)
                ' The caller's identity and language are copied onto the other company's login.
                loginTmp.Gruppo = Login.Gruppo
                loginTmp.Utente = Login.Utente
                loginTmp.Lingua = Login.Lingua
                loginTmp.validLicense = True
                ' From here on Login points at the requested company.
                Login = loginTmp
                ' Helper rebuilt for the switched login.
                Utility = New TelnoVan.TelnoVan(Login)

                ' The remote connection uses the switched login's connection string.
                DBRemote = New OdbcConnection(Login.DBAziendaString)
                ' Opened after the login switch, so it targets the requested company.
                DBRemote.Open()

            End If


            ' Crea l'oggetto con i dati ticket
            Dim FT As New PWKernel.FunzioniTicket(Login)
            ' Chiave <= 0 means no ticket was found.
            Dim tk As PWKernel.FunzioniTicket.Ticket = FT.RecuperaTicket(DBData, CodTicket)
            ' Se nessun ticket, genera un errore 404
            If tk.Chiave <= 0 Then Throw WSDescException.GenericError(404, "er_RecuperaTicket_{0}", CodTicket)

            ' Controlla che abbia l'accesso al ticket
            Dim connectedEntity = RecuperaConfigurazione(DBSys, DBRemote)
            ' Access needs at least one linked entity whose code equals the ticket's
            ' CodiceElemento and whose company equals the requested company.
            Dim HaveAccess = (From en In connectedEntity.ConnectedEntities Where en.Code = tk.CodiceElemento AndAlso en.Company = Company).Count >= 1
            ' The refusal is returned as 401 and is not logged.
            If Not HaveAccess Then Throw WSDescException.NoLog(HttpStatusCode.Unauthorized, Resources.SupportPortal.nonAutorizzatoATicket)

            ' Ricostruisce la chiave idi traduzione dalla pagina e configurazione 
            Dim lang As Dictionary(Of String, String) = Utility.GetDictionary(Login.Lingua, Login.RootPath & "\PWNET\Applications\GestioneTicket\Dictionary", "application")
            ' False selects the single-ticket form and no description helper is passed; the remote
            ' connection is used for the company-specific details.
            Dim retTicket = New TicketInfo(tk, Login, Utility, DBRemote, DBSys, lang, False, Nothing)


            ' Connections are closed explicitly before returning; Finally catches any still open.
            DBData.Close()
            ' Checked first, because DBRemote may be the same object as DBData, which was just
            ' closed.
            If DBRemote.State <> ConnectionState.Closed Then DBRemote.Close()
            DBSys.Close()

            ' 200 is set only on success.
            ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK
            ' The ticket is returned with an empty error text.
            Return New GetResult(Of SupportPortal.TicketInfo)(retTicket, "")

        Catch ex As Exception
            ' Errors are logged with the current user.
            Log(ex)
            ' The HTTP status comes from the exception.
            ctx.OutgoingResponse.StatusCode = ex.StatusCode
            ' The payload is Nothing on failure.
            Return New GetResult(Of SupportPortal.TicketInfo)(Nothing, ex.Description)
        Finally
            ' Null checks are included even though the connections are created at declaration.
            If DBData IsNot Nothing AndAlso DBData.State <> ConnectionState.Closed Then DBData.Close()
            ' Same cleanup for the system connection.
            If DBSys IsNot Nothing AndAlso DBSys.State <> ConnectionState.Closed Then DBSys.Close()
            ' DBRemote stays Nothing when the request fails before a company is chosen.
            If DBRemote IsNot Nothing AndAlso DBRemote.State <> ConnectionState.Closed Then DBRemote.Close()
        End Try

    End Function

    ''' <summary>
    ''' Returns the caller's support configuration (entities, companies, states, arguments, types)
    ''' serialized as a JSON string.
    ''' </summary>
    Public Function GetConfiguration() As GetResult(Of String) Implements SupportPortal.ISupportAPI.GetConfiguration
        Dim DBSys As New OdbcConnection()
        Dim DBData As New OdbcConnection()
        Try


            ' Rejects the request before opening connections.
            FunzioniWS.InterceptRequest(ctx)


            DBSys.ConnectionString = Login.DBString
            ' Opened before validation, which reads the session through it.
            DBSys.Open()

            ' Connessione verso l'azienda dati
            DBData.ConnectionString = Login.DBAziendaString
            ' Opened with the constructor's login; validation comes afterwards.
            DBData.Open()


            ' *** Ottiene l'accesso mobile (Contiene l'id della sessione e il device)
            Dim MobAcc As MobileAccess = FunzioniWS.ValidaRequest(DBSys, ctx, Login)
            ' rimpostazione della lingua get configuration
            If Login.Lingua.IsNotEmpty Then Resources.SupportPortal.Culture = New Globalization.CultureInfo(Login.Lingua)
            ' Rebuilt because ValidaRequest has updated Login.
            Utility = New TelnoVan.TelnoVan(Login)

            ' When the configuration fails, Nothing is passed on to the JSON writer.
            Dim config = RecuperaConfigurazione(DBSys, DBData)

            DBData.Close()
            DBSys.Close()

            ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK
            ' The object is serialized here, so the payload is a JSON string rather than a
            ' structured result.
            Return New GetResult(Of String)(TelnoVanWS.Json_WriteFromObject(config), "")

        Catch ex As Exception
            Log(ex)
            ctx.OutgoingResponse.StatusCode = ex.StatusCode
            Return New GetResult(Of String)(Nothing, ex.Description)
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
        End Try
    End Function


    ''' <summary>
    ''' Streams one attachment file after checking ticket access and that the document type is
    ''' published on the public portal.
    ''' </summary>
    Public Function GetAttachments(Company As String, Key As String) As IO.Stream Implements SupportPortal.ISupportAPI.GetAttachments
        Dim DBSys As New OdbcConnection()
        Dim DBData As New OdbcConnection()
        Dim DBArchive As New OdbcConnection()
        ' Login and Utility are saved here and restored in Finally, so the company switch and
        ' SessionID change are undone before the call ends.
        Dim backLogin = Login
        ' Saved together with Login so the two stay consistent.
        Dim backUtility = Utility
        Try


            ' Rejects the request before any database work.
            FunzioniWS.InterceptRequest(ctx)

            ' Apre il collegamento
            DBSys.ConnectionString = Login.DBString
            ' System connection needed for session validation.
            DBSys.Open()

            ' Rebuilt before validation; it is rebuilt again once Login holds the caller.
            Utility = New TelnoVan.TelnoVan(Login)


            ' *** Ottiene l'accesso mobile (Contiene l'id della sessione e il device)
            Dim MobAcc As MobileAccess = FunzioniWS.ValidaRequest(DBSys, ctx, Login)
            ' rimpostazione della lingua
            If Login.Lingua.IsNotEmpty Then Resources.SupportPortal.Culture = New Globalization.CultureInfo(Login.Lingua)
            ' Helper rebuilt after ValidaRequest has set the caller.
            Utility = New TelnoVan.TelnoVan(Login)

            ' Connessione verso l'azienda dati
            DBData.ConnectionString = Login.DBAziendaString
            ' Opened for the caller's own company; reopened below if a different company is
            ' requested.
            DBData.Open()

            ' Crea l'oggetto con i dati ticket
            Dim impostazioni As Dictionary(Of String, String) = Utility.GetFunctions(DBSys, "GestioneTicket", "", True)
            ' Ticket management parameters read from the system database.
            Dim parametri As Dictionary(Of String, String) = Utility.GetParameters(DBSys, "GestioneTicket", "", True)
            ' Translation dictionary for the ticket management application in the caller's
            ' language.
            Dim lang As Dictionary(Of String, String) = Utility.GetDictionary(Login.Lingua, Login.RootPath & "\PWNET\Applications\GestioneTicket\Dictionary", "application")

            ' Built with the caller's login before any company switch.
            Dim FR As New PWKernel.FunzioniRapportini(Login)
            ' Built before any company switch as well.
            Dim FPW As New PWKernel.FunzioniPegasoWeb(Login)

            ' *** Ottiene tramite chiave il ticket
            Login.SessionID = Utility.ValidateString(MobAcc.Device, MatchType.Device).PadRight(20, " "c).Substring(0, 20).Trim()

            ' Key is the attachment key, not the ticket key.
            Dim CodTicket As Integer = 0
            ' Non-numeric or non-positive keys get 400.
            If Not Integer.TryParse(Key, CodTicket) OrElse CodTicket <= 0 Then Throw WSDescException.NoLog(HttpStatusCode.BadRequest, Resources.SupportPortal.ticketNonValido)

            ' For another company Login is switched and the data connection is reopened against
            ' it.
            If Company <> Login.Azienda Then
                Dim loginTmp = Utility.CaricaLoginWebConfigDaAzienda(ConfigurationManager.AppSettings, Company)
                If loginTmp Is Nothing Then Throw WSDescException.GenericError("er_CaricaLoginWebConfigDaAzienda_{0}", Company)
                ' The caller's identity and language carry over to the other company's login.
                loginTmp.Gruppo = Login.Gruppo
                loginTmp.Utente = Login.Utente
                loginTmp.Lingua = Login.Lingua
                loginTmp.validLicense = True
                ' Finally restores the saved Login, so this switch lasts only for the call.
                Login = loginTmp
                ' Helper rebuilt for the switched login.
                Utility = New TelnoVan.TelnoVan(Login)
                ' Reopened so all later reads hit the requested company's data.
                DBData.Close()
                ' Connection string taken from the switched login.
                DBData.ConnectionString = Login.DBAziendaString
                ' Reopened against the requested company.
                DBData.Open()
            End If

            ' Carica le info dell'allegato
            Dim FT As New PWKernel.FunzioniTicket(Login)
            ' The attachment is loaded first; its ChiaveTicket then leads to the ticket used for
            ' the access check.
            Dim att As PWKernel.FunzioniTicket.AllegatoTicket = FT.RecuperaAllegatoTicket(DBData, CodTicket)
            ' A missing attachment or a missing document link gives 404.
            If att.Chiave <= 0 OrElse att.CodiceDocumento <= 0 Then Throw WSDescException.NoLog(HttpStatusCode.NotFound, Resources.CommercialComplaints.allegatoNonTrovato)

            ''**** Controllo di accesso al ticket ****
            ' Recupera il ticket
            Dim tk = FT.RecuperaTicket(DBData, att.ChiaveTicket)
            ' The ticket behind the attachment must exist.
            If tk.Chiave <= 0 Then Throw WSDescException.GenericError(404, "er_RecuperaTicket_{0}", att.ChiaveTicket)

            ' CConrolla l'argomento e la tipologia specifici relativi al ticket
            Dim connectedEntity = RecuperaConfigurazione(DBSys, DBData)
            ' Same entity and company match as in GetTicket.
            Dim HaveAccess = (From en In connectedEntity.ConnectedEntities Where en.Code = tk.CodiceElemento AndAlso en.Company = Company).Count >= 1
            If Not HaveAccess Then
                ' Non ha accesso al reclamo
                Throw WSDescException.NoLog(HttpStatusCode.Unauthorized, Resources.SupportPortal.nonAutorizzatoATicket)
            End If
            ' ***

            DBArchive.ConnectionString = Login.DBArchivioString
            ' The archive database is opened only after access has been granted.
            DBArchive.Open()

            'Controlla il tipodoc dell'allegato per vedere se è visibile sul portale
            Dim DocMan As New PWKernel.FunzioniDocumentale(Login)
            ' The document type's group decides whether the attachment may be shown on the portal.
            Dim gruppoTipoDoc = DocMan.RecuperaTipoGruppoDoc(DBData, att.TipoDocumento, True)
            ' Any publication other than PortalePubblico gets the same 404 as a missing
            ' attachment.
            If gruppoTipoDoc.Pubblicazione <> PWKernel.FunzioniDocumentale.Pubblicazione.PortalePubblico Then
                Throw WSDescException.NoLog(HttpStatusCode.NotFound, Resources.CommercialComplaints.allegatoNonTrovato)
            End If

            ' Document properties from the data database, used to work out the file path.
            Dim proprieta = DocMan.ProprietaDocumento(DBData, att.CodiceDocumento)
            ' A non-positive code means no properties were found.
            If proprieta.Codice <= 0 Then Throw WSDescException.GenericError("er_ProprietaDocumento_{0}", att.CodiceDocumento)

            ' Ottiene il percorso del file per cui memorizza in percorsoimg il percorso del file
            Dim percorsoimg = DocMan.CalcolaPercorsoDocumento(DBArchive, proprieta)
            ' Se il percorso non era presente segnala errore
            If (percorsoimg & "").Trim = "" OrElse Not IO.File.Exists(percorsoimg) Then Throw WSDescException.GenericError("File non esiste {0}", percorsoimg)

            ' Database connections are closed before the file is read.
            DBSys.Close()
            ' Closed before the file is read.
            DBData.Close()

            ' *** Restituisce il contenuto del file 
            Dim MimeType As String = System.Web.MimeMapping.GetMimeMapping(percorsoimg)

            ' The file name is taken from the path and sent in the content-disposition header.
            Dim fisinfo As New IO.FileInfo(percorsoimg)
            ' Status, content type and headers are set before the body is produced.
            ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK
            ' The MIME type is worked out from the file extension.
            ctx.OutgoingResponse.ContentType = MimeType
            ' inline asks the client to display the file rather than save it, using the file's own
            ' name.
            ctx.OutgoingResponse.Headers.Add("content-disposition", "inline;filename=""" & fisinfo.Name & """")

            ' Opened with FileMode.Open, so the file must exist; the check above has confirmed
            ' that.
            Dim fs As IO.FileStream = System.IO.File.Open(percorsoimg, System.IO.FileMode.Open)
            ' The file length sets both the response length and the buffer size.
            Dim byteLength As Long = fs.Length
            ' ContentLength matches the number of bytes in the buffer.
            ctx.OutgoingResponse.ContentLength = byteLength
            Dim fileContent() As Byte
            ' The array upper bound is length minus one, giving exactly length bytes.
            ReDim fileContent(byteLength - 1)

            ' start counts the bytes read so far; currBytes starts at 1 so the loop runs at least
            ' once.
            Dim start As Long = 0
            Dim currBytes As Long = 1
            ' Read may return fewer bytes than asked for, so the loop repeats until it returns 0;
            ' for a 10-byte file the first read returns 10, the next asks for 0 bytes and returns
            ' 0, and the loop ends.
            While currBytes > 0
                currBytes = fs.Read(fileContent, start, byteLength - start)
                ' Advances the write offset by the bytes just read.
                start += currBytes
            End While
            ' The file is closed before the stream is returned, so the response does not hold the
            ' file open.
            fs.Close()
            ' The client receives a memory stream over the bytes already read.
            Return New IO.MemoryStream(fileContent)

        Catch ex As Exception
            ' Failures are logged with the current login.
            Log(ex)
            ' Only the status code reports the error; no body is returned.
            ctx.OutgoingResponse.StatusCode = ex.StatusCode
            ' A Nothing stream means there is no content.
            Return Nothing
        Finally
            ' Closes whatever is still open.
            If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
            ' Cleanup for the data connection.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            ' The archive connection is only opened after the access check, so it may still be
            ' closed.
            If DBArchive.State <> ConnectionState.Closed Then DBArchive.Close()
            ' Restores the constructor's login and helper whatever path was taken.
            Login = backLogin
            ' Restored together with Login.
            Utility = backUtility
        End Try
    End Function

    ''' <summary>
    ''' Returns the portal-visible activities of one ticket since an optional date, then marks the
    ''' ticket's activities and notifications as read by the caller.
    ''' </summary>
    Public Function GetActivities(Company As String, stringKey As String, fromDate As String) As GetResult(Of List(Of SupportPortal.SupportActivity)) Implements SupportPortal.ISupportAPI.GetActivities
        Dim DBData As New OdbcConnection()
        Dim DBSys As New OdbcConnection()
        Try
            ' Rejects the request before any database work.
            FunzioniWS.InterceptRequest(ctx)

            ' Apre il collegamento
            DBSys.ConnectionString = Login.DBString
            ' Needed for session validation.
            DBSys.Open()


            ' *** Ottiene l'accesso mobile (Contiene l'id della sessione e il device)
            Dim MobAcc As MobileAccess = FunzioniWS.ValidaRequest(DBSys, ctx, Login)


            ' rirpistinazione della lingua
            If Login.Lingua.IsNotEmpty Then Resources.SupportPortal.Culture = New Globalization.CultureInfo(Login.Lingua)
            ' Helper rebuilt for the validated caller.
            Utility = New TelnoVan.TelnoVan(Login)


            ' Connessione verso l'azienda dati
            DBData.ConnectionString = Login.DBAziendaString
            ' Caller's company data connection; reopened below for another company.
            DBData.Open()

            ' *** Ottiene tramite chiave il ticket
            If Company <> Login.Azienda Then
                ' The other company's login is used for all later ticket reads.
                Dim loginTmp = Utility.CaricaLoginWebConfigDaAzienda(ConfigurationManager.AppSettings, Company)
                If loginTmp Is Nothing Then Throw WSDescException.GenericError("er_CaricaLoginWebConfigDaAzienda_{0}", Company)
                loginTmp.Gruppo = Login.Gruppo
                ' The caller's identity and language carry over to the switched login.
                loginTmp.Utente = Login.Utente
                loginTmp.Lingua = Login.Lingua
                loginTmp.validLicense = True
                ' Unlike GetAttachments, nothing restores Login afterwards.
                Login = loginTmp
                ' Helper rebuilt for the switched login.
                Utility = New TelnoVan.TelnoVan(Login)
                ' Reopened so the ticket and its activities come from the requested company.
                DBData.Close()
                DBData.ConnectionString = Login.DBAziendaString
                ' Reopened against the requested company.
                DBData.Open()

            End If



            ' Crea l'oggetto con i dati ticket
            Dim impostazioni As Dictionary(Of String, String) = Utility.GetFunctions(DBSys, "GestioneTicket", "", True)
            ' Ticket management parameters from the system database.
            Dim parametri As Dictionary(Of String, String) = Utility.GetParameters(DBSys, "GestioneTicket", "", True)
            ' Translations used to label the system user and to build activity descriptions.
            Dim lang As Dictionary(Of String, String) = Utility.GetDictionary(Login.Lingua, Login.RootPath & "\PWNET\Applications\GestioneTicket\Dictionary", "application")
            ' Built after the company switch, so it works on the requested company.
            Dim FT As New PWKernel.FunzioniTicket(Login)
            ' Also built after the switch.
            Dim FPW As New PWKernel.FunzioniPegasoWeb(Login)
            ' Used to check whether each attachment's document type is published.
            Dim FDoc As New PWKernel.FunzioniDocumentale(Login)

            Dim CodTicket As Integer = 0
            ' Only the format is checked here; a non-positive key is caught by the Chiave test
            ' after the read.
            If Not Integer.TryParse(stringKey, CodTicket) Then Throw WSDescException.NoLog(HttpStatusCode.BadRequest, Resources.SupportPortal.ticketNonValido)
            Dim tk As PWKernel.FunzioniTicket.Ticket = FT.RecuperaTicket(DBData, CodTicket)
            ' A missing ticket gives 404.
            If tk.Chiave <= 0 Then Throw WSDescException.GenericError(404, "er_RecuperaTicket_{0}", CodTicket)

            ' Controlla l'argomento e la tipologia specifici relativi al ticket
            Dim connectedEntity = RecuperaConfigurazione(DBSys, DBData)
            ' Same access rule as the other single-ticket operations.
            Dim HaveAccess = (From en In connectedEntity.ConnectedEntities Where en.Code = tk.CodiceElemento AndAlso en.Company = Company).Count >= 1
            If Not HaveAccess Then Throw WSDescException.NoLog(HttpStatusCode.Unauthorized, Resources.SupportPortal.nonAutorizzatoATicket)


            ' Stays at DateTime.MinValue when fromDate is missing or in the wrong format.
            Dim minDate As DateTime = DateTime.MinValue
            ' Expects an ISO-style timestamp with optional fractional seconds and a trailing Z; on
            ' failure TryParseExact sets the result to DateTime.MinValue.
            DateTime.TryParseExact(fromDate, "yyyy'-'MM'-'dd'T'HH':'mm':'ss.FFFZ", System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.RoundtripKind, minDate)

            ' Only activity types meant for the portal are requested, starting from minDate.
            Dim allAttivita As ArrayList = FT.RecuperaListaAttivitaTicket(DBData, CodTicket, False, False, , , FT.RecuperaListaTipiAttivitaPortale, minDate)

            Dim maxCountToSend As Integer = 0
            Integer.TryParse(GetDataFromHeaders(ctx, "pw-max-elements") & "", maxCountToSend)
            If maxCountToSend <= 0 Then maxCountToSend = 100



            ' RESTITUZIONE DIZIONARIO -->
            ' Le attivita sono riempite se un utente inserisce un commento o se Pegasoweb inserisce un'attvità e setta DSPNOTE=TRUE
            Dim result As New List(Of TelnoVanWS.SupportPortal.SupportActivity)


            ' Caches the display name of each user code so each name is looked up once.
            Dim hashNome As New Dictionary(Of String, String)
            ' Caches document type groups by code for the publication check.
            Dim hashDoc As New Dictionary(Of String, PWKernel.FunzioniDocumentale.TipoGruppoDoc)

            ' Activities are turned into portal items according to their type.
            For Each extAct As PWKernel.FunzioniTicket.AttivitaTicket In allAttivita
                ' Converte le note
                Dim utenteInserito As String = Nothing
                ' The first time a user code appears, its display name is worked out and cached.
                If Not hashNome.TryGetValue(extAct.Utente, utenteInserito) Then
                    ' Prende il nome dell'utente
                    If UsaUtenteSystem(extAct.Utente) Then
                        ' System-type accounts are shown with the translated system label.
                        utenteInserito = lang.Translate("system")     '"System"
                    Else
                        ' Other users are shown by first and last name from the system users
                        ' table.
                        utenteInserito = Utility.GetCodeValue(DBSys, "an_utenti", extAct.Utente, "CODICE", "CONCAT(NOME,' ',COGNOME) ")
                    End If
                    ' Cached even if empty, so the lookup is not repeated.
                    hashNome(extAct.Utente) = utenteInserito
                End If


                ' Only activities linked to an attachment go through the publication check.
                If extAct.ChiaveAllegato > 0 Then
                    ' A linked attachment that cannot be found aborts the whole call with 404.
                    Dim allegato As FunzioniTicket.AllegatoTicket = FT.RecuperaAllegatoTicket(DBData, extAct.ChiaveAllegato)
                    ' Chiave <= 0 means the attachment was not found.
                    If allegato.Chiave <= 0 Then Throw WSDescException.GenericError(404, "er_RecuperaAllegatoTicket_{0}", extAct.ChiaveAllegato)

                    ' Controlla se il tipo di allegato è visibile sul portale
                    Dim tipoGruppoDoc As PWKernel.FunzioniDocumentale.TipoGruppoDoc
                    ' Controlla se il gruppoDocumento collegato all'allegato è un gruppo pubblico per visualizzarlo
                    If Not hashDoc.ContainsKey(allegato.TipoDocumento) Then
                        ' The group is read once per document type.
                        tipoGruppoDoc = FDoc.RecuperaTipoGruppoDoc(DBData, allegato.TipoDocumento, True)
                        ' An unknown document type also aborts the call.
                        If tipoGruppoDoc.Codice.IsEmpty Then Throw WSDescException.GenericError(404, "er_RecuperaTipoGruppoDoc_{0}", allegato.TipoDocumento)
                        ' Stored so later activities with the same type skip the lookup.
                        hashDoc.Add(allegato.TipoDocumento, tipoGruppoDoc)
                    End If

                    ' An activity whose attachment type is not published on the public portal is
                    ' left out entirely, note included.
                    If hashDoc(allegato.TipoDocumento).Pubblicazione <> PWKernel.FunzioniDocumentale.Pubblicazione.PortalePubblico Then
                        ' Tipo documento non visibile sul portale non inserisce il commento
                        Continue For
                    End If

                End If


                ' The activity type decides how many items are produced and whether they count as
                ' user comments.
                Select Case extAct.Tipo
                    ' A user comment gives one item, and only when its note is not empty.
                    Case TipoAttivita.CommentoUtente
                        ' The note is passed through ValidateString with the Html match type
                        ' before being sent.
                        If extAct.Nota.IsNotEmpty Then result.Add(New TelnoVanWS.SupportPortal.SupportActivity() With {
                             .Key = extAct.Chiave,
                             .CreatedAt = extAct.Data,
                             .CreatedBy = New GenericCodeValue(Of String)(extAct.Utente, utenteInserito),
                             .Content = Utility.ValidateString(extAct.Nota, MatchType.Html),
                             .IsUserComment = True
                             })

                    ' These types can give two items: the user's note, if any, then a generated
                    ' description of the activity.
                    Case TipoAttivita.InserimentoTicket, TipoAttivita.ChiusuraSospesoUtente
                        ' Optional first item, flagged as a user comment.
                        If extAct.Nota.IsNotEmpty Then result.Add(New TelnoVanWS.SupportPortal.SupportActivity() With {
                             .Key = extAct.Chiave,
                             .CreatedAt = extAct.Data,
                             .CreatedBy = New GenericCodeValue(Of String)(extAct.Utente, utenteInserito),
                             .Content = Utility.ValidateString(extAct.Nota, MatchType.Html),
                             .IsUserComment = True
                             })

                        ' Second item, always added for these types, holding the generated
                        ' description.
                        result.Add(New TelnoVanWS.SupportPortal.SupportActivity() With {
                             .Key = extAct.Chiave,
                             .CreatedAt = extAct.Data,
                             .CreatedBy = New GenericCodeValue(Of String)(extAct.Utente, utenteInserito),
                             .Content = FT.GeneraDescrizioneAttivitaTicket(DBSys, extAct, tk, False, , , lang, , , , True),
                             .IsUserComment = False
                             })
                    ' Sub-ticket activations produce no item.
                    Case TipoAttivita.AttivaSubTicket
                    ' Any other type gives one generated description, not flagged as a user
                    ' comment.
                    Case Else
                        ' Altro tipo di notifica che viene inserita come antivita
                        result.Add(New TelnoVanWS.SupportPortal.SupportActivity() With {
                        .Key = extAct.Chiave,
                        .CreatedAt = extAct.Data,
                        .CreatedBy = New GenericCodeValue(Of String)(extAct.Utente, utenteInserito),
                        .Content = FT.GeneraDescrizioneAttivitaTicket(DBSys, extAct, tk, False, , , lang),
                        .IsUserComment = False
                        })
                End Select


            Next
            ' Runs after the list is built; if recording the access fails, the whole call fails
            ' and no activities are returned.
            If Not FT.AggiornaAccessoAttivita(DBData, Nothing, CodTicket) Then Throw New Exception("er_AggiornaAccessoConversazione_" & CodTicket)
            ' Marks this ticket's notifications as read for the current user without waiting.
            FT.LeggiNotificheNonBloccante(New List(Of Integer) From {CodTicket}, New List(Of String) From {Login.Utente}, Nothing, 0)

            ' Closed explicitly on success; Finally repeats the check.
            DBData.Close()
            DBSys.Close()

            ' 200 only on success.
            ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK
            ' Returns the list with an empty error text.
            Return New GetResult(Of List(Of SupportPortal.SupportActivity))(result, "")

        Catch ex As Exception
            ' Errors are logged before the response is built.
            Log(ex)
            ' The status comes from the exception.
            ctx.OutgoingResponse.StatusCode = ex.StatusCode
            ' The payload is Nothing on failure.
            Return New GetResult(Of List(Of SupportPortal.SupportActivity))(Nothing, ex.Description)
        Finally
            ' Closes any connection left open.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            ' Same cleanup for the system connection.
            If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
        End Try

    End Function


    ''' <summary>
    ''' Creates a ticket from a multipart body: the data part holds JSON with the ticket fields and
    ''' the file_ parts are attachments. Data and archive writes run in two separate transactions.
    ''' </summary>
    Public Function CreateTicket(data As IO.Stream) As GetResult(Of SupportPortal.TicketInfo) Implements SupportPortal.ISupportAPI.CreateTicket
        ' Carries the data transaction for the whole ticket creation.
        Dim DBData As New OdbcConnection()
        ' Archive database where attachment documents are written.
        Dim DBArchive As New OdbcConnection()
        ' A second connection to company data, used outside the transaction for the code
        ' configuration and for building the response.
        Dim DBDoc As New OdbcConnection()
        ' Kept in a variable so the Catch can roll back; set to Nothing after commit.
        Dim transaction As OdbcTransaction = Nothing
        ' Archive transaction, rolled back in the Catch if it was started.
        Dim docTransaction As OdbcTransaction = Nothing
        ' System database connection, used for validation and parameters.
        Dim DBSys As New OdbcConnection()

        Try
            ' Rejects the request before anything is opened.
            FunzioniWS.InterceptRequest(ctx)

            ' Connessione verso l'azienda dati
            DBDoc.ConnectionString = Login.DBAziendaString
            ' Opened with the constructor's login, before validation.
            DBDoc.Open()

            ' Connessione verso l'azienda dati
            DBData.ConnectionString = Login.DBAziendaString
            ' Same connection string as DBDoc.
            DBData.Open()

            ' Apre il collegamento
            DBSys.ConnectionString = Login.DBString
            ' Needed for ValidaRequest.
            DBSys.Open()


            ' Used only to read the next completion order among child tickets.
            Dim command As System.Data.Odbc.OdbcCommand = Nothing

            ' *** Ottiene l'accesso mobile (Contiene l'id della sessione e il device)
            Dim MobAcc As MobileAccess = FunzioniWS.ValidaRequest(DBSys, ctx, Login)
            ' rimpostazione della lingua  creante ticket
            If Login.Lingua.IsNotEmpty Then Resources.SupportPortal.Culture = New Globalization.CultureInfo(Login.Lingua)
            ' Rebuilt after validation has filled Login.
            Utility = New TelnoVan.TelnoVan(Login)


            ' The session ID comes from the device value: padded to at least 20 characters, cut to
            ' 20, then trimmed, so a short value stays as is and a 25-character one keeps its
            ' first 20.
            Login.SessionID = Utility.ValidateString(MobAcc.Device, MatchType.Device).PadRight(20, " "c).Substring(0, 20).Trim()

            ' Temporary folder where uploaded files are written before being stored as
            ' attachments.
            Dim FilesCachePath = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Temporary, "GENERIC", "", "", 0, "")

            ' Ottiene la configurazione dell'azienda relativa all'utente (contiene anche il soddisfacemento delle condizioni speciali)
            Dim parametri As Dictionary(Of String, String) = Utility.GetParameters(DBSys, "GestioneTicket", "", True)

            ' ParseFiles splits the multipart body; for each file the callback writes it into the
            ' temporary folder and returns the saved path, so files maps part names to values or
            ' saved paths.
            Dim files = ParseFiles(data, ctx.IncomingRequest.ContentType,
                                   Function(Fn As String, s As IO.Stream) As String
                                       ' Each upload is saved under its own name inside the
                                       ' temporary folder.
                                       Using fileStream As IO.FileStream = IO.File.Create(IO.Path.Combine(FilesCachePath, Fn))
                                           ' Copies the whole part stream to disk.
                                           s.CopyTo(fileStream)
                                           ' Flushed and closed before returning, so the file is
                                           ' complete when it is used later.
                                           fileStream.Flush()
                                           fileStream.Close()
                                           ' The full path of the saved file is returned and
                                           ' becomes the value for that part.
                                           Return fileStream.Name
                                       End Using
                                   End Function)

            Dim create As New SupportPortal.SupportCreate()
            ' The data part must hold JSON for SupportCreate; a parse failure puts the raw text
            ' into the error.
            If Not Json_ReadToObject(files("data"), create) Then Throw WSDescException.GenericError("erJson_ReadToObject JSON: {0}", files("data") & "")
            ' A JSON body that reads as null is a bad request.
            If create Is Nothing Then Throw WSDescException.NoLog(HttpStatusCode.BadRequest, Resources.Generic.EX_InvalidData)


            ' Check CONFIGURAZIONE
            ' Ottiene le configurazioni
            Dim config = RecuperaConfigurazione(DBSys, DBData)
            ' Without linked entities the caller cannot create tickets and gets 401.
            If config.ConnectedEntities.Count <= 0 Then Throw WSDescException.NoLog(HttpStatusCode.Unauthorized, "Unauthorized")

            ' A caller linked to exactly one company always uses it; otherwise the company in the
            ' request body is used.
            Dim selCompany As String
            ' With two companies the body's Company decides; with one the body value is ignored.
            If config.ConnectedCompanies.Count <> 1 Then selCompany = create.Company Else selCompany = config.ConnectedCompanies.First.Code
            ' Entity chosen the same way: a single linked entity wins over the body.
            Dim selEntity As String
            ' With several entities the body's Entity is used.
            If config.ConnectedEntities.Count <> 1 Then selEntity = create.Entity Else selEntity = config.ConnectedEntities.First.Code

            ' For another company only Login is switched here; Utility still wraps the previous
            ' login object, and the data connections opened above stay as they are.
            If selCompany <> Login.Azienda Then
                Dim loginTmp = Utility.CaricaLoginWebConfigDaAzienda(ConfigurationManager.AppSettings, selCompany)
                If loginTmp Is Nothing Then Throw WSDescException.GenericError("er_CaricaLoginWebConfigDaAzienda_{0}", selCompany)
                ' The caller's identity and language carry over to the chosen company's login.
                loginTmp.Gruppo = Login.Gruppo
                loginTmp.Utente = Login.Utente
                loginTmp.Lingua = Login.Lingua
                loginTmp.validLicense = True
                ' From here on Login.Azienda is the chosen company, which the argument and type
                ' checks below compare against.
                Login = loginTmp
            End If


            ' Built after the possible switch, so numbering and company functions follow the
            ' chosen company.
            Dim FPW As New PWKernel.FunzioniPegasoWeb(Login)


            ' Ticket functions for the chosen company.
            Dim FT As New PWKernel.FunzioniTicket(Login)
            ' Document functions used for the attachment type check.
            Dim FDoc As New PWKernel.FunzioniDocumentale(Login)

            ' Check ARGOMENTO e TIPOLOGIA
            Dim selargomento = config.Arguments.FirstOrDefault(Function(E) E.Code = create.Argument AndAlso E.Company = Login.Azienda)
            ' The argument must be among the caller's authorized arguments for the chosen company.
            If selargomento Is Nothing Then Throw WSDescException.NoLog(HttpStatusCode.BadRequest, Resources.SupportPortal.argomentoNonValido)

            ' The type must be authorized for the same company.
            Dim seltipo = config.Types.FirstOrDefault(Function(E) E.Code = create.Type AndAlso E.Company = Login.Azienda)
            ' It must also list the chosen argument, which RecuperaArgomentiAutorizzati filled per
            ' type.
            If seltipo Is Nothing OrElse Not seltipo.Arguments.Contains(selargomento.Code) Then Throw WSDescException.NoLog(HttpStatusCode.BadRequest, Resources.SupportPortal.tipologiaNonValida)

            ' Recupera dati dalla tipologia
            Dim tipologiaDef = FT.RecuperaTipologia(DBData, transaction, seltipo.Code)
            ' The full type definition supplies the progress type and default attachment document
            ' type.
            If tipologiaDef.Codice.IsEmpty Then Throw WSDescException.GenericError("er_RecuperaTipologia_{0}", seltipo.Code)

            ' Dati inseriti dall'utente
            Dim priority As SupportPortal.SupportPriority = create.Priority
            ' Subject and description come from the request body as given.
            Dim oggTicket As String = create.Subject
            ' The description becomes the ticket's initial activity text.
            Dim contenutoAttivita As String = create.Description

            'intercetto le lingue
            Dim lang = Utility.GetDictionary(Login.Lingua, Login.RootPath & "\PWNET\Applications\GestioneTicket\Dictionary", "application")


            ' Every data write from here on uses this transaction until the commit below.
            transaction = DBData.BeginTransaction()

            ' *** Crea il ticket
            Dim data_creazione As Integer = DateTime.Today.ToInt
            ' Neither of these two locals is read in the rest of the method.
            Dim dittaOrigine As String = ""
            Dim selezioneImpostazioni As Boolean = False

            ' Esamina l'impostazione del ticket
            ' Esamian le impostazioni del ticket per prende l'utente e il gruppo a cui va associato e assegnato
            Dim imp As FunzioniTicket.ImpostazioneTicket = FT.RecuperaImpostazioneTicketDaFunzioneFallbackUtenteGruppo(DBData, transaction, FunzioniTicket.FunzioneImpostazione.GestioneTicket, selargomento.Code, seltipo.Code, "",
                                                                                                                            Login.Utente, Login.Gruppo, FunzioniTicket.Priorita.Tutte, True)

            ' A setting must match the argument, type, user and group, otherwise creation fails.
            If imp.Chiave <= 0 Then Throw WSDescException.GenericError("er_InserisciTicket")

            ' Se non trovato lo collega come figlio a quello sopra
            ' Caso di ticket collegato nonostante non sia visibile sulla tabella
            Dim TicketPadre As Integer = FT.RecuperaTicketPadreDaImpostazioni(DBData, transaction, imp, selEntity, CInt(DateTime.Today.ToString("yyyyMMdd")))
            ' A negative value means an error; zero means the new ticket has no parent.
            If TicketPadre < 0 Then
                Throw WSDescException.GenericError("er_RecuperaTicketPadreDaImpostazioni")
            End If

            ' Ricostrusice la gerarchia dei ticket
            Dim ticketPadreObj As FunzioniTicket.Ticket = Nothing
            ' Stays 0 when there is no parent.
            Dim OrdinePadre As Integer = 0
            ' Only with a parent is the order among its children computed.
            If TicketPadre > 0 Then
                'recupera il ticket padre
                ticketPadreObj = FT.RecuperaTicket(DBData, transaction, TicketPadre)

                ' The parent read inside the transaction must exist.
                If ticketPadreObj.Chiave <= 0 Then Throw New Exception("er_RecuperaTicket_" & TicketPadre)


                Dim risp As String
                ' Next completion order among the parent's children: the highest existing value
                ' plus one, with COALESCE giving 1 for the first child; existing orders 1 and 3
                ' give 4.
                Dim sql = "SELECT COALESCE(MAX(ORDINECOMPLETAMENTO),0)+1 FROM dt_ticket WHERE TICKETORIGINE = " & ticketPadreObj.Chiave

                ' Runs on the data connection inside the open transaction, as required once a
                ' transaction is active on it.
                command = New System.Data.Odbc.OdbcCommand(sql, DBData, transaction)
                ' A null scalar becomes an empty string, which leaves the order at 0.
                risp = command.ExecuteScalar & ""
                If risp.Trim <> "" Then
                    ' The scalar is parsed as an integer order.
                    OrdinePadre = Integer.Parse(risp)
                End If

            End If

            ' Se il ticket padre è collegato allora lo stato iniziale del ticket corrente è "definito" altrimenti è "nuovo"
            Dim StatoIniziale As FunzioniTicket.StatoPrj = FT.StatiDefTicket(selargomento.Code, seltipo.Code).Nuovo
            ' Under an open parent the new ticket starts in the definition state instead of the
            ' new state.
            If ticketPadreObj.Chiave > 0 AndAlso ticketPadreObj.StatoTicket.StatoBase = FunzioniTicket.StatoBaseTicket.Aperto Then
                ' Both states come from the state set of the chosen argument and type.
                StatoIniziale = FT.StatiDefTicket(selargomento.Code, seltipo.Code).Definizione
            End If

            ' Calcolo il codice trou serv desk
            Dim confToCodeTicket = FT.RecuperaConfCodiceTicket(DBDoc, Nothing, selargomento.Code, seltipo.Code)
            ' Builds the document number from the counter configuration for the current year,
            ' inside the transaction.
            Dim DocNum As String = FPW.calcolaNumDoc_Contatore(DBData, transaction, confToCodeTicket, Now.Year, True)
            ' Inserisc ticket e i dati di riferimento e recupera la chiave inserita
            Dim chiaveTicket As Integer = FT.InserisciTicket(DBData, transaction, DocNum, priority, selargomento.Code, tipologiaDef.Codice, oggTicket, contenutoAttivita,
                                                           "", selEntity, "", 0, "", 0, False, ticketPadreObj.Chiave, 0, 0, OrdinePadre, 0, 0, "",
                                                           FunzioniTicket.Ricorsivo.Nessuno, 0, 0, 0, False, False, tipologiaDef.TipoAvanz)

            ' A non-positive key means the insert failed.
            If chiaveTicket <= 0 Then Throw WSDescException.GenericError("er_InserisciTicket")

            ' Effettua il numeratura automatica (SE FALSE IL NUMERO INSERITO è MANUALE)
            If Not FPW.SettaContatoreNumeroDoc(DBData, transaction, DocNum, Now.Year, confToCodeTicket) Then Throw WSDescException.GenericError("er_SettaContatoreNumeroDoc_{0}", DocNum)


            ' ASSEGNAZIONE AL GRUPPO E UTENTEalla prima creazione la assegna all'utente dell'impostaz ione
            ' *******************
            ' aggiorna il ticket con lo stato giusto e gli utenti e gruppi coratti (non viene creata una riga in ticket coinvolti)
            Dim utentiAssegnatiTicket As String = ""
            ' Se ci sono utenti inseriti nell'impostazione i metto in lista di quelli collegati al ticket
            If imp.UtentiCoinvolti <> "" Then
                ' Users from the setting come first, each followed by a comma.
                utentiAssegnatiTicket = imp.UtentiCoinvolti & ","
            End If
            ' Se ci sonoi ticket padre estrae gli utenti coinvolti dal ticket padre
            If ticketPadreObj.Chiave > 0 AndAlso ticketPadreObj.UtentiCoinvolti.IsNotEmpty AndAlso (ticketPadreObj.UtentiCoinvolti & "").Trim.Split(","c).Count > 0 Then
                ' Adds the parent's involved users not already listed.
                For Each staff In ticketPadreObj.UtentiCoinvolti.Split(","c)
                    ' The check is a substring test on the text built so far, so a code contained
                    ' in one already added counts as present.
                    If staff.IsNotEmpty AndAlso Not utentiAssegnatiTicket.Contains(staff) Then utentiAssegnatiTicket &= staff & ","
                Next

            End If
            'Toglie l'ultima virgola
            utentiAssegnatiTicket = utentiAssegnatiTicket.TrimEnd(","c)

            ' Carica lo stato definito da impostazione se esiste
            If StatoIniziale.StatoBase <> FunzioniTicket.StatoBaseTicket.Aperto Then StatoIniziale = FT.StatiDefTicket(selargomento.Code, tipologiaDef.Codice).Assegnato

            ' Carica utente e gruppo e aggiorna lo stato positivo
            If imp.UtenteAssegnato.IsNotEmpty OrElse imp.GruppoAssegnato.IsNotEmpty OrElse utentiAssegnatiTicket.IsNotEmpty Then
                ' Assigns the user and group from the setting, involves the collected users and
                ' applies the start state; it runs only when there is someone to assign or
                ' involve.
                If Not FT.AssegnaECoinvolgiSuTicket(DBData, transaction, chiaveTicket, imp.UtenteAssegnato, imp.GruppoAssegnato, utentiAssegnatiTicket.Split(","c), StatoIniziale, True, New String() {}, "", parametri) Then
                    ' Se non può effettuare lo sposatamento lancia un errore
                    Throw WSDescException.GenericError("er_AssegnaTicket_" & chiaveTicket)
                End If
            End If


            ' *** INSERISC ALLEGATO
            ' Carca i documenti in archivio
            DBArchive.ConnectionString = Login.DBArchivioString
            ' The archive connection is opened only once the ticket row exists.
            DBArchive.Open()

            ' A separate transaction on the archive, committed after the data transaction.
            docTransaction = DBArchive.BeginTransaction()


            ' The document type for new attachments must be published on the public portal.
            Dim tipoDocAllegatoVisibile As String = ""
            ' Recupera il tipo documento per l'allegato
            If tipologiaDef.TipoDocAllegatoDefault.IsNotEmpty Then
                ' The type's default document type is used only if its group is public.
                Dim gruppoTipoDoc = FDoc.RecuperaTipoGruppoDoc(DBData, transaction, tipologiaDef.TipoDocAllegatoDefault, True)
                ' Controlla se il gruppoDocumento collegato all'allegato è un gruppo pubblico per visualizzarlo
                If gruppoTipoDoc.Codice.IsNotEmpty AndAlso gruppoTipoDoc.Pubblicazione = FunzioniDocumentale.Pubblicazione.PortalePubblico Then tipoDocAllegatoVisibile = tipologiaDef.TipoDocAllegatoDefault
            End If

            ' Se non ha impostato un forder pubblico cerca quella generica per il prtale
            If tipoDocAllegatoVisibile.IsEmpty AndAlso parametri.GetString("TIPODOCALLEGATOPUBBLICO").IsNotEmpty Then
                ' Otherwise the TIPODOCALLEGATOPUBBLICO parameter is used.
                tipoDocAllegatoVisibile = parametri.GetString("TIPODOCALLEGATOPUBBLICO")
            End If
            ' With neither source available the ticket cannot be created.
            If tipoDocAllegatoVisibile.IsEmpty Then Throw WSDescException.GenericError("Tipo documento non valido, tipodocDefault tipologia non impostato e parametro TIPODOCALLEGATOPUBBLICO non valido")

            ' Attachments are numbered from 1 in the order of the parts.
            Dim counterAllegato As Integer = 1
            ' Only parts whose names start with file_ are attachments; the data part is skipped.
            For Each codfile In files.AllKeys
                ' Other parts, including data, are skipped.
                If Not codfile.StartsWith("file_") Then Continue For

                ' The description is the translated attachment label followed by the counter, for
                ' example label 1, label 2.
                Dim filedesc As String = lang.Translate("allegato", "") & " " & counterAllegato
                ' The saved temporary path returned by the ParseFiles callback.
                Dim filePath As String = files(codfile)
                ' Writes the document to the archive and links it to the ticket, with both
                ' transactions passed in.
                Dim chiaveAllegato As Integer = FT.InserisciAllegatoTicket(DBData, transaction, DBArchive, docTransaction, chiaveTicket, filedesc, filedesc, DateTime.Today.ToIntStr, tipoDocAllegatoVisibile, filePath, Utility.CryptData(filePath))
                ' A failed insert aborts the whole creation.
                If chiaveAllegato <= 0 Then Throw WSDescException.GenericError("er_InserisciAllegatoTicket{0}", chiaveTicket)
                ' Counter moves on for the next attachment.
                counterAllegato += 1
            Next


            ' Recupera il nuovo ticket appena creato   
            Dim tk As PWKernel.FunzioniTicket.Ticket = FT.RecuperaTicket(DBData, transaction, chiaveTicket)
            ' The new ticket is read back inside the transaction, before the commit.
            If tk.Chiave <= 0 Then Throw WSDescException.GenericError("er_RecuperaTicket_{0}", chiaveTicket)

            ' Salva le informazioni effettuate
            transaction.Commit()
            ' Cleared after commit so the Catch does not roll back a committed transaction.
            transaction = Nothing

            ' Crea l'oggetto tickeinf 
            Dim result As New SupportPortal.TicketInfo(tk, Login, Utility, DBDoc, DBSys, lang, True, Nothing)

            ' Salva le informazioni effettuate
            docTransaction.Commit()

            ' Chiude le connessioni
            DBDoc.Close()
            ' DBDoc was used to build the result, so it is closed only now.
            DBData.Close()
            ' Closed after the archive commit.
            DBArchive.Close()
            ' All connections closed on success.
            DBSys.Close()

            ' On success no status is set here, so the response keeps its default status.
            Return New GetResult(Of SupportPortal.TicketInfo)(result, "")

        Catch ex As Exception
            ' The data transaction is rolled back only while it is still set; once committed it
            ' has been cleared.
            If transaction IsNot Nothing Then transaction.Rollback()
            ' The archive transaction is rolled back if it was started.
            If docTransaction IsNot Nothing Then docTransaction.Rollback()
            ' Logged after the rollbacks.
            Log(ex)
            ' The status comes from the exception.
            ctx.OutgoingResponse.StatusCode = ex.StatusCode
            ' The payload is Nothing on failure.
            Return New GetResult(Of SupportPortal.TicketInfo)(Nothing, ex.Description)
        Finally
            ' Closes any connection left open.
            If DBDoc.State <> ConnectionState.Closed Then DBDoc.Close()
            ' Same cleanup for the data connection.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            ' Same cleanup for the system connection.
            If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
            ' Same cleanup for the archive connection.
            If DBArchive.State <> ConnectionState.Closed Then DBArchive.Close()
        End Try
    End Function

    ''' <summary>
    ''' Adds a user comment to a ticket of the given company inside a transaction and returns the
    ''' stored comment.
    ''' </summary>
    Public Function AddComment(Company As String, stringKey As String, content As String) As GetResult(Of SupportPortal.SupportActivity) Implements SupportPortal.ISupportAPI.AddComment
        Dim DBData As New OdbcConnection()
        ' A second connection to the same company, used by RecuperaConfigurazione while DBData
        ' holds the open transaction.
        Dim DBRemote As New OdbcConnection()
        ' Kept for rollback in the Catch.
        Dim transaction As OdbcTransaction = Nothing
        ' System connection, used for validation, parameters and user names.
        Dim DBSysLogin As New OdbcConnection()
        Try


            ' Rejects the request before any database work.
            FunzioniWS.InterceptRequest(ctx)

            ' Apre il collegamento
            DBSysLogin.ConnectionString = Login.DBString
            ' Needed for session validation.
            DBSysLogin.Open()


            ' *** Ottiene l'accesso mobile (Contiene l'id della sessione e il device)
            Dim MobAcc As MobileAccess = FunzioniWS.ValidaRequest(DBSysLogin, ctx, Login)


            '' rimpostazione della lingua add comment
            If Login.Lingua.IsNotEmpty Then Resources.SupportPortal.Culture = New Globalization.CultureInfo(Login.Lingua)
            ' Helper rebuilt after validation.
            Utility = New TelnoVan.TelnoVan(Login)


            ' connessione verso l'azienda dati
            DBData.ConnectionString = Login.DBAziendaString
            ' Caller's company data connection.
            DBData.Open()

            ' Same company as DBData, but outside the transaction.
            DBRemote.ConnectionString = Login.DBAziendaString
            ' Opened alongside DBData.
            DBRemote.Open()


            ' Crea l'oggetto con i dati ticket
            Dim impostazioni As Dictionary(Of String, String) = Utility.GetFunctions(DBSysLogin, "GestioneTicket", "", True)
            ' Ticket management parameters.
            Dim parametri As Dictionary(Of String, String) = Utility.GetParameters(DBSysLogin, "GestioneTicket", "", True)
            ' Translations used for the system label and passed to the activity insert.
            Dim lang As Dictionary(Of String, String) = Utility.GetDictionary(Login.Lingua, Login.RootPath & "\PWNET\Applications\GestioneTicket\Dictionary", "application")

            ' Built with the caller's login.
            Dim FPW As New PWKernel.FunzioniPegasoWeb(Login)


            ' *** Ottiene tramite chiave il ticket
            If Company <> Login.Azienda Then
                ' For another company both data connections are reopened against it.
                Dim loginTmp = Utility.CaricaLoginWebConfigDaAzienda(ConfigurationManager.AppSettings, Company)
                If loginTmp Is Nothing Then Throw WSDescException.GenericError("er_CaricaLoginWebConfigDaAzienda_{0}", Company)
                loginTmp.Gruppo = Login.Gruppo
                ' The caller's identity and language carry over.
                loginTmp.Utente = Login.Utente
                loginTmp.Lingua = Login.Lingua
                loginTmp.validLicense = True
                ' From here on Login points at the requested company.
                Login = loginTmp
                ' Helper rebuilt for the switched login.
                Utility = New TelnoVan.TelnoVan(Login)
                ' Reopened against the requested company.
                DBData.Close()
                DBData.ConnectionString = Login.DBAziendaString
                DBData.Open()
                ' The second connection is reopened the same way, so both point at the requested
                ' company.
                DBRemote.Close()
                DBRemote.ConnectionString = Login.DBAziendaString
                ' Reopened against the requested company.
                DBRemote.Open()
            End If

            ' Begun before the ticket read, so the read and insert share the transaction.
            transaction = DBData.BeginTransaction()

            ' *** Ottiene tramite chiave il ticket
            Dim FT As New PWKernel.FunzioniTicket(Login)
            Dim CodTicket As Integer = 0
            ' Only the format is checked; the Chiave test after the read rejects missing tickets.
            If Not Integer.TryParse(stringKey, CodTicket) Then Throw WSDescException.NoLog(HttpStatusCode.BadRequest, Resources.SupportPortal.ticketNonValido)

            ' Read inside the transaction.
            Dim tk = FT.RecuperaTicket(DBData, transaction, CodTicket)
            ' A missing ticket gives 404.
            If tk.Chiave <= 0 Then Throw WSDescException.GenericError(404, "er_RecuperaTicket_{0}", CodTicket)

            ' Controlla l'argomento e la tipologia specifici relativi al ticket
            Dim connectedEntity = RecuperaConfigurazione(DBSysLogin, DBRemote)
            ' Access is checked against the requested company, using the connection outside the
            ' transaction.
            Dim HaveAccess = (From en In connectedEntity.ConnectedEntities Where en.Code = tk.CodiceElemento AndAlso en.Company = Company).Count >= 1
            ' 401 with no log entry.
            If Not HaveAccess Then Throw WSDescException.NoLog(HttpStatusCode.Unauthorized, Resources.SupportPortal.nonAutorizzatoATicket)


            ' Inserisce il commento
            Dim CodeAttivita As Integer = FT.InserisciAttivitaTicket(DBData, transaction, CodTicket, Login.Utente, Now, content, TipoAttivita.CommentoUtente,
                                                                                tk.UtenteAssegnato, tk.UtenteAssegnato, tk.GruppoAssegnato, tk.StatoTicket, tk.StatoTicket, tk.Avanzamento, FunzioniTicket.Esito.Nessuno, lang, FunzioniTicket.TipoRiferimentoAttivita.Nessuno, 0, 0, 0, tk.Priorita, tk.Priorita)
            ' The comment is stored as an activity that keeps the ticket's assignee, group, state,
            ' progress and priority unchanged.
            If CodeAttivita <= 0 Then Throw WSDescException.GenericError("er_InserisciCommento_{0}", CodTicket)

            'prende l'id comment
            Dim att As FunzioniTicket.AttivitaTicket = FT.RecuperaAttivitaTicket(DBData, transaction, CodeAttivita)
            ' The activity is read back so the response shows what was stored.
            If att.Chiave <= 0 Then Throw WSDescException.GenericError("er_RecuperaCommento_{0}", CodTicket)


            Dim NomeUte = ""
            ' System-type accounts are shown with the translated system label.
            If UsaUtenteSystem(att.Utente) Then
                NomeUte = lang.Translate("system")      '"System"
            Else
                ' Other users are shown by first and last name from the system database.
                NomeUte = Utility.GetCodeValue(DBSysLogin, "an_utenti", att.Utente, "CODICE", "CONCAT(NOME,' ',COGNOME) ")
            End If

            ' Content is the stored note; IsUserComment is left at its default.
            Dim result As New SupportPortal.SupportActivity() With {
             .Key = att.Chiave,
             .CreatedBy = New GenericCodeValue(Of String)(att.Utente, NomeUte),
             .CreatedAt = att.Data,
             .Content = att.Nota
             }

            ' Committed only after the comment has been read back.
            transaction.Commit()

            ' Connections closed on success.
            DBData.Close()
            DBRemote.Close()
            DBSysLogin.Close()

            ' 200 only on success.
            ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK
            ' Returns the comment with an empty error text.
            Return New GetResult(Of SupportPortal.SupportActivity)(result, "")

        Catch ex As Exception
            ' Logged before the rollback.
            Log(ex)
            ' The transaction is only set once it has begun.
            If transaction IsNot Nothing Then transaction.Rollback()
            ' The status comes from the exception.
            ctx.OutgoingResponse.StatusCode = ex.StatusCode
            ' The payload is Nothing on failure.
            Return New GetResult(Of SupportPortal.SupportActivity)(Nothing, ex.Description)
        Finally
            ' Closes any connection left open.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            ' Same cleanup for the second data connection.
            If DBRemote.State <> ConnectionState.Closed Then DBRemote.Close()
            ' Same cleanup for the system connection.
            If DBSysLogin.State <> ConnectionState.Closed Then DBSysLogin.Close()
        End Try
    End Function


    ''' <summary>
    ''' Adds the file_ parts of a multipart body as attachments to an existing ticket, writing data
    ''' and archive rows in two transactions.
    ''' </summary>
    Public Function AddAttachment(Company As String, stringKey As String, data As IO.Stream) As GetResult(Of Boolean) Implements SupportPortal.ISupportAPI.AddAttachment
        Dim DBData As New OdbcConnection()
        ' Data transaction; rolled back in the Catch if set.
        Dim Transazione As OdbcTransaction = Nothing
        Dim DBSysLogin As New OdbcConnection()
        Dim DBArchivio As New OdbcConnection()
        ' Archive transaction; cleared after its commit.
        Dim docTransaction As OdbcTransaction = Nothing

        Try


            ' Rejects the request before any database work.
            FunzioniWS.InterceptRequest(ctx)

            ' Apre il collegamento
            DBSysLogin.ConnectionString = Login.DBString
            ' Needed for session validation.
            DBSysLogin.Open()
            DBData.ConnectionString = Login.DBAziendaString
            ' Opened before validation with the constructor's login.
            DBData.Open()


            ' *** Ottiene l'accesso mobile (Contiene l'id della sessione e il device)
            Dim MobAcc As MobileAccess = FunzioniWS.ValidaRequest(DBSysLogin, ctx, Login)
            ' rimpostazione della lingua  intercetto che la uso per returnare -->DDTLang==lang
            If Login.Lingua.IsNotEmpty Then Resources.SupportPortal.Culture = New Globalization.CultureInfo(Login.Lingua)
            ' Helper rebuilt for the validated caller.
            Utility = New TelnoVan.TelnoVan(Login)

            ' Same 20-character session ID rule as CreateTicket.
            Login.SessionID = Utility.ValidateString(MobAcc.Device, MatchType.Device).PadRight(20, " "c).Substring(0, 20).Trim()

            ' Temporary folder for the uploaded files.
            Dim FilesCachePath = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Temporary, "GENERIC", "", "", 0, "")

            ' Same multipart handling as CreateTicket: each file part is written to the temporary
            ' folder and mapped to its saved path.
            Dim files = ParseFiles(data, ctx.IncomingRequest.ContentType,
                                   Function(Fn As String, s As IO.Stream) As String
                                       ' Saved under its own name inside the temporary folder.
                                       Using fileStream As IO.FileStream = IO.File.Create(IO.Path.Combine(FilesCachePath, Fn))
                                           ' Copies the whole part to disk.
                                           s.CopyTo(fileStream)
                                           fileStream.Flush()
                                           fileStream.Close()
                                           ' The saved path becomes the value for the part.
                                           Return fileStream.Name
                                       End Using
                                   End Function)


            Dim impostazioni As Dictionary(Of String, String) = Utility.GetFunctions(DBSysLogin, "GestioneTicket", "", True)
            ' Supplies the fallback public attachment document type.
            Dim parametri As Dictionary(Of String, String) = Utility.GetParameters(DBSysLogin, "GestioneTicket", "", True)
            ' Supplies the translated attachment label.
            Dim lang As Dictionary(Of String, String) = Utility.GetDictionary(Login.Lingua, Login.RootPath & "\PWNET\Applications\GestioneTicket\Dictionary", "application")

            ' Built before any company switch.
            Dim FPW As New PWKernel.FunzioniPegasoWeb(Login)

            ' *** Ottiene tramite chiave il ticket
            If Company <> Login.Azienda Then
                ' For another company Login is switched and the data connection reopened.
                Dim loginTmp = Utility.CaricaLoginWebConfigDaAzienda(ConfigurationManager.AppSettings, Company)
                If loginTmp Is Nothing Then Throw WSDescException.GenericError("er_CaricaLoginWebConfigDaAzienda_{0}", Company)
                loginTmp.Gruppo = Login.Gruppo
                ' The caller's identity and language carry over.
                loginTmp.Utente = Login.Utente
                loginTmp.Lingua = Login.Lingua
                loginTmp.validLicense = True
                ' From here on Login points at the requested company.
                Login = loginTmp
                ' Helper rebuilt for the switched login.
                Utility = New TelnoVan.TelnoVan(Login)
                ' Reopened against the requested company.
                DBData.Close()
                DBData.ConnectionString = Login.DBAziendaString
                DBData.Open()
            End If

            ' Built after the switch.
            Dim FT As New PWKernel.FunzioniTicket(Login)
            ' Used for the document type check.
            Dim FDoc As New PWKernel.FunzioniDocumentale(Login)

            Dim CodTicket As Integer = 0
            ' Only the format is checked; the Chiave test after the read rejects missing tickets.
            If Not Integer.TryParse(stringKey, CodTicket) Then Throw WSDescException.NoLog(HttpStatusCode.BadRequest, "Invalid ticket key")

            ' Read without a transaction, before one is begun.
            Dim tk As PWKernel.FunzioniTicket.Ticket = FT.RecuperaTicket(DBData, Nothing, CodTicket)
            ' A missing ticket gives 404.
            If tk.Chiave <= 0 Then Throw WSDescException.GenericError(404, "er_RecuperaTicket_{0}", CodTicket)

            ' Controlla che abbia l'accesso al ticket
            Dim connectedEntity = RecuperaConfigurazione(DBSysLogin, DBData)
            ' Same access rule as the other single-ticket operations.
            Dim HaveAccess = (From en In connectedEntity.ConnectedEntities Where en.Code = tk.CodiceElemento AndAlso en.Company = Company).Count >= 1
            If Not HaveAccess Then Throw WSDescException.NoLog(HttpStatusCode.Unauthorized, Resources.SupportPortal.nonAutorizzatoATicket)


            ' Both transactions are begun only after access has been granted.
            Transazione = DBData.BeginTransaction

            DBArchivio.ConnectionString = Login.DBArchivioString
            ' Archive opened with the switched login's archive connection string.
            DBArchivio.Open()
            ' Separate transaction on the archive.
            docTransaction = DBArchivio.BeginTransaction

            ' Recupera il tipo documento per l'allegato
            Dim tipologia = FT.RecuperaTipologia(DBData, Transazione, tk.Tipo)
            ' The ticket's own type supplies the default attachment document type.
            If tipologia.Codice.IsEmpty Then Throw WSDescException.GenericError("RecuperaTipologia_" & tk.Tipo)

            ' Chosen the same way as in CreateTicket: the type's default if its group is public,
            ' otherwise the TIPODOCALLEGATOPUBBLICO parameter.
            Dim tipoDocAllegatoVisibile As String = ""
            ' Recupera il tipo documento per l'allegato
            If tipologia.TipoDocAllegatoDefault.IsNotEmpty Then
                ' Only a default whose group is published on the public portal is accepted.
                Dim gruppoTipoDoc = FDoc.RecuperaTipoGruppoDoc(DBData, Transazione, tipologia.TipoDocAllegatoDefault, True)
                ' Controlla se il gruppoDocumento collegato all'allegato è un gruppo pubblico per visualizzarlo
                If gruppoTipoDoc.Codice.IsNotEmpty AndAlso gruppoTipoDoc.Pubblicazione = FunzioniDocumentale.Pubblicazione.PortalePubblico Then tipoDocAllegatoVisibile = tipologia.TipoDocAllegatoDefault
            End If

            ' Se non ha impostato un forder pubblico cerca quella generica per il prtale
            If tipoDocAllegatoVisibile.IsEmpty AndAlso parametri.GetString("TIPODOCALLEGATOPUBBLICO").IsNotEmpty Then
                ' Fallback to the parameter value.
                tipoDocAllegatoVisibile = parametri.GetString("TIPODOCALLEGATOPUBBLICO")
            End If
            ' With neither source available the upload is refused.
            If tipoDocAllegatoVisibile.IsEmpty Then Throw WSDescException.GenericError("Tipo documento non valido, tipodocDefault tipologia non impostato e parametro TIPODOCALLEGATOPUBBLICO non valido")

            ' Only attachments already published on the public portal are counted.
            Dim listaAllegati = FT.RecuperaAllegatiTicket(DBData, Transazione, tk.Chiave, Nothing, FunzioniDocumentale.Pubblicazione.PortalePubblico)
            ' A Nothing list aborts the upload.
            If listaAllegati Is Nothing Then Throw WSDescException.GenericError("er_RecuperaAllegatiTicket_{0}", tk.Chiave)
            ' Numbering continues after the existing public attachments; with two already present
            ' the first new one gets number 3.
            Dim counterAllegati = listaAllegati.Count + 1

            ' Only parts whose names start with file_ are stored.
            For Each codfile In files.AllKeys
                If Not codfile.StartsWith("file_") Then Continue For

                ' Uses the translated label when the dictionary has it, otherwise the literal
                ' Allegato.
                Dim filedesc As String = If(lang.ContainsKey("allegato"), lang("allegato"), "Allegato") & " " & counterAllegati
                ' The saved temporary path for this part.
                Dim filePath As String = files(codfile)
                ' Stores the document in the archive and links it to the ticket, with both
                ' transactions passed in.
                Dim chiaveAllegato As Integer = FT.InserisciAllegatoTicket(DBData, Transazione, DBArchivio, docTransaction, tk.Chiave, filedesc, filedesc, DateTime.Today.ToIntStr, tipoDocAllegatoVisibile, filePath, Utility.CryptData(filePath))
                ' Any failed insert aborts the whole upload.
                If chiaveAllegato <= 0 Then Throw WSDescException.GenericError("er_InserisciAllegatoTicket{0}", tk.Chiave)
                ' Counter moves on for the next attachment.
                counterAllegati += 1
            Next

            ' The archive is committed first and its variable cleared, so the Catch only rolls
            ' back the data transaction after this point.
            docTransaction.Commit()
            docTransaction = Nothing
            ' Data commit, after the archive commit.
            Transazione.Commit()


            ' Connections closed on success.
            DBData.Close()
            DBSysLogin.Close()
            DBArchivio.Close()

            ' 200 only on success.
            ctx.OutgoingResponse.StatusCode = HttpStatusCode.OK
            ' True signals that all attachments were stored.
            Return New GetResult(Of Boolean)(True, "")

        Catch ex As Exception
            ' Logged before the rollbacks.
            Log(ex)
            ' The data transaction is rolled back if it was started.
            If Transazione IsNot Nothing Then Transazione.Rollback()
            ' Archive rollback only if its commit has not happened.
            If docTransaction IsNot Nothing Then docTransaction.Rollback()
            ' The status comes from the exception.
            ctx.OutgoingResponse.StatusCode = ex.StatusCode
            ' False plus the error text on failure.
            Return New GetResult(Of Boolean)(False, ex.Description)
        Finally
            ' Closes any connection left open.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            ' Same cleanup for the archive connection.
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
            ' Same cleanup for the system connection.
            If DBSysLogin.State <> ConnectionState.Closed Then DBSysLogin.Close()

        End Try
    End Function

    ''' <summary>
    ''' Closes a ticket into the state named in the body. An already closed ticket is reported as a
    ''' soft failure without any access check.
    ''' </summary>
    Public Function CloseTicket(Company As String, StringKey As String, Data As SupportPortal.CloseTicketData) As GetResult(Of Boolean) Implements SupportPortal.ISupportAPI.CloseTicket
        Dim DBData As New OdbcConnection()
        Dim DBSys As New OdbcConnection()
        Dim transaction As OdbcTransaction = Nothing
        Try
            FunzioniWS.InterceptRequest(ctx)

            ' Recupera il dato Ticket dal body
            If Data Is Nothing Then Throw WSDescException.NoLog(HttpStatusCode.BadRequest, Resources.SupportPortal.datiNonValidi)
            ' Key must be a positive integer.
            Dim CodTicket As Integer = 0
            ' Validated before any connection opens.
            If Not Integer.TryParse(StringKey, CodTicket) OrElse CodTicket <= 0 Then Throw WSDescException.NoLog(HttpStatusCode.BadRequest, Resources.SupportPortal.ticketNonValido)

            ' Apre il collegamento
            DBSys.ConnectionString = Login.DBString
            ' Needed for session validation.
            DBSys.Open()


            ' *** Ottiene l'accesso mobile (Contiene l'id della sessione e il device)
            Dim MobAcc As MobileAccess = FunzioniWS.ValidaRequest(DBSys, ctx, Login)

            ' rimpostazione della lingua
            If Login.Lingua.IsNotEmpty Then Resources.SupportPortal.Culture = New Globalization.CultureInfo(Login.Lingua)
            ' Helper rebuilt for the validated caller.
            Utility = New TelnoVan.TelnoVan(Login)


            ' connessione verso l'azienda dati
            DBData.ConnectionString = Login.DBAziendaString
            ' Caller's company data connection, reopened below for another company.
            DBData.Open()

            ' Recupera l'azienda e crea troviamo setto i valori giusti
            If Company <> Login.Azienda Then
                ' For another company Login is switched and the data connection reopened.
                Dim loginTmp = Utility.CaricaLoginWebConfigDaAzienda(ConfigurationManager.AppSettings, Company)
                If loginTmp Is Nothing Then Throw WSDescException.GenericError("er_CaricaLoginWebConfigDaAzienda_{0}", Company)
                loginTmp.Gruppo = Login.Gruppo
                ' The caller's identity and language carry over.
                loginTmp.Utente = Login.Utente
                loginTmp.Lingua = Login.Lingua
                loginTmp.validLicense = True
                ' From here on Login points at the requested company.
                Login = loginTmp
                ' Helper rebuilt for the switched login.
                Utility = New TelnoVan.TelnoVan(Login)
                ' Reopened against the requested company.
                DBData.Close()
                DBData.ConnectionString = Login.DBAziendaString
                DBData.Open()
            End If

            ' Recupera ticket
            Dim FT As New PWKernel.FunzioniTicket(Login)
            ' Read outside any transaction.
            Dim tk = FT.RecuperaTicket(DBData, CodTicket)
            ' A missing ticket gives 404.
            If tk.Chiave <= 0 Then Throw WSDescException.GenericError(404, "er_RecuperaTicket_{0}", CodTicket)

            ' Ends up as ok_chiuditicket or er_ticketGiaChiuso, which decides the returned result.
            Dim sRet = ""
            ' CONTROLLA CHE NON SIA GIA' CHIUSO
            If tk.StatoTicket.StatoBase <> PWKernel.FunzioniTicket.StatoBaseTicket.Chiuso Then

                ' *** CHIUDI IL TICKET
                ' Controlla che abbia l'accesso al reclamo
                Dim connectedEntity = RecuperaConfigurazione(DBSys, DBData)
                ' Access is checked only when the ticket still needs closing.
                Dim HaveAccess = (From en In connectedEntity.ConnectedEntities Where en.Code = tk.CodiceElemento AndAlso en.Company = Company).Count >= 1
                ' 401 with no log entry.
                If Not HaveAccess Then Throw WSDescException.NoLog(HttpStatusCode.Unauthorized, Resources.SupportPortal.nonAutorizzatoATicket)


                ' Begun after the access check, just before the closing write.
                transaction = DBData.BeginTransaction()

                Dim FDoc As New PWKernel.FunzioniDocumentale(Login)


                ' Filled by the lookup below.
                Dim ProssimoStatoAssociato As FunzioniTicket.StatoPrj = Nothing
                ' The requested state must be one of the ticket states known to the ticket
                ' functions.
                If Not FT.StatiTicket.TryGetValue(Data.State, ProssimoStatoAssociato) Then Throw WSDescException.GenericError("er_RecuperaStato_{0}", Data.State)

                ' The state's own outcome is passed; for a negative outcome the state is passed
                ' again as the last argument, otherwise Nothing.
                sRet = FT.ChiudiTicket(DBData, transaction, tk.Chiave, ProssimoStatoAssociato, ProssimoStatoAssociato.Esito, Data.Message, If(ProssimoStatoAssociato.Esito <> FunzioniTicket.Esito.Negativo, Nothing, ProssimoStatoAssociato))

                ' Empty and the two codes er_presentifigliaperti and er_presentiprioritariaperti
                ' count as success; any other result aborts and rolls back.
                If sRet <> "" AndAlso sRet <> "er_presentifigliaperti" AndAlso sRet <> "er_presentiprioritariaperti" Then Throw WSDescException.GenericError("er_ChiudiTicketTicket_{0}", tk.Chiave)

                ' Overwritten so the accepted codes are not passed on to the client.
                sRet = "ok_chiuditicket"
                ' Committed only after an accepted result.
                transaction.Commit()
            Else
                ' An already closed ticket is not changed again.
                sRet = "er_ticketGiaChiuso"
            End If

            ' Connections closed on both branches.
            DBSys.Close()
            DBData.Close()

            ' An already closed ticket returns False with a message, and no error HTTP status is
            ' set.
            If sRet = "er_ticketGiaChiuso" Then
                Return New GetResult(Of Boolean)(False, Resources.SupportPortal.ticketGiaChiuso)
            Else
                ' Success returns True with an empty error text.
                Return New GetResult(Of Boolean)(True, "")
            End If

        Catch ex As Exception
            ' Logged before the rollback.
            Log(ex)
            ' Rolled back only if the transaction was started.
            If transaction IsNot Nothing Then transaction.Rollback()
            ' The status comes from the exception.
            ctx.OutgoingResponse.StatusCode = ex.StatusCode
            ' False plus the error text on failure.
            Return New GetResult(Of Boolean)(False, ex.Description)
        Finally
            ' Closes any connection left open.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            ' Same cleanup for the system connection.
            If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
        End Try
    End Function


    ''' <summary>
    ''' Reopens a closed ticket by moving it to the reopened state of its argument and type. A
    ''' ticket that is not closed is reported as a soft failure without an access check.
    ''' </summary>
    Public Function ReopenTicket(Company As String, StringKey As String) As GetResult(Of Boolean) Implements SupportPortal.ISupportAPI.ReopenTicket
        Dim DBData As New OdbcConnection()
        Dim DBSys As New OdbcConnection()
        Dim transaction As OdbcTransaction = Nothing
        Try

            FunzioniWS.InterceptRequest(ctx)

            Dim CodTicket As Integer = 0
            ' Key must be a positive integer; checked before any connection opens.
            If Not Integer.TryParse(StringKey, CodTicket) OrElse CodTicket <= 0 Then Throw WSDescException.NoLog(HttpStatusCode.BadRequest, Resources.SupportPortal.ticketNonValido)

            ' Apre il collegamento
            DBSys.ConnectionString = Login.DBString
            ' Needed for session validation.
            DBSys.Open()

            ' *** Ottiene l'accesso mobile (Contiene l'id della sessione e il device)
            Dim MobAcc As MobileAccess = FunzioniWS.ValidaRequest(DBSys, ctx, Login)

            ' rimpostazione della lingua ticket
            If Login.Lingua.IsNotEmpty Then Resources.SupportPortal.Culture = New Globalization.CultureInfo(Login.Lingua)
            ' Helper rebuilt for the validated caller.
            Utility = New TelnoVan.TelnoVan(Login)


            ' connessione verso l'azienda dati
            DBData.ConnectionString = Login.DBAziendaString
            ' Caller's company data connection, reopened below for another company.
            DBData.Open()

            ' Recupera l'azienda e crea troviamo setto i valori giusti
            If Company <> Login.Azienda Then
                ' For another company Login is switched and the data connection reopened.
                Dim loginTmp = Utility.CaricaLoginWebConfigDaAzienda(ConfigurationManager.AppSettings, Company)
                If loginTmp Is Nothing Then Throw WSDescException.GenericError("er_CaricaLoginWebConfigDaAzienda_{0}", Company)
                loginTmp.Gruppo = Login.Gruppo
                ' The caller's identity and language carry over.
                loginTmp.Utente = Login.Utente
                loginTmp.Lingua = Login.Lingua
                loginTmp.validLicense = True
                ' From here on Login points at the requested company.
                Login = loginTmp
                ' Helper rebuilt for the switched login.
                Utility = New TelnoVan.TelnoVan(Login)
                ' Reopened against the requested company.
                DBData.Close()
                DBData.ConnectionString = Login.DBAziendaString
                DBData.Open()
            End If


            ' Built after the switch.
            Dim FT As New PWKernel.FunzioniTicket(Login)

            ' *** Ottiene tramite chiave il ticket
            Dim rec As PWKernel.FunzioniTicket.Ticket = FT.RecuperaTicket(DBData, CodTicket)
            ' A missing ticket gives 404.
            If rec.Chiave <= 0 Then Throw WSDescException.GenericError(404, "er_RecuperaReclamo_{0}", CodTicket)

            ' Set only when the ticket is not closed.
            Dim sRet = ""
            ' CONTROLLA CHE NON SIA GIA' RIAPERTO
            If rec.StatoTicket.StatoBase = PWKernel.FunzioniTicket.StatoBaseTicket.Chiuso Then


                ' Access is checked only for a closed ticket, which is the only case that leads to
                ' a change.
                Dim connectedEntity = RecuperaConfigurazione(DBSys, DBData)
                Dim HaveAccess = (From en In connectedEntity.ConnectedEntities Where en.Code = rec.CodiceElemento AndAlso en.Company = Company).Count >= 1
                ' 401 with no log entry.
                If Not HaveAccess Then Throw WSDescException.NoLog(HttpStatusCode.Unauthorized, Resources.SupportPortal.nonAutorizzatoATicket)


                ' The state change runs in its own transaction.
                transaction = DBData.BeginTransaction()

                Dim FDoc As New PWKernel.FunzioniDocumentale(Login)

                ' Riapre il reclamo
                If FT.CambiaStatoTicket(DBData, transaction, rec.Chiave, FT.StatiDefTicket(rec.Argomento, rec.Tipo).Riaperto, rec.Avanzamento, rec.TipoAvanzamento) < 0 Then Throw WSDescException.GenericError("er_RiapriTicket_{0}", rec.Chiave)

                ' Committed after the state change succeeds; a negative result from
                ' CambiaStatoTicket throws first and the Catch rolls back.
                transaction.Commit()
            Else
                ' Any ticket that is not closed counts as already reopened.
                sRet = "er_ticketGiaRiaperto"
            End If

            DBSys.Close()
            DBData.Close()

            ' Not closed returns False with a message; the HTTP status is not set to an error.
            If sRet = "er_ticketGiaRiaperto" Then
                Return New GetResult(Of Boolean)(False, Resources.SupportPortal.ticketGiaRiaperto)
            Else
                Return New GetResult(Of Boolean)(True, "")
            End If

        Catch ex As Exception
            Log(ex)
            If transaction IsNot Nothing Then transaction.Rollback()
            ctx.OutgoingResponse.StatusCode = ex.StatusCode
            Return New GetResult(Of Boolean)(False, ex.Description)
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
        End Try
    End Function

#End Region

End Class
