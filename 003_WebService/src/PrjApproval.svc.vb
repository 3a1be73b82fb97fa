' Exposes a per-call WCF service that lets a client read a ticket as a project, list the dashboard
' modules and permissions a company can grant, and record an approval outcome. Each public
' operation first checks the Authorization header. It then rebuilds Login and Utility for the
' requested company from the application settings. The fields therefore hold per-request state,
' and with InstanceContextMode.PerCall each request gets a fresh instance. GetProject decrypts a
' key to find the company, user and ticket, decides whether the user may see the ticket, and hands
' the result to RiempiStrutturaProjectDaTicket. ApproveProject changes the approval state inside
' three transactions committed together, and UtenteInLista provides the whole-word user matching
' the permission checks rely on.
Imports Newtonsoft.Json
Imports PWKernel.FunzioniTicket
Imports TelnoVan.Extensions
Imports TelnoVanWS

''' <summary>
''' Implement the webservice for project approval 
''' </summary>
''' <remarks></remarks>
<System.ServiceModel.ServiceBehavior(AddressFilterMode:=System.ServiceModel.AddressFilterMode.Any, InstanceContextMode:=System.ServiceModel.InstanceContextMode.PerCall)>
Public Class PrjApproval
    Implements TelnoVanWS.PrjApproval.IPrjApproval

    ''' <summary>
    ''' Helper rebuilt around Login whenever Login changes; it supplies parameters, dictionaries,
    ''' logging and decryption to the methods below.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Login data for the company in use; each public method replaces it before opening any
    ''' connection, and its DBAziendaString and DBString feed the ODBC connections.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Built only in GetProject, where it walks the subordinate tree of the current user.
    ''' </summary>
    Private FunzioniPegasoWeb As PWKernel.FunzioniPegasoWeb
    ''' <summary>
    ''' Ticket access layer built with the USADITTA flag; RiempiStrutturaProjectDaTicket uses
    ''' whichever instance the calling method created.
    ''' </summary>
    Private FunzioniTicket As PWKernel.FunzioniTicket
    ''' <summary>
    ''' Language code for the ticket dictionary in ApproveProject: the login language unless
    ''' FORZALINGUAGESTIONE is non-blank.
    ''' </summary>
    Private CodLinguaGestione As String
    ''' <summary>
    ''' GestioneTicket parameters; USADITTA is read from them, and in ApproveProject they are also
    ''' passed to the report object that prints guest labels.
    ''' </summary>
    Private ListaParametri As Dictionary(Of String, String)
    ''' <summary>
    ''' GestioneTicket functions; in GetProject a Nothing value skips every permission check and
    ''' leaves the project marked not allowed.
    ''' </summary>
    Private ListaFunzioni As Dictionary(Of String, String)
    ''' <summary>
    ''' GestioneCespiti parameters, read only for their own USADITTA flag, which is passed to the
    ''' approval state change.
    ''' </summary>
    Private ListaParametriCespiti As Dictionary(Of String, String)
    ''' <summary>
    ''' Ticket dictionary handed to CambiaStatoApprovazioneTicket.
    ''' </summary>
    Private Language As Dictionary(Of String, String)

    ''' <summary>
    ''' Loads a default login so Utility exists for logging even before a request names a company.
    ''' </summary>
    Public Sub New()
        InizializzaValori()
    End Sub

    ''' <summary>
    ''' Utility is first built around an empty login only so that CaricaLoginWebConfig can be
    ''' called, then rebuilt around the loaded login; the same two-step pattern repeats wherever a
    ''' company login is loaded.
    ''' </summary>
    Private Sub InizializzaValori()

        Try
            Login = New TelnoVan.TelnoVan.StrutturaLogin
            Utility = New TelnoVan.TelnoVan(Login)
            Login = Utility.CaricaLoginWebConfig(System.Configuration.ConfigurationManager.AppSettings)
            Utility = New TelnoVan.TelnoVan(Login)
        Catch ex As Exception
            ' Errors are logged through Utility rather than rethrown.
            Utility.LogRecord(ex, "WebService")
        End Try

    End Sub

    'NUOVA FUNZIONALITA' KEY-PASSWORD


    Private AES_pwd As String = "<AES_PASSWORD>"

    ''' <summary>
    ''' ritorna il progetto indicato dalla chiave
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetProject(ByVal r As String) As TelnoVanWS.PrjApproval.Project Implements TelnoVanWS.PrjApproval.IPrjApproval.GetProject

        ' DBAziendaData reaches the company database holding the ticket, topic and type tables,
        ' and DBData is the database passed to the subordinate tree lookup; the Finally block
        ' closes whichever is still open.
        Dim DBAziendaData As New Odbc.OdbcConnection
        Dim DBData As New Odbc.OdbcConnection
        Dim DBFunzioni As Boolean
        Dim ObjTicket As PWKernel.FunzioniTicket.Ticket
        ' Stays DateTime.MinValue when the ticket is pending or has no approval activity, which
        ' RiempiStrutturaProjectDaTicket turns into an empty LastApproval.
        Dim DataLastAppr As DateTime

        Try

            ' The Authorization header is checked against the login-password scheme; a failure
            ' becomes an exception, which the Catch below turns into a Nothing result.
            Dim Authorization As String = TelnoVanWS.TelnoVanWS.GetDataFromHeaders(System.ServiceModel.Web.WebOperationContext.Current, "Authorization")
            If Not TelnoVanWS.TelnoVanWS.CheckAuthentication(TelnoVanWS.TelnoVanWS.AuthSchema.LoginPassword, Authorization) Then
                Throw New Exception("er_CheckAuthentication")
            End If

            ' 1) deserializzazione e decryption della key
            Dim Azienda As String = ""
            Dim User As String = ""
            ' Chiave stays 0 if the decrypted key carries no k= part.
            Dim Chiave As Integer = 0

            'Se la chiave viene passata in positivo dall'app viene compiazzata con un +
            r = r.Replace(" ", "+")

            ' A blank key is not decrypted, so it reaches the check below still blank and is
            ' rejected.
            If (r Is Nothing OrElse r.Trim = "") Then
            Else
                ' Decrypts with the AES_pwd field; an empty result is rejected just below.
                r = Utility.AES_Decrypt(r.Trim, AES_pwd)
            End If

            If r.Trim = "" Then Throw New Exception("er_AES_Decrypt_" & r)

            ' retrieve parameter from key
            For Each s As String In r.Split("&")
                ' The decrypted text is a set of &-separated pairs; for example k=42&c=01&u=USR1
                ' gives Chiave 42, Azienda "01" and User "USR1". Each test finds its marker
                ' anywhere in the part and strips every occurrence, a later pair overrides an
                ' earlier one, and the k= text is converted to Integer implicitly, so non-numeric
                ' text throws and ends in the Catch.
                If Not s.IndexOf("k=") = -1 Then
                    Chiave = s.Replace("k=", "")
                End If
                If Not s.IndexOf("c=") = -1 Then
                    Azienda = s.Replace("c=", "")
                End If
                If Not s.IndexOf("u=") = -1 Then
                    User = s.Replace("u=", "")
                End If
            Next

            ' VERIFICA PARAMETRI KEY
            If (Azienda Is Nothing OrElse Azienda.Trim = "") Then Throw New Exception("er_CompanyNotProvided")

            ' valorizzo la login per l'azienda della chiave
            Login = New TelnoVan.TelnoVan.StrutturaLogin
            Utility = New TelnoVan.TelnoVan(Login)
            ' Loads the login for the company named in the key; the license is forced valid and
            ' the user comes from the key, blank when absent, so every later permission check
            ' compares against that user.
            Login = Utility.CaricaLoginWebConfigDaAzienda(System.Configuration.ConfigurationManager.AppSettings, Azienda)
            Login.validLicense = True
            If Not String.IsNullOrEmpty(User?.Trim) Then
                Login.Utente = User?.Trim
            Else
                Login.Utente = ""
            End If

            ' Rebuilt so Utility works with the login just loaded.
            Utility = New TelnoVan.TelnoVan(Login)

            ' USADITTA defaults to True; a non-blank value must be readable by Boolean.Parse (True
            ' or False, any case) or the request fails.
            ListaParametri = Utility.GetParameters("GestioneTicket")
            DBFunzioni = True
            If ListaParametri.ContainsKey("USADITTA") Then
                If ListaParametri("USADITTA") <> "" Then DBFunzioni = Boolean.Parse(ListaParametri("USADITTA"))
            End If

            FunzioniTicket = New PWKernel.FunzioniTicket(Login, DBFunzioni)
            FunzioniPegasoWeb = New PWKernel.FunzioniPegasoWeb(Login)
            ListaFunzioni = Utility.GetFunctions("GestioneTicket")

            '100) apertura connessioni
            DBAziendaData.ConnectionString = Login.DBAziendaString
            ' Connections are opened only after the login is known, since their connection strings
            ' come from it.
            DBAziendaData.Open()

            DBData.ConnectionString = Login.DBString
            DBData.Open()

            '200) lettura record
            ObjTicket = FunzioniTicket.RecuperaTicket(DBAziendaData, Chiave)

            ' A non-positive key on the returned ticket is treated as not found.
            If ObjTicket.Chiave <= 0 Then Throw New Exception("er_RecuperaTicket_" & Chiave)

            ' recupero la data dell'ultima approvazione 
            DataLastAppr = DateTime.MinValue
            ' Only a ticket already decided, that is not Pending, has an approval date to look up.
            If Not ObjTicket.Approvato = TelnoVanWS.PrjApproval.ApprovedState.Pending Then
                Dim Lista As ArrayList = FunzioniTicket.RecuperaListaAttivitaTicket(DBAziendaData, ObjTicket.Chiave)
                If Lista Is Nothing Then Throw New Exception("er_RecuperaListaAttivitaTicket_" & ObjTicket.Chiave)
                ' The first approval activity met is taken as the latest; with no such activity
                ' DataLastAppr keeps MinValue.
                For Each AttTicket As PWKernel.FunzioniTicket.AttivitaTicket In Lista
                    If AttTicket.Tipo = PWKernel.FunzioniTicket.TipoAttivita.AtApprovazione Then
                        ' gestito ordinamento desc
                        DataLastAppr = AttTicket.Data
                        Exit For
                    End If
                Next
            End If

            ' 210) lettura tipologia della'ticket
            Dim Tipo As PWKernel.FunzioniTicket.Tipologia = FunzioniTicket.RecuperaTipologia(DBAziendaData, ObjTicket.Tipo)
            ' 220) verifica che il tipo sia valido
            If (Tipo.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaTipologia_" & ObjTicket.Tipo)

            ' se l'ho recuperata, è perchè ho i permessi ( in GetProject ) 
            ' ora verifichiamo i permessi per la lettura effettiva del progetto: altrimenti -> isUserAllowed = 0 ( e lista attivita))
            ' potrebbe capitare se la ticket è passata su un gruppo dove non sono abilitato
            Dim IsAbilitato As Boolean = False
            ' Grants are tried in order, each only while IsAbilitato is still False: assigned or
            ' involved user, an involved subordinate, assigned group, topic visibility, type
            ' visibility, topic exclusive list, type exclusive list. Once access is granted, the
            ' exclusive lists and the open-state rule can take it back.
            If Not ListaFunzioni Is Nothing Then

                '200) verifica che l'utente sia assegnatario, coinvolto o responsabile di coinvolto
                ' rimosso dalla fase di gestione decidere quale filtro applicare
                ' - isUserAllowed = 0
                ' - state = studioAnalitico
                If (ObjTicket.UtenteAssegnato & "").Trim = Login.Utente OrElse UtenteInLista(ObjTicket.UtentiCoinvolti, Login.Utente) Then IsAbilitato = True

                ' recupera lista sottoposti
                If (Not IsAbilitato) Then
                    ' Full subordinate tree of the current user; the ticket is visible if any
                    ' subordinate appears in UtentiCoinvolti.
                    Dim elencoUtenti As ArrayList = FunzioniPegasoWeb.RecuperaAlberoCompletoSottopostiDaResponsabile(DBData, Login.Utente)
                    For Each utente As String In elencoUtenti
                        If UtenteInLista(ObjTicket.UtentiCoinvolti, utente) Then
                            IsAbilitato = True
                            Exit For
                        End If
                    Next
                End If

                ' 210) verifica che il gruppo sia coinvolto
                If Not IsAbilitato Then
                    ' A group match needs a non-blank assigned group equal to the trimmed login
                    ' group, so an empty group on both sides does not count.
                    If (ObjTicket.GruppoAssegnato IsNot Nothing AndAlso ObjTicket.GruppoAssegnato.Trim <> "" AndAlso ObjTicket.GruppoAssegnato = (Login.Gruppo & "").Trim) Then IsAbilitato = True
                End If

                '3°) Controllo visibilità per ARGOMENTO e TIPOLOGIA
                ' 7) presenza nella visibilita ricercando il codice dell'utente nel campo di visibilita
                ' è inserito come pezza ad una analisi fretta, la verifica del nome su visibilita in vb è abbastanza dubbia vedi FunzioneTicket.RecuperaTicket
                If Not IsAbilitato Then
                    Dim Sql As String
                    ' The LIKE filter only narrows the rows: %USR1% also returns a list holding
                    ' USR10, so UtenteInLista repeats the test as a whole-word match, and only a
                    ' row whose CODICE equals the ticket topic grants access.
                    Sql = "SELECT CODICE, UTENZEVISUALIZZAALL FROM an_ticket_argo WHERE UTENZEVISUALIZZAALL LIKE ?"
                    Dim cmd As New Odbc.OdbcCommand(Sql, DBAziendaData)
                    cmd.Parameters.AddWithValue("@Utente", "%" & Login.Utente & "%")
                    Dim dr As Odbc.OdbcDataReader = cmd.ExecuteReader()
                    Do While dr.Read
                        If (dr("CODICE") & "").Trim = (ObjTicket.Argomento & "").Trim AndAlso UtenteInLista(dr("UTENZEVISUALIZZAALL") & "", Login.Utente) Then
                            IsAbilitato = True
                            Exit Do
                        End If
                    Loop
                    dr.Close()
                End If

                If Not IsAbilitato Then
                    Dim Sql As String
                    ' Same test against the type table, matching CODICE to the ticket type.
                    Sql = "SELECT CODICE, UTENZEVISUALIZZAALL FROM an_ticket_tipologia WHERE UTENZEVISUALIZZAALL LIKE ?"
                    Dim cmd As New Odbc.OdbcCommand(Sql, DBAziendaData)
                    cmd.Parameters.AddWithValue("@Utente", "%" & Login.Utente & "%")
                    Dim dr As Odbc.OdbcDataReader = cmd.ExecuteReader()
                    Do While dr.Read
                        If (dr("CODICE") & "").Trim = (ObjTicket.Tipo & "").Trim AndAlso UtenteInLista(dr("UTENZEVISUALIZZAALL") & "", Login.Utente) Then
                            IsAbilitato = True
                            Exit Do
                        End If
                    Loop
                    dr.Close()
                End If

                ' 3bis) verifica liste utenti per gestione esclusiva
                'argomento
                If Not IsAbilitato Then
                    Dim Sql As String
                    ' Being named on the topic's exclusive-management list also grants access.
                    Sql = "SELECT CODICE, UTENZEGESTIONEESCLUSIVA FROM an_ticket_argo WHERE UTENZEGESTIONEESCLUSIVA LIKE ?"
                    Dim cmd As New Odbc.OdbcCommand(Sql, DBAziendaData)
                    cmd.Parameters.AddWithValue("@Utente", "%" & Login.Utente & "%")
                    Dim dr As Odbc.OdbcDataReader = cmd.ExecuteReader()
                    Do While dr.Read
                        If (dr("CODICE") & "").Trim = (ObjTicket.Argomento & "").Trim AndAlso UtenteInLista(dr("UTENZEGESTIONEESCLUSIVA") & "", Login.Utente) Then
                            IsAbilitato = True
                            Exit Do
                        End If
                    Loop
                    dr.Close()
                End If

                'Tipo
                If Not IsAbilitato Then
                    Dim Sql As String
                    ' The type's exclusive-management list grants access in the same way.
                    Sql = "SELECT CODICE, UTENZEGESTIONEESCLUSIVA FROM an_ticket_tipologia WHERE UTENZEGESTIONEESCLUSIVA LIKE ?"
                    Dim cmd As New Odbc.OdbcCommand(Sql, DBAziendaData)
                    cmd.Parameters.AddWithValue("@Utente", "%" & Login.Utente & "%")
                    Dim dr As Odbc.OdbcDataReader = cmd.ExecuteReader()
                    Do While dr.Read
                        If (dr("CODICE") & "").Trim = (ObjTicket.Tipo & "").Trim AndAlso UtenteInLista(dr("UTENZEGESTIONEESCLUSIVA") & "", Login.Utente) Then
                            IsAbilitato = True
                            Exit Do
                        End If
                    Loop
                    dr.Close()
                End If


                ' 4) Se deve essere gestito in maniera esclusiva da una lista di utenze non può essere gestito
                If IsAbilitato Then
                    Dim Sql As String
                    Dim cmd As Odbc.OdbcCommand
                    Dim dr As Odbc.OdbcDataReader


                    ' argomento
                    Sql = "SELECT CODICE, UTENZEGESTIONEESCLUSIVA FROM an_ticket_argo WHERE UTENZEGESTIONEESCLUSIVA NOT LIKE ''"
                    ' Every topic row with a non-empty exclusive list is scanned; if the ticket
                    ' topic has such a list and the user is not on it, access is withdrawn even
                    ' though it was granted above. NULL lists are skipped too, since NULL NOT LIKE
                    ' '' is not true in SQL.
                    cmd = New Odbc.OdbcCommand(Sql, DBAziendaData)
                    dr = cmd.ExecuteReader()
                    Do While dr.Read
                        If (dr("CODICE") & "").Trim = (ObjTicket.Argomento & "").Trim AndAlso Not UtenteInLista(dr("UTENZEGESTIONEESCLUSIVA") & "", Login.Utente) Then
                            IsAbilitato = False
                            Exit Do
                        End If
                    Loop
                    dr.Close()

                    ' tipo
                    If IsAbilitato Then
                        ' The type check runs only if the topic check left access in place.
                        Sql = "SELECT CODICE, UTENZEGESTIONEESCLUSIVA FROM an_ticket_tipologia WHERE UTENZEGESTIONEESCLUSIVA NOT LIKE ''"
                        cmd = New Odbc.OdbcCommand(Sql, DBAziendaData)
                        dr = cmd.ExecuteReader()
                        Do While dr.Read
                            If (dr("CODICE") & "").Trim = (ObjTicket.Tipo & "").Trim AndAlso Not UtenteInLista(dr("UTENZEGESTIONEESCLUSIVA") & "", Login.Utente) Then
                                IsAbilitato = False
                                Exit Do
                            End If
                        Loop
                        dr.Close()
                    End If

                End If

                ' 220) verifica che l'utente abbia i diritti su quell'utenza
                If IsAbilitato Then
                    ' controllo gestione esclusiva ed integrità
                    If ObjTicket.StatoTicket.StatoBase = PWKernel.FunzioniTicket.StatoBaseTicket.Aperto AndAlso ObjTicket.UtenteImmissione & "" <> Login.Utente Then
                        ' An open ticket stays hidden from everyone except the user who entered
                        ' it, whatever was granted above.
                        IsAbilitato = False
                    End If
                End If

            End If

            ' The project is built whether or not access was granted; when it was not,
            ' RiempiStrutturaProjectDaTicket blanks the details but still returns key, state and
            ' extra values.
            Dim ReturnObj As TelnoVanWS.PrjApproval.Project = RiempiStrutturaProjectDaTicket(DBAziendaData, ObjTicket, DataLastAppr, IsAbilitato, Tipo.Categoria)
            If ReturnObj.Key <= 0 Then Throw New Exception("er_RiempiStrutturaProjectDaTicket_" & ObjTicket.Chiave)

            DBAziendaData.Close()
            DBData.Close()

            Return ReturnObj

        Catch ex As Exception
            ' Every failure, authentication included, is logged and reaches the caller only as a
            ' Nothing result.
            Utility.LogRecord(ex, "WebService")
            Return Nothing

        Finally
            ' Closes whatever the Try left open, so an exception after Open does not leave a
            ' connection open.
            If Not DBAziendaData.State = ConnectionState.Closed Then
                DBAziendaData.Close()
            End If
            If Not DBData.State = ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Recupera le informazioni relative alla dashboard da approvare
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDashboarDapprovalInfo(ByVal Company As String) As TelnoVanWS.PrjApproval.DashboardApprovalInfo Implements TelnoVanWS.PrjApproval.IPrjApproval.GetDashboarDapprovalInfo

        Dim DBAziendaData As New Odbc.OdbcConnection
        Dim DBData As New Odbc.OdbcConnection
        ' Receives the parsed per-group flag inside the module loop.
        Dim Enabled As Boolean
        ' Dashboard title dictionary; when it is Nothing, each Translate call yields Nothing and
        ' the If falls back to the untranslated text.
        Dim Knv As Dictionary(Of String, String)

        Try

            Dim Authorization As String = TelnoVanWS.TelnoVanWS.GetDataFromHeaders(System.ServiceModel.Web.WebOperationContext.Current, "Authorization")
            If Not TelnoVanWS.TelnoVanWS.CheckAuthentication(TelnoVanWS.TelnoVanWS.AuthSchema.LoginPassword, Authorization) Then
                Throw New Exception("er_CheckAuthentication")
            End If

            ' 1) verifica e caricamento informazioni aziendali x utilizzo API
            If String.IsNullOrEmpty(Company?.Trim) Then Throw TelnoVanWS.WSDescException.GenericError("er_CompanyNotProvided")

            ' valorizzo la login per l'azienda della chiave
            Login = New TelnoVan.TelnoVan.StrutturaLogin
            Utility = New TelnoVan.TelnoVan(Login)
            ' Login is loaded for the Company argument; a blank RootPath afterwards means the
            ' company is unknown and is reported as HTTP 400 through NoLog.
            Login = Utility.CaricaLoginWebConfigDaAzienda(System.Configuration.ConfigurationManager.AppSettings, Company)
            Login.validLicense = True
            Utility = New TelnoVan.TelnoVan(Login)

            If Login.RootPath.IsEmpty Then Throw TelnoVanWS.WSDescException.NoLog(System.Net.HttpStatusCode.BadRequest, "No such company esists")

            ' GRUPPOACCESSOUTENTE names the access group whose module grants set each module's
            ' default; without it the request fails.
            Dim GestionePegasoWeb As Dictionary(Of String, String) = Utility.GetParameters("GestionePegasoWeb")
            Dim GruppoAccessoUtente As String = GestionePegasoWeb.GetString("GRUPPOACCESSOUTENTE")
            If (GruppoAccessoUtente.IsEmpty) Then
                Throw TelnoVanWS.WSDescException.GenericError("Parametro GRUPPOACCESSOUTENTE non impostato")
            End If

            Dim approvalInfo As New TelnoVanWS.PrjApproval.DashboardApprovalInfo

            '100) apertura connessioni
            DBAziendaData.ConnectionString = Login.DBAziendaString
            DBAziendaData.Open()

            DBData.ConnectionString = Login.DBString
            DBData.Open()

            ' caricamento dizionario
            Knv = Utility.GetDictionary(Login.Lingua, Login.RootPath & "\PWNET\Applications\Dashboard\Dictionary", "title")

            ' recupero i moduli abilitati alla ditta che hanno le dashboard
            Dim ListaModuliCliente As Dictionary(Of String, String) = Utility.GetCompanyModules(DBData, Company, "Dashboard")
            ' recupero i moduli abibiltati all'utente che hanno le dashboard
            Dim ListaModuliUtente As Dictionary(Of String, String) = Utility.GetUserModules(DBData, Company, GruppoAccessoUtente, "", "Dashboard", False)

            ' Only company modules whose value is "true" in any case are listed. Each is resolved
            ' to its application module and gets a translated description when the dictionary has
            ' the code. EnabledByDefault is True only when the access group has the module and its
            ' value parses as True; a group value "false" or a missing entry gives False.
            For Each CodiceModulo In ListaModuliCliente.Where(Function(M As KeyValuePair(Of String, String)) M.Value.ToLower.Trim = Boolean.TrueString.ToLower).Select(Function(k) k.Key)
                Dim ModuloApp = Utility.RecuperaModuloApplicazione(DBData, Nothing, "Dashboard", CodiceModulo)
                ' A module that cannot be resolved aborts the whole request rather than being
                ' skipped.
                If ModuloApp.Modulo.IsEmpty Then Throw New Exception("er_RecuperaModuloApplicazione_Dashboard_" & CodiceModulo)
                approvalInfo.Modules.Add(New TelnoVanWS.PrjApproval.DashboardApprovalModule With {
                                        .Code = CodiceModulo,
                                        .Description = If(Knv?.Translate(CodiceModulo, ModuloApp.Descrizione), ModuloApp.Descrizione),
                                        .EnabledByDefault = If(ListaModuliUtente.ContainsKey(CodiceModulo) AndAlso Boolean.TryParse(ListaModuliUtente(CodiceModulo), Enabled), Enabled, False)
                                        })
            Next

            ' recupero elenco permessi per la social
            Dim Permissions = Utility.RecuperaListaFunzioni("Dashboard")
            ' Each Dashboard function becomes a permission; its Tipologia picks the type and, for
            ' list types, fills Extra with a JSON array of {v, d} pairs.
            For Each Permission As TelnoVan.TelnoVan.StrutturaFunzione In Permissions
                Dim p As New TelnoVanWS.PrjApproval.DashboardApprovalPermission With {.Code = Permission.Codice, .Description = If(Knv?.Translate(Permission.Codice, ""), Permission.Codice)}
                Select Case Permission.Tipologia
                    Case TelnoVan.TelnoVan.TipologiaCampo.Stringa
                        p.Type = TelnoVanWS.PrjApproval.DashboardApprovalPermissionType.String
                    Case TelnoVan.TelnoVan.TipologiaCampo.Custom, TelnoVan.TelnoVan.TipologiaCampo.ElencoTabella, TelnoVan.TelnoVan.TipologiaCampo.Utenti
                        ' ElencoTabella gives a plain list and Custom or Utenti a code list, but
                        ' all three read their values from a table.
                        If Permission.Tipologia = TelnoVan.TelnoVan.TipologiaCampo.ElencoTabella Then
                            p.Type = TelnoVanWS.PrjApproval.DashboardApprovalPermissionType.List
                        Else
                            p.Type = TelnoVanWS.PrjApproval.DashboardApprovalPermissionType.CodeList
                        End If
                        ' popolo valori da db 
                        Dim ds_ConnectionString = DBSelectionExtensions.ConnectionStringFromDBSelection(Login, Permission.Database)
                        Using db As New Odbc.OdbcConnection(ds_ConnectionString)
                            db.Open()
                            Dim l As New List(Of Object)
                            ' Code and description columns default to CODICE and DESCRIZIONE; the
                            ' table and optional condition come from the permission definition.
                            ' With defaults and Valori an_x the query is SELECT CODICE AS COD,
                            ' DESCRIZIONE AS DESCR FROM an_x WHERE (1=1), and the (1=1) lets a
                            ' condition always be appended with AND.
                            Dim strSQL = "SELECT " & If(Permission.RicercaCodice.IsEmpty, "CODICE", Permission.RicercaCodice) & " AS COD, " & If(Permission.RicercaDescrizione.IsEmpty, "DESCRIZIONE", Permission.RicercaDescrizione) & " AS DESCR" &
                                " FROM " & Permission.Valori &
                                " WHERE (1=1) "
                            If Permission.Condizione.IsNotEmpty Then strSQL &= " AND " & Permission.Condizione
                            Dim rec = Utility.GetIEnumerator(db, strSQL)
                            While rec.MoveNext()
                                l.Add(New With {.v = rec.Current("COD"), .d = rec.Current("DESCR")})
                            End While
                            ' Extra holds the rows serialized by Json.NET, shaped like
                            ' [{"v":"A1","d":"First"}].
                            p.Extra = JsonConvert.SerializeObject(l)
                        End Using

                    Case TelnoVan.TelnoVan.TipologiaCampo.Enumerativo
                        ' popolo valori da numerico
                        p.Type = TelnoVanWS.PrjApproval.DashboardApprovalPermissionType.List
                        ' Valori is a comma list with empty entries dropped; for Valori "A,,B" and
                        ' code P two entries result, described by the dictionary keys P_A and P_B,
                        ' or by the raw value when there is no translation.
                        Dim l = Permission.Valori.Split(","c).WhereNotEmpty().Select(Function(V) New With {.v = V, .d = If(Knv?.Translate(Permission.Codice & "_" & V, V), V)})
                        p.Extra = JsonConvert.SerializeObject(l)

                    Case Else
                        ' Any other field type is offered as a yes/no permission.
                        p.Type = TelnoVanWS.PrjApproval.DashboardApprovalPermissionType.Boolean

                End Select
                approvalInfo.Permissions.Add(p)
            Next

            'chiusura connessioni
            DBAziendaData.Close()
            DBData.Close()

            Return approvalInfo
        Catch ex As Exception
            ' Errors are logged at the level the exception carries and rethrown as a
            ' WebFaultException with its description and HTTP status, unlike the other operations,
            ' which return a value.
            Utility.LogRecord(ex, "WebService_Approval", ex.LogLevel)
            Throw New System.ServiceModel.Web.WebFaultException(Of String)(ex.Description, ex.StatusCode)

        Finally
            If Not DBAziendaData.State = ConnectionState.Closed Then
                DBAziendaData.Close()
            End If
            If Not DBData.State = ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

    End Function


    ''' <summary>
    ''' registra attraverso il webservice l'esito dell'approvazione del progetto
    ''' </summary>
    ''' <param name="ApprovePrj"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ApproveProject(ApprovePrj As TelnoVanWS.PrjApproval.ApproveProject) As TelnoVanWS.PrjApproval.ApproveResult Implements TelnoVanWS.PrjApproval.IPrjApproval.ApproveProject

        ' DBAziendaData runs without a transaction and is used only for guest label printing.
        Dim DBAziendaData As New Odbc.OdbcConnection
        ' DBAziendaData2 carries the CambioStato transaction for the ticket read and the writes
        ' that follow.
        Dim DBAziendaData2 As New Odbc.OdbcConnection
        Dim CambioStato As Odbc.OdbcTransaction = Nothing
        ' DBAziendaPA and DBData both open Login.DBString, each with its own transaction, and are
        ' passed side by side to the state change.
        Dim DBAziendaPA As New Odbc.OdbcConnection
        Dim TransPA As Odbc.OdbcTransaction = Nothing
        Dim DBData As New Odbc.OdbcConnection
        Dim TransData As Odbc.OdbcTransaction = Nothing
        ' Starts as Annullato, which is also what is returned when the requested result is Pending
        ' and nothing changes.
        Dim Result As TelnoVan.TelnoVan.stResult = TelnoVan.TelnoVan.stResult.Annullato  'Operazione annullata
        Try

            Dim Authorization As String = TelnoVanWS.TelnoVanWS.GetDataFromHeaders(System.ServiceModel.Web.WebOperationContext.Current, "Authorization")
            If Not TelnoVanWS.TelnoVanWS.CheckAuthentication(TelnoVanWS.TelnoVanWS.AuthSchema.LoginPassword, Authorization) Then
                Throw New Exception("er_CheckAuthentication")
            End If

            ' valorizzo la login per l'azienda della chiave
            Login = New TelnoVan.TelnoVan.StrutturaLogin
            Utility = New TelnoVan.TelnoVan(Login)
            ' The company comes from the request body, not from an encrypted key as in GetProject.
            Login = Utility.CaricaLoginWebConfigDaAzienda(System.Configuration.ConfigurationManager.AppSettings, ApprovePrj.Company)
            Login.validLicense = True
            Utility = New TelnoVan.TelnoVan(Login)

            ListaParametri = Utility.GetParameters("GestioneTicket")
            ListaParametriCespiti = Utility.GetParameters("GestioneCespiti")

            ' Both USADITTA flags default to True and throw on text Boolean.Parse cannot read; the
            ' GestioneCespiti flag is passed to the state change.
            Dim DBFunzioni As Boolean = True
            If ListaParametri.ContainsKey("USADITTA") Then
                If ListaParametri("USADITTA") <> "" Then DBFunzioni = Boolean.Parse(ListaParametri("USADITTA"))
            End If

            Dim DBFunzioniCespiti As Boolean = True
            If ListaParametriCespiti.ContainsKey("USADITTA") Then
                If ListaParametriCespiti("USADITTA") <> "" Then DBFunzioniCespiti = Boolean.Parse(ListaParametriCespiti("USADITTA"))
            End If

            FunzioniTicket = New PWKernel.FunzioniTicket(Login, DBFunzioni)

            ' 1) apro le connessioni e le transazioni
            DBAziendaData.ConnectionString = Login.DBAziendaString
            DBAziendaData.Open()

            DBAziendaData2.ConnectionString = Login.DBAziendaString
            DBAziendaData2.Open()

            DBAziendaPA.ConnectionString = Login.DBString
            DBAziendaPA.Open()

            DBData.ConnectionString = Login.DBString
            DBData.Open()

            ' Transactions start before the ticket is read, so the read and all later writes share
            ' CambioStato.
            CambioStato = DBAziendaData2.BeginTransaction
            TransPA = DBAziendaPA.BeginTransaction()
            TransData = DBData.BeginTransaction()

            ' Read inside the transaction on DBAziendaData2.
            Dim ObjTicket As PWKernel.FunzioniTicket.Ticket = FunzioniTicket.RecuperaTicket(DBAziendaData2, CambioStato, ApprovePrj.Key)
            If ObjTicket.Chiave <= 0 Then Throw New Exception("er_RecuperaTicket_" & ApprovePrj.Key)

            ' controllo utente abilitato ad approvazione
            If Not (ObjTicket.UtenteAssegnato & "").Trim.Equals((ApprovePrj.User & "").Trim, StringComparison.InvariantCultureIgnoreCase) Then Throw New Exception("er_UtenteNonAbilitatoAdApprovazione_" & ObjTicket.Chiave)

            ' Only the assigned user, compared trimmed and ignoring case, may decide; from here
            ' Login.Utente is that user for the writes that follow.
            Login.Utente = (ApprovePrj.User & "").Trim

            Dim CodiceBadge As String = ""
            Dim ErrorTicket As String = ""


            ' 2) verifico se è da approvare
            If Not ObjTicket.Approvato = TelnoVanWS.PrjApproval.ApprovedState.Pending Then Throw New Exception("er_ProjectGiaEsitato_" & ObjTicket.Chiave)

            ' 3) invocazione metodo per cambio stato in approvato ( prevede funzionalità per generazione investimento )
            If Not ApprovePrj.Result = TelnoVanWS.PrjApproval.ApprovedState.Pending Then

                ' FORZALINGUAGESTIONE, when non-blank, overrides the login language for the ticket
                ' dictionary.
                CodLinguaGestione = Login.Lingua
                If ListaParametri.ContainsKey("FORZALINGUAGESTIONE") Then
                    If Not (ListaParametri("FORZALINGUAGESTIONE") & "").Trim = "" Then
                        CodLinguaGestione = ListaParametri("FORZALINGUAGESTIONE")
                    End If
                End If
                Language = Utility.GetDictionary(CodLinguaGestione, Login.RootPath & "\PWNET\Applications\GestioneTicket\Dictionary", "application")

                ' Passes all three transactions with the requested result, guest code, access
                ' group, connected entities and extra data; a False return aborts and everything
                ' is rolled back.
                If Not FunzioniTicket.CambiaStatoApprovazioneTicket(DBAziendaData2, CambioStato, DBAziendaPA, TransPA, DBData, TransData, ObjTicket.Chiave, ApprovePrj.Result, DBFunzioniCespiti, Language, ApprovePrj.GuestCode, ApprovePrj.AccessGroup, ApprovePrj.ConnectedEntities, ApprovePrj.Extra) Then
                    ErrorTicket = "er_CambiaStatoApprovazioneTicket_" & ObjTicket.Chiave & "_" & "APPR:" & ApprovePrj.Result
                    Result = TelnoVan.TelnoVan.stResult.ErrProc
                    Throw New Exception("er_CambiaStatoApprovazioneTicket_" & ObjTicket.Chiave & "_" & "APPR:" & ApprovePrj.Result)
                End If

                ' Nessuno marks success.
                Result = TelnoVan.TelnoVan.stResult.Nessuno

                ' Recupero il codice badhge del visitatore
                If Not (ApprovePrj.GuestCode & "").Trim = "" Then

                    ' Extra parameters live in a per-type table, so ticket type VIS gives
                    ' dt_ticket_pa_VIS. The badge code is read only if the table exists and holds
                    ' parameters for this ticket; otherwise CodiceBadge stays empty.
                    Dim ListaTabellaParametri As String = "dt_ticket_pa_" & ObjTicket.Tipo
                    Dim FunzioniParametriAggiuntivi As PWKernel.FunzioniParametriAggiuntivi

                    If Utility.DoesTableExists(DBAziendaData2, CambioStato, ListaTabellaParametri, True) Then

                        FunzioniParametriAggiuntivi = New PWKernel.FunzioniParametriAggiuntivi(Login)
                        If FunzioniParametriAggiuntivi.PresenzaParametriAgg(DBAziendaData2, CambioStato, ListaTabellaParametri, PWKernel.FunzioniParametriAggiuntivi.keyType.intKey, ObjTicket.Chiave, DBFunzioni) Then
                            CodiceBadge = CStr(FunzioniParametriAggiuntivi.recuperaValoreParametro(DBAziendaData2, CambioStato, ListaTabellaParametri, PWKernel.FunzioniParametriAggiuntivi.keyType.intKey, ObjTicket.Chiave, "CODICEBADGE") & "")
                        End If

                    End If

                    ' Stampa l'etichetta di benvenuto all'ospite
                    If ApprovePrj.Result = TelnoVanWS.PrjApproval.ApprovedState.Approved Then

                        Dim StampaEtichettaOspite As Boolean
                        ' STAMPAETICHETTAOSPITE defaults to False when missing or blank; any other
                        ' text must parse as a Boolean.
                        Dim ListaParametriAH As Dictionary(Of String, String) = Utility.GetParameters("GestioneAccessiHR", , DBFunzioni)
                        If ListaParametriAH.ContainsKey("STAMPAETICHETTAOSPITE") Then
                            If Not (ListaParametriAH("STAMPAETICHETTAOSPITE") & "").Trim = "" Then
                                StampaEtichettaOspite = Boolean.Parse(ListaParametriAH("STAMPAETICHETTAOSPITE"))
                            Else
                                StampaEtichettaOspite = False
                            End If
                        Else
                            StampaEtichettaOspite = False
                        End If

                        If StampaEtichettaOspite Then
                            Dim FunzioniGestioneAccessiHR As New PWKernel.FunzioniGestioneAccessiHR(Login)
                            ' A guest code that finds no guest record aborts the approval.
                            Dim ObjAnagraficaOspite As PWKernel.FunzioniGestioneAccessiHR.AnagraficaOspite = FunzioniGestioneAccessiHR.PrelevaAnagraficaOspite(DBAziendaData2, CambioStato, ApprovePrj.GuestCode)
                            If (ObjAnagraficaOspite.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaOspite_" & ApprovePrj.GuestCode)

                            ' A label is printed only for a guest without a badge code, and a
                            ' printing failure rolls back the whole approval.
                            If (ObjAnagraficaOspite.CodiceBadge & "").Trim = "" Then
                                Dim ObjPWReport As New PWReport.PWReport(Login, New Dictionary(Of String, String), ListaParametri)
                                If Not ObjPWReport.StampaEtichettaOspite(DBAziendaData, DBAziendaData2, CambioStato, ObjAnagraficaOspite, ListaParametri, ObjTicket.UtenteImmissione) Then Throw New Exception("er_StampaEtichettaOspite_" & ObjAnagraficaOspite.Codice)
                            End If

                        End If

                    End If

                End If

            End If

            ' Commits go in this order, and each transaction is set to Nothing at once so the
            ' Catch does not try to roll back one already committed.
            CambioStato.Commit()
            CambioStato = Nothing
            TransPA.Commit()
            TransPA = Nothing
            TransData.Commit()
            TransData = Nothing

            DBAziendaData2.Close()
            DBAziendaPA.Close()
            DBData.Close()
            DBAziendaData.Close()

            ' On success Error is empty and BadgeCode carries the guest badge, if any.
            Return New TelnoVanWS.PrjApproval.ApproveResult With {.result = Result, .BadgeCode = CodiceBadge, .[Error] = ErrorTicket}

        Catch ex As Exception
            ' Logged, then each transaction still set is rolled back; the caller gets Annullato
            ' with the exception message.
            Utility.LogRecord(ex, "WebService")
            If Not CambioStato Is Nothing Then CambioStato.Rollback()
            If Not TransPA Is Nothing Then TransPA.Rollback()
            If Not TransData Is Nothing Then TransData.Rollback()
            Return New TelnoVanWS.PrjApproval.ApproveResult With {.result = TelnoVan.TelnoVan.stResult.Annullato, .BadgeCode = "", .[Error] = ex.Message}

        Finally
            ' Closes each connection still open, on both the success and failure paths.
            If Not DBAziendaData2.State = ConnectionState.Closed Then DBAziendaData2.Close()
            If Not DBAziendaPA.State = ConnectionState.Closed Then DBAziendaPA.Close()
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
            If Not DBAziendaData.State = ConnectionState.Closed Then DBAziendaData.Close()
        End Try

    End Function


    ''' <summary>
    ''' Ritorna la classe struttura prj richiesta ( sia per setProject che getProject )
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="ObjTicket"></param>
    ''' <param name="DataLastAppr"></param>
    ''' <param name="IsAbilitato"></param>
    ''' <returns></returns>
    Private Function RiempiStrutturaProjectDaTicket(ByVal DBData As Odbc.OdbcConnection, ByVal ObjTicket As PWKernel.FunzioniTicket.Ticket, ByVal DataLastAppr As Date, ByVal IsAbilitato As Boolean, ByVal Categoria As PWKernel.FunzioniTicket.Categoria) As TelnoVanWS.PrjApproval.Project

        Try
            ' IsUserAllowed, Key and State are always filled. The other fields are copied only for
            ' an allowed user; otherwise they are blanked, with Approved set to NotApproved and
            ' the category to Nessuna.
            Dim ReturnObj As New TelnoVanWS.PrjApproval.Project() With {.IsUserAllowed = IsAbilitato, .Key = ObjTicket.Chiave, .State = (ObjTicket.Stato & "").Trim}
            If IsAbilitato = True Then
                ReturnObj.Number = ObjTicket.Numero
                ReturnObj.Subject = ObjTicket.Oggetto
                ReturnObj.Description = ObjTicket.Descrizione
                ReturnObj.AssignedUser = ObjTicket.UtenteAssegnato
                ' IsApprovable depends only on the type category, and Category is reported only
                ' for approvable types.
                ReturnObj.IsApprovable = PWKernel.FunzioniTicket.IsApproval(Categoria)
                ReturnObj.Approved = ObjTicket.Approvato
                ' MinValue means no approval date and gives an empty string; otherwise the date is
                ' formatted yyyyMMddHHmmss, so a time of 14:05:09 ends in 140509.
                ReturnObj.LastApproval = If(DataLastAppr > Date.MinValue, Utility.FormatDateTime(DataLastAppr, "yyyyMMddHHmmss"), "")
                ReturnObj.Category = If(ReturnObj.IsApprovable, Categoria, PWKernel.FunzioniTicket.Categoria.Nessuna)
            Else
                ReturnObj.Number = ""
                ReturnObj.Subject = ""
                ReturnObj.Description = ""
                ReturnObj.AssignedUser = ""
                ReturnObj.IsApprovable = False
                ReturnObj.Approved = TelnoVanWS.PrjApproval.ApprovedState.NotApproved
                ReturnObj.LastApproval = ""
                ReturnObj.Category = PWKernel.FunzioniTicket.Categoria.Nessuna
            End If
            ' OtherValues is filled even for a user who is not allowed, and a repeated parameter
            ' name keeps the last value.
            ReturnObj.OtherValues = New Dictionary(Of String, String)
            Dim LstPA As List(Of PWKernel.FunzioniTicket.ParametroAggiuntivoTicket) = FunzioniTicket.RecuperaListaParametriAggGenTicket(DBData, ObjTicket.Chiave)
            For Each k In LstPA
                ReturnObj.OtherValues(k.Nome) = k.DescValore
            Next
            Return ReturnObj

        Catch ex As Exception
            ' Errors are logged and return Nothing, and GetProject's Catch then turns that into a
            ' Nothing result.
            Utility.LogRecord(ex, "WebService")
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' True when Utente, trimmed, appears in Lista as a whole word, ignoring case, with any
    ''' non-word character or the string edge as separator. For Lista "USR1;USR10", Utente "usr1"
    ''' matches the first entry, while Utente "USR" matches nothing. A blank user never matches, and
    ''' a Nothing list is treated as empty.
    ''' </summary>
    Private Shared Function UtenteInLista(ByVal Lista As String, ByVal Utente As String) As Boolean
        If String.IsNullOrWhiteSpace(Utente) Then Return False
        Return System.Text.RegularExpressions.Regex.IsMatch(Lista & "", "(^|[^\w])" & System.Text.RegularExpressions.Regex.Escape(Utente.Trim) & "($|[^\w])", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
    End Function

End Class
