Imports System.Data.Odbc
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Reflection.Emit
Imports System.Runtime.Caching
Imports System.ServiceModel.Activation
Imports System.ServiceModel.Web
Imports Newtonsoft.Json
Imports PWKernel
Imports PWKernel.FunzioniAnagrafiche
Imports PWKernel.FunzioniMagazzino
Imports PWKernel.FunzioniPegasoWeb
Imports PWKernel.FunzioniWS.QMSv2
Imports PWReport.PegasoReportWS
Imports TelnoVan
Imports TelnoVan.Extensions
Imports TelnoVanWS
Imports TelnoVanWS.QMSv2

Public Class FunzioniAccessiWS

#Region "Member, Costruttori e Overrides"

    Private ReadOnly Login As TelnoVan.TelnoVan.StrutturaLogin
    Private ReadOnly Utility As TelnoVan.TelnoVan

    Public Sub New(_login As TelnoVan.TelnoVan.StrutturaLogin)
        Login = _login
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub

    Public Sub InterceptRequest(ctx As WebOperationContext)
        Dim request = ctx.IncomingRequest
        Dim uri = request.UriTemplateMatch.RequestUri.ToString
        Dim allheaders = (From i In Enumerable.Range(0, request.Headers.Count)
                          From v In request.Headers.GetValues(i)
                          Select Tuple.Create(request.Headers.GetKey(i), v)).ToList()

        Dim content = Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fffff") & " " & request.UserAgent & Environment.NewLine &
            request.Method & " " & uri

        If allheaders.Count > 0 Then
            content += Environment.NewLine & "  HEADERS:"
            For Each item In allheaders
                Dim headerValue As String = If(String.Equals(item.Item1, "Authorization", StringComparison.OrdinalIgnoreCase), "***", item.Item2)
                content += Environment.NewLine & "      " & item.Item1 & ": " & headerValue
            Next
        End If
        Try
            ' salvo la richiesrte in un file di testo
            If Not System.IO.Directory.Exists(Login.RootPath & "/intecepts") Then
                System.IO.Directory.CreateDirectory(Login.RootPath & "/intecepts")
            End If

            Dim FileToSave As String = Login.RootPath & "/intecepts/" & Date.Today.ToString("yyyy_MM_dd") & ".txt"
            Dim LinesToAdd As List(Of String) = New List(Of String) From {content}
            File.AppendAllLines(FileToSave, LinesToAdd)
        Catch ex As Exception
            ' passiamo oltre
        End Try
    End Sub

#End Region

#Region "Access"

    ''' <summary>
    '''  Cerco l'utente collegato ad un determinato token
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaAccessoUtenteDaToken(ByRef DBSys As OdbcConnection, Token As String) As PWKernel.FunzioniWS.MobileAccess
        Try
            'Controllo se ho il token in cache
            Dim SysAccess As PWKernel.FunzioniWS.MobileAccess = TelnoVanWS.WSCache.SysCache.AccessiMobile.Get(GetType(PWKernel.FunzioniWS.MobileAccess).FullName & "_" & Token)
            If SysAccess IsNot Nothing Then Return SysAccess

            'Se non c'è il token in cache lo vado a cercare nel db
            Dim pwSql = "SELECT * FROM pw_accessi_mobile WHERE TOKEN = '" & Utility.ValidateString(Token) & "'"
            Dim SysAccessList As System.Collections.Generic.IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBSys, pwSql)
            If SysAccessList Is Nothing Then
                Throw New Exception("er_RecuperaAccessoUtenteDaToken " & Token)
            End If
            If SysAccessList.MoveNext Then
                SysAccess = New PWKernel.FunzioniWS.MobileAccess(SysAccessList)
                TelnoVanWS.WSCache.SysCache.AccessiMobile.Set(GetType(PWKernel.FunzioniWS.MobileAccess).FullName & "_" & Token, SysAccess, WSCache.CacheCommon.ShortTime)
            End If
            Return SysAccess
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    '''  Validare una richiesta in base ad un SessionID-(Token) per assicurarsi che l'utente possa accedere alla risorsa richiesta
    '''  Controlla se l'utente è loggato e se sta utilizzando il proprio token con il proprio device
    '''  Se la richiesta non arriva da nessuna SPA sarà rifiutata 
    '''  Ritorna:
    ''' </summary>
    ''' <param name="DBSys">.</param>
    ''' <param name="LoginExt">Login di riferimento da aggiornare con i dati derivati dal Token</param>
    ''' <returns></returns>
    Public Function ValidaRequest(ByRef DBSys As OdbcConnection, ctx As WebOperationContext, ByRef LoginExt As TelnoVan.TelnoVan.StrutturaLogin) As PWKernel.FunzioniWS.MobileAccess
        ' Controllo se è richiesta da Andon 
        If ctx.IncomingRequest.Headers.AllKeys.Contains("application") AndAlso
           ctx.IncomingRequest.Headers("application") = "andon_system" Then
            Return Nothing
        End If

        Dim AuthHeader As String = TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "Authorization")
        Dim Token = TelnoVanWS.TelnoVanWS.GetAuthToken(AuthHeader)

        ' Non ho il token quindi errore
        If Token Is Nothing Then
            Throw WSDescException.NoLog(HttpStatusCode.BadRequest, Resources.Generic.EX_BadAuthSchema)
        End If

        If Token = "" Then
            Throw WSDescException.NoLog(HttpStatusCode.BadRequest, Resources.Generic.EX_AccessCreation)
        End If

        Dim Device As String = TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "pw-device")
        'Se non mi è stato fornito il device che vuole usare l'app l'utente allora mando in errore
        If If(Device, "").Trim = "" Then
            Throw WSDescException.MissingHeader("pw-device")
        End If

        Dim Utente As String = TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "pw-user")
        'Se non mi è stato fornito l'header utente mando in errore
        If If(Utente, "").Trim = "" Then
            Throw WSDescException.MissingHeader("pw-user")
        End If


        Dim ObjAccess = RecuperaAccessoUtenteDaToken(DBSys, Token)
        If ObjAccess Is Nothing Then
            Throw New WSDescException(HttpStatusCode.InternalServerError, "er_RecuperaAccessoUtenteDaToken_{0}", Resources.Generic.EX_AccessRetrieval, Token)
        End If

        '8.4.1.5. ADMIN - RSW - M19 - WebService - Il controllo del token non deve tenere in considerazione il device
        If Not ObjAccess.ControllaCongruenzaUtenteDevice(Utente, Device) Then
            Throw New WSDescException(HttpStatusCode.Unauthorized, "er_ControllaCongruenzaUtenteDevice_{0}", Resources.Generic.EX_RequestUnauthorized, Token)
        End If

        If Not ObjAccess.ControllaValidita Then
            Throw New WSDescException(HttpStatusCode.Forbidden, "er_ObjAccesso.ControllaValidita_{0}", Resources.Generic.EX_TokenExipred, Token)
        End If

        ' Mi salvo l'azienda su cui lavorare
        If ObjAccess.Azienda.IsNotEmpty Then
            LoginExt = Utility.CaricaLoginWebConfigDaAzienda(System.Configuration.ConfigurationManager.AppSettings, ObjAccess.Azienda)
            ' Per ora lo faccio qui
            LoginExt.Azienda = ObjAccess.Azienda
            LoginExt.Gruppo = ObjAccess.Gruppo
            LoginExt.UserGroupsList = ObjAccess.Gruppo
            LoginExt.Utente = ObjAccess.Utente
            LoginExt.SessionID = Utility.ValidateString(ObjAccess.Token, TelnoVan.TelnoVan.MatchType.Md5).PadRight(20, " ").Substring(0, 20).Trim

            If LoginExt.Utente.IsNotEmpty Then

                Dim funzioniPw As New FunzioniPegasoWeb(LoginExt)
                Dim utOper As FunzioniPegasoWeb.StrutturaUtente = funzioniPw.RecuperaUtente(DBSys, LoginExt.Utente)

                If utOper.Codice.IsNotEmpty Then
                    LoginExt.ParametriAziendali = funzioniPw.CreaHashParametriAziendali(DBSys, LoginExt.Azienda)
                    LoginExt.TipoUtente = utOper.Tipo
                    LoginExt.Username = utOper.UserName
                    LoginExt.NomeUtente = utOper.Nome
                    LoginExt.CognomeUtente = utOper.Cognome
                    LoginExt.DescrizioneUtente = utOper.DescrizioneUtente
                    LoginExt.Utente = utOper.Codice
                    LoginExt.Password = utOper.Password
                    LoginExt.Lingua = utOper.Lingua
                    LoginExt.EMail = utOper.EMail
                    LoginExt.Stampante = utOper.Stampante
                    LoginExt.UtenteZetaFax = utOper.UtenteZetaFax
                    LoginExt.CultureInfo = utOper.CultureInfo

                    Dim subElement As System.Collections.ArrayList = funzioniPw.RecuperaElementiLegatiAUtente(DBSys, LoginExt.Azienda, LoginExt.Utente, FunzioniPegasoWeb.TipoEleCollegato.cliente)

                    If Not subElement Is Nothing AndAlso subElement.Count > 0 Then
                        LoginExt.ElementoCollegato = subElement(0) & ""
                    End If

                    Dim dipendente As System.Collections.ArrayList = funzioniPw.RecuperaElementiLegatiAUtente(DBSys, LoginExt.Azienda, LoginExt.Utente, FunzioniPegasoWeb.TipoEleCollegato.dipendenti)

                    If Not dipendente Is Nothing AndAlso dipendente.Count > 0 Then
                        LoginExt.DipendenteHR = dipendente(0) & ""
                    End If

                End If

            End If

            ' Controllo validità licenza 

            LoginExt.validLicense = True

            ' Controllo lingua corrente
            Dim LinguaCorrente = ctx.IncomingRequest.Headers.Get("Accept-Language")
            Dim SupportedCultures = CultureInfo.GetCultures(CultureTypes.AllCultures)
            Dim Lang = SupportedCultures.SkipWhile(Function(SCulture) Not String.Equals(SCulture.Name, LinguaCorrente, StringComparison.CurrentCultureIgnoreCase)).FirstOrDefault()
            ' se la lingua che mi arriva nell'header non è nella mia lista vado di default
            If Lang IsNot Nothing Then
                LoginExt.Lingua = Lang.TwoLetterISOLanguageName
            End If
        End If

        Return ObjAccess
    End Function

    ''' <summary>
    ''' Funzioni interne usate solo dalla 
    ''' </summary>
    ''' <param name="ObjCurrentAccess"></param>
    ''' <param name="Company"></param>
    ''' <param name="Group"></param>
    ''' <returns></returns>
    Friend Function LoadAccess(ByRef DBSys As OdbcConnection, ByRef DBSysTran As OdbcTransaction, ObjCurrentAccess As PWKernel.FunzioniWS.MobileAccess, Company As String, Group As String) As TelnoVanWS.Access.UserAccess
        Dim currentCompany As String = Company
        Dim currentGroup As String = Group

        If String.IsNullOrEmpty(currentCompany) Then Throw WSDescException.NoLog(HttpStatusCode.BadRequest, Resources.Generic.EX_companyNotFound)
        If String.IsNullOrEmpty(currentGroup) Then Throw WSDescException.NoLog(HttpStatusCode.BadRequest, Resources.Generic.EX_groupNotFound)


        Dim oFunzPegasoWeb As New FunzioniPegasoWeb(Login)
        Dim userCompanies As List(Of TelnoVanWS.Access.AccessCompany) = LoadCompanies(DBSys, oFunzPegasoWeb, ObjCurrentAccess.Utente)
        If userCompanies Is Nothing Then Throw New WSDescException(HttpStatusCode.InternalServerError, "er_LoadCompanies_{0}", Resources.Generic.EX_loadingAccess, ObjCurrentAccess.Utente)



        Dim accessCompany = userCompanies.FirstOrDefault(Function(c) c.code.Equals(currentCompany, StringComparison.InvariantCultureIgnoreCase))

        ' Controllo se l'utente ha accesso a questa azienda
        If accessCompany Is Nothing OrElse String.IsNullOrEmpty(accessCompany.code) Then
            Throw New WSDescException(HttpStatusCode.Unauthorized, "Accesso non autorizzato per azienda '{1}', utente '{0}'", Resources.Generic.EX_loginAccessCompanyDenied, TelnoVan.TelnoVan.LogLevel.Normal, ObjCurrentAccess.Utente, currentCompany)
        End If

        Dim accessGroup = accessCompany?.groups.FirstOrDefault(Function(g) g.code.Equals(currentGroup, StringComparison.InvariantCultureIgnoreCase))

        ' Controllo se l'utente ha accesso a questo gruppo
        If accessGroup Is Nothing OrElse String.IsNullOrEmpty(accessGroup.code) Then
            Throw New WSDescException(HttpStatusCode.Unauthorized, "Accesso non autorizzato per azienda '{2}', gruppo '{1}', utente '{0}'", Resources.Generic.EX_loginAccessGroupDenied, TelnoVan.TelnoVan.LogLevel.Normal, ObjCurrentAccess.Utente, currentCompany, currentGroup)
        End If

        ' Carico la configurazione dell'azienda
        Dim barcodeScannerOpt = InitBarcodeOptions(accessCompany.code, accessGroup.code, ObjCurrentAccess.Utente)
        If barcodeScannerOpt Is Nothing Then Throw New WSDescException(HttpStatusCode.InternalServerError, "er_InitBarcodeOptions Azienda: '{0}' Gruppo: '{1}' Utente: '{2}'", Resources.Generic.EX_LoadingConfiguration, accessCompany.code, accessGroup.code, ObjCurrentAccess.Utente)
        ' Carico i moduli disponibili
        Dim availableApp As New List(Of TelnoVanWS.Access.AvailableApp)

        Dim Operatore = oFunzPegasoWeb.RecuperaUtente(DBSys, ObjCurrentAccess.Utente)
        Dim OperatoreCodice As String = If(Operatore.Codice, "")
        If OperatoreCodice.Trim() = "" Then
            Throw New WSDescException(HttpStatusCode.InternalServerError, "er_RecuperaUtente_{0}", Resources.Generic.EX_LoadingUser, ObjCurrentAccess.Utente)
        End If

        Dim LoginNew As TelnoVan.TelnoVan.StrutturaLogin = Nothing

        Dim eRes = oFunzPegasoWeb.GetLogin(Login, Access.GetRequestIP, LoginNew)

        If eRes = FunzioniPegasoWeb.EsitoLogin.Errore Then
            Throw WSDescException.GenericError("er_GetLogin IP: '{0}' Usern: '{1}' Azienda: '{2}'", Access.GetRequestIP, Login.Username, Login.Azienda)
        End If

        ' Con MFA mi tengo solo i dati dell'operatore senza fare il login al web
        Dim loginOK As Boolean = (eRes = PWKernel.FunzioniPegasoWeb.EsitoLogin.UserOK)
        Dim loginWaitMFA As Boolean = (eRes = PWKernel.FunzioniPegasoWeb.EsitoLogin.WaitMFA)

        ' refresh language da login, setto lingua
        Dim NLogin As TelnoVan.TelnoVan.StrutturaLogin = LoginNew

        ' refresh DB args, setto aree competenza
        Dim DictArgSys As SortedList = Utility.GetArgumentsList(DBSys, False)
        ' refresh Dictionary
        Dim DictApp As Dictionary(Of String, String) = Utility.GetDictionary(NLogin.Lingua, NLogin.RootPath & "\PWNET\Dictionary", "dictionary")

        ' cerco argomenti con moduli mobile
        Dim ListArgoMobileAggoModuli As New List(Of TelnoVan.TelnoVan.AgomentAppList)
        For Each ArgoEntry As DictionaryEntry In DictArgSys
            Dim Argo As TelnoVan.TelnoVan.AgomentAppList = ArgoEntry.Value
            Dim Applist As New ArrayList
            For Each App As TelnoVan.TelnoVan.ModuloApplicazione In Argo.listApplist
                If App.RouteMobile.IsEmpty Then ' non è un modulo Mobile 
                    Continue For
                End If
                Applist.Add(App)
            Next
            Argo.listApplist = Applist
            If Applist.Count > 0 Then
                ListArgoMobileAggoModuli.Add(Argo)
            End If
        Next

        For Each agricola As TelnoVan.TelnoVan.AgomentAppList In ListArgoMobileAggoModuli
            ' cerco il nome
            Dim ArgoN As String = ""
            If agricola.descArgo.IsNotEmpty Then ' mi serve per il web se è un nome o una variabile
                ArgoN = If(DictApp IsNot Nothing AndAlso DictApp.ContainsKey(agricola.descArgo), DictApp(agricola.descArgo), agricola.descArgo)
            Else ' fall back messaggio per debug
                ArgoN = If(DictApp IsNot Nothing AndAlso DictApp.ContainsKey("vari"), DictApp("vari"), "vari")
            End If

            ' cerco il colore
            Dim colorHtml As String = Utility.GetArgument(DBSys, agricola.codArgo).Hex & ""

            Dim appArgo As New TelnoVanWS.Access.AvailableApp With {.argument = ArgoN, .color = colorHtml, .applications = New List(Of TelnoVanWS.Access.App)}

            For Each modA As TelnoVan.TelnoVan.ModuloApplicazione In agricola.listApplist

                ' cerco il nome 
                Dim APPtitle As String = Utility.GetApplicationDesc(DBSys, modA.Applicazione, modA.Modulo)
                If APPtitle.IsEmpty Then
                    APPtitle = (modA.Descrizione & "").Trim
                    Dim DictApp1 As Dictionary(Of String, String) = New Dictionary(Of String, String)
                    If modA.Mobile Then
                        DictApp1 = Utility.GetDictionary(NLogin.Lingua, NLogin.RootPath & "\PWNET\mobile\Applications\" & modA.Applicazione & "\Dictionary", "title")
                    Else
                        DictApp1 = Utility.GetDictionary(NLogin.Lingua, NLogin.RootPath & "\PWNET\Applications\" & modA.Applicazione & "\Dictionary", "title")
                    End If
                    If DictApp1 IsNot Nothing Then
                        If DictApp1.ContainsKey(APPtitle) Then
                            APPtitle = DictApp1(APPtitle)
                        End If
                    End If
                End If

                appArgo.applications.Add(New TelnoVanWS.Access.App With {.title = If(APPtitle.IsEmpty, modA.Descrizione, APPtitle), .routeName = modA.RouteMobile, .code = modA.Applicazione, .icon = modA.Icona})

            Next


            availableApp.Add(appArgo)
        Next


        ' variabile per la nuova costruzione del token con il cambio di ditta/gruppo all'interno dell'app.
        Dim newAccess As String = ObjCurrentAccess.Token

        If ObjCurrentAccess.ControllaCambioToken(accessCompany.code, accessGroup.code) Then
            ' mi serve una nuova token da mandare al client
            Dim token As String = PWKernel.FunzioniWS.MobileAccess.CreateAccessToken(Utility, DBSys)

            ' Setto la nuova ditta e gruppo nella nuova transazione
            DBSysTran = DBSys.BeginTransaction
            ' Ok, se ho il token buono posso validare la richiesta
            If Not AggiornaAccesso(DBSys, DBSysTran, ObjCurrentAccess.Token, token, accessCompany.code, accessGroup.code) Then
                Throw New WSDescException(HttpStatusCode.InternalServerError, "er_AggiornaAccesso {0}", Resources.Generic.EX_AccessUpdate, ObjCurrentAccess.Token)
            Else
                DBSysTran.Commit()
                newAccess = token
            End If

        End If

        ' Se tutto è andato bene restituisco il nuovo session id
        Dim res = New TelnoVanWS.Access.UserAccess

        res.token = newAccess
        res.company = accessCompany.code
        res.companyDescription = accessCompany.description
        res.companyColor = accessCompany.color
        res.group = accessGroup.code
        res.groupDescription = accessGroup.description
        res.barcodeScannerOpt = barcodeScannerOpt
        res.availableApps = availableApp

        DBSys.Close()
        Return res
    End Function

    ''' <summary>
    ''' Carico tutte le aziende abilitate per l'utente connesso
    ''' </summary>
    ''' <param name="DBSys"></param>
    ''' <returns></returns>
    Private Function LoadCompanies(ByRef DBSys As OdbcConnection, FunzioniPegasoWeb As FunzioniPegasoWeb, userName As String) As List(Of TelnoVanWS.Access.AccessCompany)
        Try
            Dim cachedGroup As New Dictionary(Of String, PWKernel.FunzioniPegasoWeb.StrutturaGruppo)
            Dim currentGroup As PWKernel.FunzioniPegasoWeb.StrutturaGruppo = New PWKernel.FunzioniPegasoWeb.StrutturaGruppo

            Dim userAccess = FunzioniPegasoWeb.RecuperaListaAccessiUtente(DBSys, userName) ' deve guardare in elencoaziende
            If userAccess Is Nothing Then Throw New Exception("er_loadCompanies " & userName)

            Dim companies As New Dictionary(Of String, TelnoVanWS.Access.AccessCompany)

            For Each access As PWKernel.FunzioniPegasoWeb.StrutturaAccesso In userAccess

                Dim currentCompany As TelnoVanWS.Access.AccessCompany = Nothing

                If companies.ContainsKey(access.Azienda) Then
                    currentCompany = companies(access.Azienda)
                Else
                    Dim company = FunzioniPegasoWeb.RecuperaAzienda(DBSys, access.Azienda)
                    If company.Codice = "" Then Throw New Exception("er_RecuperaAzienda_" & access.Azienda)
                    currentCompany = New TelnoVanWS.Access.AccessCompany With {.code = company.Codice, .description = company.Descrizione, .color = company.ColoreAzienda}
                    currentCompany.groups = New List(Of TelnoVanWS.Access.AccessGroup)
                    companies.Add(access.Azienda, currentCompany)
                End If

                If Not cachedGroup.TryGetValue(access.Gruppo, currentGroup) Then
                    currentGroup = FunzioniPegasoWeb.RecuperaGruppo(DBSys, access.Gruppo)
                    If currentGroup.Codice = "" Then Throw New Exception("er_RecuperaGruppo_" & access.Gruppo)
                    cachedGroup.Add(currentGroup.Codice, currentGroup)
                End If

                currentCompany.groups.Add(New TelnoVanWS.Access.AccessGroup With {.code = currentGroup.Codice, .description = currentGroup.Descrizione, .default = access.Predefinito})

                companies(access.Azienda) = currentCompany

            Next

            Return New List(Of TelnoVanWS.Access.AccessCompany)(companies.Values)
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Caricamento delle varie opzioni per BarcodeScanner
    ''' </summary>
    ''' <param name="Azienda"></param>
    ''' <param name="Gruppo"></param>
    ''' <param name="Utente"></param>
    ''' <returns></returns>
    Private Function InitBarcodeOptions(Azienda As String, Gruppo As String, Utente As String) As TelnoVanWS.Access.BarcodeOptions
        Dim DBSys1 As New OdbcConnection
        Try

            Dim Login1 As New TelnoVan.TelnoVan.StrutturaLogin
            Dim Utility1 As New TelnoVan.TelnoVan(Login1)

            Login1 = Utility.CaricaLoginWebConfigDaAzienda(System.Configuration.ConfigurationManager.AppSettings, Azienda)
            Login1.Azienda = Azienda
            Login1.Gruppo = Gruppo
            Login1.Utente = Utente
            Utility1 = New TelnoVan.TelnoVan(Login1)

            DBSys1.ConnectionString = Login1.DBAziendaString
            DBSys1.Open()

            Dim funzioni = Utility1.GetFunctions("GestioneMagazzino")
            Dim parametri = Utility1.GetParameters("GestioneMagazzino")

            Dim UnitaMisuraBase As String = ""
            ' Recupero Unità di misura
            If Not Login1.ParametriAziendali.ContainsKey("UMNUMERICA") OrElse (Login1.ParametriAziendali("UMNUMERICA") & "").ToString.IsEmpty Then
                Throw New Exception("er_UMNUMERICA")
            End If
            UnitaMisuraBase = Login1.ParametriAziendali("UMNUMERICA")

            Dim result As New TelnoVanWS.Access.BarcodeOptions

            result.enablePickingList = False
            result.enableLoadingList = False
            result.mandatorySite = New OdbcCommand("SELECT COUNT(*) FROM an_magazzini WHERE LETTORE = 1 AND UBICAZIONI = 1;", DBSys1).ExecuteScalar() > 0

            result.enableManualCorrection = funzioni.GetFlag("ABILITACORREZIONEMANUALE")
            result.enablePickJobManualCorrection = funzioni.GetFlag("ABILITACORREZIONEMANUALE_PRELIEVOCOMMESSA")
            result.enableLoadJobManualCorrection = funzioni.GetFlag("ABILITACORREZIONEMANUALE_CARICOCOMMESSA")
            result.enableManualMovimentation = funzioni.GetFlag("ABILITAMOVIMENTAZIONEMANUALE")
            result.enableInventory = funzioni.GetFlag("ABILITAINVENTARO")
            result.enableProductSearch = funzioni.GetFlag("ABILITARICERCAPRODOTTO")
            result.enableCreationTag = funzioni.GetFlag("ABILITACREAZIONEETICHETTE")
            result.enableWarehouseStockCorrection = funzioni.GetFlag("ABILITACORREZIONELOTTI")
            result.useWithdrawalPassword = funzioni.GetFlag("ABILITAPASSWORDPRELIEVO")
            result.enableShowRoom = funzioni.GetFlag("ABILITASHOWROOM")
            result.enableAssetManualCorrection = funzioni.GetFlag("ABILITACORREZIONEMANUALECESPITE")

            result.withdrawalPassword = parametri.GetString("PASSWORDPRELIEVO") & ""
            result.requireInventoryPhoto = If(parametri.ContainsKey("RICHIEDIFOTOINVENTARIO"), CInt(parametri("RICHIEDIFOTOINVENTARIO")), 0)
            result.inventoryRequireUM = parametri.GetFlag("INVENTARIORICHIEDEUM")
            result.inventoryNotResetSite = parametri.GetFlag("NORESETUBICAZIONEINVENTARIO")
            result.inventoryMaxProductLength = parametri.GetInt("MAXLUNGHEZZAINVENTARIOPRODOTTO", 30)
            result.baseUnitOfMeasure = UnitaMisuraBase

            Dim FunzioniMagazzino = New PWKernel.FunzioniMagazzino(Login1)
            Dim funzAnag As New FunzioniAnagrafiche(Login1)

            Dim LstOp As New List(Of TelnoVanWS.Access.AdditionalOption)

            ' carichiamo le unità di misura
            Dim listaUnitaMisura As List(Of PWKernel.FunzioniAnagrafiche.UnitaMisura) = funzAnag.RecuperaListaUnitaMisura(DBSys1)
            If listaUnitaMisura Is Nothing Then Throw New Exception("er_RecuperaListaUnitaMisura_" & Login1.Azienda)
            result.unitOfMeasure = New List(Of TelnoVanWS.Access.UnitOfMeasure)
            For Each unitOfMeasure As PWKernel.FunzioniAnagrafiche.UnitaMisura In listaUnitaMisura
                result.unitOfMeasure.Add(New TelnoVanWS.Access.UnitOfMeasure With {
                .Code = unitOfMeasure.Codice,
                .Description = unitOfMeasure.Descrizione.Trim,
                .DecimalRounding = unitOfMeasure.DecimaliArrotondamento,
                .CompanyCode = Login1.Azienda
                })
            Next

            If funzioni.ContainsKey("ABILITAZIONELISTEPRECONFIGURATE") AndAlso (funzioni("ABILITAZIONELISTEPRECONFIGURATE") & "").Trim() <> "" Then
                Dim listaPrec() As String = funzioni("ABILITAZIONELISTEPRECONFIGURATE").Trim.Split(",")
                For Each lista As String In listaPrec
                    Dim LMD As ListaMagazzinoDefault = FunzioniMagazzino.RecuperaConfigurazioneListaDefault(DBSys1, lista.Trim())
                    'Se ho configurato la lista come prelievo preconfigurato aggiungo delle opzioni. 
                    If (LMD.Codice & "").Trim() <> "" Then
                        Select Case LMD.TipoLista
                            Case TipoListaMovimentazione.Caricamenti, TipoListaMovimentazione.CaricoCommessa, TipoListaMovimentazione.CaricoTraversoSuCommessa
                                result.enableLoadingList = True
                            Case TipoListaMovimentazione.Checklist_DaLetti, TipoListaMovimentazione.Prelievi, TipoListaMovimentazione.PrelieviVelocizzati, TipoListaMovimentazione.RMAInvioManutenzione
                                result.enablePickingList = True
                            Case TipoListaMovimentazione.Logistica_Esterna
                                result.enableExternalLogistic = True
                            Case TipoListaMovimentazione.Checklist
                                result.enableCheckList = True
                            Case TipoListaMovimentazione.Reso_Commerciale
                                result.enableCommercialReturns = True
                            Case TipoListaMovimentazione.PrelievoCommessa
                                result.enablePickingJobList = True
                            Case TipoListaMovimentazione.CaricoProdottoFinito
                                result.enableLoadingJobList = True
                        End Select

                        Dim opzione As New TelnoVanWS.Access.AdditionalOption With {
                            .Code = LMD.Codice,
                            .Description = LMD.Descrizione, ' Nome interno lista
                            .OriginWarehouse = LMD.MagazzinoOrigine,
                            .DestinationWarehouse = LMD.MagazzinoDestinazione,
                            .ListType = LMD.TipoLista,
                            .Entity = LMD.CodiceEntita,
                            .ListDescription = LMD.DescrizioneLista
                        }

                        If (LMD.CodiceEntita & "").Trim() <> "" Then
                            opzione.EntityDescription = Utility.GetCodeValue(DBSys1, "an_enti", LMD.CodiceEntita, "CODICE", "RAGIONE")
                        Else
                            opzione.EntityDescription = ""
                        End If

                        opzione.OriginSite = LMD.UbicazioneOrigine
                        opzione.DestinationSite = LMD.UbicazioneDestinazione
                        opzione.LimitQuantity = LMD.BloccaQtaPrelievi
                        opzione.AddProduct = LMD.AggiungiProdotti
                        opzione.ExcludeOriginSite = LMD.ListaUbiOrigine
                        opzione.ExcludeDestinationSite = LMD.ListaUbiDestinazione
                        opzione.BlockSameSite = LMD.BloccaUbiUguali
                        opzione.CreateLocalList = LMD.CreazioneListeLocali
                        opzione.ConfirmExcess = ConfirmifExcess.NotConfirm
                        opzione.OriginSiteUse = LMD.UtilizzoUbiOri
                        opzione.DestinationSiteUse = LMD.UtilizzoUbiDest
                        opzione.UseWeight = LMD.UtilizzaPeso
                        opzione.EnablePackingFunction = LMD.AbilitaFunzioniPacking
                        opzione.UseWithdrawalPassword = LMD.UsaPasswordPrelievi

                        LstOp.Add(opzione)
                    End If
                Next

            End If
            result.additionalOptionList = LstOp

            DBSys1.Close()
            Return result
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
        Finally
            If DBSys1.State <> ConnectionState.Closed Then DBSys1.Close()
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Creo un accesso da DB
    ''' </summary>
    ''' <param name="Token"></param>
    ''' <param name="Azienda"></param>
    ''' <param name="Gruppo"></param>
    ''' <param name="Utente"></param>
    ''' <param name="Device"></param>
    ''' <returns></returns>
    Public Function InserisciAccesso(ByRef DBSys As Odbc.OdbcConnection, ByRef DBSysTran As Odbc.OdbcTransaction, Token As String, Azienda As String, Gruppo As String, Utente As String, Device As String, Applicazione As String, TipoLogin As TelnoVan.TelnoVan.TipologiaLogin) As Boolean
        Try

            Dim dataScadenza = PWKernel.FunzioniWS.MobileAccess.CalcolaDataScadenzaToken(Date.Now)
            Dim SQLQuery As String = "DELETE FROM pw_accessi_mobile WHERE " &
                                    " UTENTE = '" & Utility.ValidateString(Utente & "") & "' AND " &
                                    " DEVICE = '" & Utility.ValidateString(Device & "") & "'"


            Dim SysCommand As New OdbcCommand(SQLQuery, DBSys, DBSysTran)
            Dim nRecordAffected As Integer = SysCommand.ExecuteNonQuery

            If nRecordAffected > 1 Then
                Throw New Exception("Error on access reset")
            End If
            ' Svuoto la cache 
            TelnoVanWS.WSCache.SysCache.AccessiMobile.Clear()

            Dim currentDateTime As Date = Date.Now

            SQLQuery = "INSERT INTO pw_accessi_mobile " &
                        "(INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,STATO," &
                        "AZIENDA,GRUPPO,UTENTE,DEVICE,TOKEN,DATASCADENZA,DATAACCESSO,APPLICAZIONE,TIPOLOGIN)" &
                        " VALUES " &
                        " (0, '', '', CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','', " &
                        " '" & Utility.ValidateString(Azienda & "") & "'," &
                        " '" & Utility.ValidateString(Gruppo & "") & "'," &
                        " '" & Utility.ValidateString(Utente & "") & "'," &
                        " '" & Utility.ValidateString(Device & "") & "'," &
                        " '" & Utility.ValidateString(Token & "") & "', " &
                        Utility.SQL_InsDateTime(dataScadenza) & ", " &
                        "'" & currentDateTime.ToSQLDateTime & "', " &
                        "'" & Utility.ValidateString(Applicazione & "") & "', " &
                        TipoLogin & " )"
            SysCommand = New Odbc.OdbcCommand(SQLQuery, DBSys, DBSysTran)

            nRecordAffected = SysCommand.ExecuteNonQuery

            If nRecordAffected <> 1 Then
                Throw New Exception("Error on access update")
            End If


            ' se riesco ad inserirlo nel database lo aggiungo in cache 
            WSCache.SysCache.AccessiMobile.Set(GetType(PWKernel.FunzioniWS.MobileAccess).FullName & "_" & Token,
                New PWKernel.FunzioniWS.MobileAccess With {
                    .Azienda = Azienda,
                    .Gruppo = Gruppo,
                    .Utente = Utente,
                    .Device = Device,
                    .Token = Token,
                    .DataScadenza = dataScadenza,
                    .DataAccesso = currentDateTime,
                    .Applicazione = Applicazione
            },
                DateTimeOffset.UtcNow.AddSeconds(30))

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Aggiorno un accesso sul db
    ''' </summary>
    ''' <param name="OldToken"></param>
    ''' <param name="NewToken"></param>
    ''' <param name="Azienda"></param>
    ''' <param name="Gruppo"></param>
    ''' <returns></returns>
    Public Function AggiornaAccesso(ByRef DBSys As OdbcConnection, ByRef DBSysTran As OdbcTransaction, OldToken As String, NewToken As String, Azienda As String, Gruppo As String) As Boolean
        Try
            Dim dataScadenza = PWKernel.FunzioniWS.MobileAccess.CalcolaDataScadenzaToken(Date.Now)
            Dim currentDateTime As Date = Date.Now

            Dim SQLQuery = "UPDATE pw_accessi_mobile SET " &
                " PWDATA = CURRENT_TIMESTAMP, PWUTENTE = '" & Login.Utente & "', PWPROGRAMMA = '" & Login.ApplicazioneDelTab & "', " &
                "AZIENDA = '" & Utility.ValidateString(Azienda & "") & "', GRUPPO = '" & Utility.ValidateString(Gruppo & "") & "', " &
                "TOKEN = '" & Utility.ValidateString(NewToken & "") & "', DATAACCESSO= '" & currentDateTime.ToSQLDateTime & "' " &
                "WHERE TOKEN = '" & Utility.ValidateString(OldToken & "") & "'"
            Dim SysCommand As OdbcCommand = New OdbcCommand(SQLQuery, DBSys, DBSysTran)
            Dim nRecordAffected As Integer = SysCommand.ExecuteNonQuery
            If nRecordAffected <> 1 Then
                Throw New Exception("Error on access update")
            End If
            TelnoVanWS.WSCache.SysCache.AccessiMobile.Remove(GetType(PWKernel.FunzioniWS.MobileAccess).FullName & "_" & OldToken)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Elimina un accesso partendo da un token da DB
    ''' </summary>
    ''' <param name="Token"></param>
    ''' <returns></returns>
    Public Function EliminaAccesso(ByRef DBSys As OdbcConnection, ByRef DBSysTran As OdbcTransaction, Token As String) As Boolean
        Try
            Dim nRecordAffected As Integer = Utility.DeleteRecord(DBSys, DBSysTran, "pw_accessi_mobile", New System.Collections.Specialized.StringCollection From {"TOKEN='" & Utility.ValidateString(Token) & "'"}, True)
            If nRecordAffected > 1 Then
                Throw New Exception("Error on access deletion")
            End If
            TelnoVanWS.WSCache.SysCache.AccessiMobile.Remove(GetType(PWKernel.FunzioniWS.MobileAccess).FullName & "_" & Token)
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            Return False
        End Try

        Return True
    End Function

#End Region

#Region "SavedList"

    ''' <summary>
    ''' Funzione che torna la configurazione da poter utilizzare per pilotare le PopUp di Ricerca dati tramite webService
    ''' In base al nome della configurazione richiesto
    ''' </summary>
    ''' <param name="Nome"></param>
    ''' <returns></returns>
    Public Function RecuperaConfigurazionePopupApp(Nome As String, ByRef Configurazione As TelnoVanWS.PegasoPortals.ConfigurazionePopUp) As TelnoVan.TelnoVan.stResult
        Dim DBSys1 As New OdbcConnection
        Try
            'Connessione al DB
            DBSys1.ConnectionString = Login.DBString
            DBSys1.Open()

            Dim SQLQuery As String = "SELECT * FROM an_mobile_popup WHERE CODICE = '" & Utility.ValidateString(Nome) & "' "
            Dim DBRows = Utility.GetIEnumerator(DBSys1, SQLQuery)
            If DBRows.MoveNext Then
                Dim Res As New TelnoVanWS.PegasoPortals.ConfigurazionePopUp With {
                    .Nome = DBRows.Current("CODICE"),
                    .FiltriAggiuntivi = New List(Of TelnoVanWS.PegasoPortals.PopUpFiltro)
                }

                SQLQuery = "SELECT * FROM an_mobile_popup_agg WHERE CODICE = '" & Utility.ValidateString(Nome) & "' "
                DBRows = Utility.GetIEnumerator(DBSys1, SQLQuery)

                While DBRows.MoveNext
                    Res.AbilitaFiltriAggiuntivi = True

                    Res.FiltriAggiuntivi.Add(New TelnoVanWS.PegasoPortals.PopUpFiltro With {
                        .NomeCampo = DBRows.Current("NOMECAMPO"),
                        .NomeConfigurazione = DBRows.Current("NOMECONF"),
                        .TipoFiltro = CInt(DBRows.Current("TIPOFILTRO")),
                        .Valore = "",
                        .Valore2 = Nothing,
                        .Opzioni = DBRows.Current("VALORI")
                    })
                End While

                Configurazione = Res

                Return TelnoVan.TelnoVan.stResult.OK
            End If
            DBSys1.Close()
            Return TelnoVan.TelnoVan.stResult.NoData
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService_RecuperaConfigurazionePopupApp")
            Return TelnoVan.TelnoVan.stResult.ErrGenerico
        Finally
            If DBSys1.State <> ConnectionState.Closed Then DBSys1.Close()
        End Try
    End Function


    Public Function RecuperaConfigurazionePopupAppCompleta(Nome As String, ByRef Configurazione As TelnoVanWS.PegasoPortals.ConfigurazionePopUpCompleta) As TelnoVan.TelnoVan.stResult

        Dim DBSys1 As New OdbcConnection
        Try
            'Connessione al DB
            DBSys1.ConnectionString = Login.DBString
            DBSys1.Open()

            Dim SQLQuery As String = "SELECT * FROM an_mobile_popup WHERE CODICE = '" & Utility.ValidateString(Nome) & "' "
            Dim DBRows = Utility.GetIEnumerator(DBSys1, SQLQuery)
            If DBRows.MoveNext Then
                Dim Res As New TelnoVanWS.PegasoPortals.ConfigurazionePopUpCompleta(DBRows.Current)

                SQLQuery = "SELECT * FROM an_mobile_popup_agg WHERE CODICE = '" & Utility.ValidateString(Nome) & "' "
                DBRows = Utility.GetIEnumerator(DBSys1, SQLQuery)

                While DBRows.MoveNext
                    Res.AbilitaFiltriAggiuntivi = True
                    Res.FiltriAggiuntivi.Add(New TelnoVanWS.PegasoPortals.PopUpFiltroCompleta(DBRows.Current))
                End While

                Configurazione = Res

                Return TelnoVan.TelnoVan.stResult.OK
            End If
            DBSys1.Close()
            Return TelnoVan.TelnoVan.stResult.NoData
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService_RecuperaConfigurazionePopupApp")
            Return TelnoVan.TelnoVan.stResult.ErrGenerico
        Finally
            If DBSys1.State <> ConnectionState.Closed Then DBSys1.Close()
        End Try
    End Function

    Public Function GeneraSqlPopUp(Conf As TelnoVanWS.PegasoPortals.ConfigurazionePopUpCompleta, Dati As TelnoVanWS.PegasoPortals.PopUpStatoDati, numRecord As Integer) As String
        Try

            ' cerco la ricerca completa 

            Dim SQLQuery As String = "SELECT "
            SQLQuery += " DISTINCT " + Conf.CampoCodice + " AS COD"
            If (Conf.CampoDescrizione & "").Trim() <> "" Then
                SQLQuery += "," + Conf.CampoDescrizione + " AS DESCR"
            End If
            SQLQuery += " FROM " + Conf.TabellaRiferimento

            Dim where As String = ""
            If Conf.FiltraStato Then
                where += " AND (" + Conf.CampoStato + "='' OR " + Conf.CampoStato + " IS NULL)"
            End If
            If Conf.FiltraDitta Then
                where += " AND (" & Conf.CampoDitta & " IS NULL OR " & Conf.CampoDitta & "='' OR " & Conf.CampoDitta & "='" & Login.Azienda & "')"
            End If

            If (Conf.CampoDescrizione & "").Trim() <> "" Then
                where += " AND ((" + Conf.CampoCodice + " LIKE '%" & Utility.ValidateString(Dati.Query) & "%' OR " + Conf.CampoDescrizione + " LIKE '%" & Utility.ValidateString(Dati.Query) & "%' OR " + "CONCAT(" + Conf.CampoCodice + ",' - '," + Conf.CampoDescrizione + ") LIKE '%" & Utility.ValidateString(Dati.Query) & "%'))"
            Else
                where += " AND (" + Conf.CampoCodice + " LIKE '%" & Utility.ValidateString(Dati.Query) & "%')"
            End If
            If Not String.IsNullOrWhiteSpace(Conf.Condizione) Then
                where += " AND (" & Conf.Condizione & ")"
            End If

            ' filtro FiltriAggiuntivi
            If Conf.AbilitaFiltriAggiuntivi AndAlso Conf.FiltriAggiuntivi IsNot Nothing Then
            End If


            'Generazione sql

            ' start default case
            Dim sortByClause As String = Conf.CampoCodice

            ' TICKET: ACL su filtri con almeno argomenti e aree 
            'Non prevedo cache: in quanto devo per forza considerare l'utente e il contesto.
            '8.4.1.7. ADMIN - RSW - M19 - WebService - Aggiungo un placeholder sulla ricerca web service della popup prj_rapp (rapportini)

            If Conf.Nome = "prj_rapp" Then
                where = " AND (STATO='' OR STATO IS NULL)" +
                        " AND STATOBASE <> " & DBRecordState.Cancelled & " "

                'Accodo subito la condizione generale per tentare di evitare di dover poi controllare se precedentemente è stato inserito il where
                '(visto che è proprio in automatico che questo tab si preimposta WHERE [...]
                where += " AND (((" + Conf.CampoDescrizione + " LIKE '%" & Utility.ValidateString(Dati.Query) & "%')"
                If Not String.IsNullOrWhiteSpace(Conf.Condizione) Then
                    where += " AND (" & Conf.Condizione & ")"
                End If

                Dim funzioni = Utility.GetFunctions("GestioneTicket")
                If Not funzioni.GetFlag("GESTISCITICKET") Then
                    'Controllo su utente immissionione ticket.
                    'Non ha senso tenere l'utente connesso come coinvolto, perché in questo contesto ci interessa il personale, che allarga la visibilità. E l'utente connesso potrebbe non comparire nella lista, travisando la popup.
                    where += " AND ((UTENTEIMMISSIONE='" & Login.Utente & "' OR UTENTICOINVOLTI LIKE '%" & Login.Utente & "%' OR GRUPPOASSEGNATO='" & Login.Gruppo & "')"
                    where += " OR ARGOMENTO IN (SELECT an_ticket_argo.CODICE FROM an_ticket_argo WHERE an_ticket_argo.UTENZEVISUALIZZAALL LIKE '%" & Login.Utente & "%' OR an_ticket_argo.ISARGOGLOBALE = 1 OR an_ticket_argo.UTENZEGESTIONEESCLUSIVA LIKE '%" & Login.Utente & "%')"
                    where += " OR TIPO IN (SELECT an_ticket_tipologia.CODICE FROM an_ticket_tipologia WHERE an_ticket_tipologia.UTENZEVISUALIZZAALL LIKE '%" & Login.Utente & "%' OR an_ticket_tipologia.ISTIPOGLOBALE = 1 OR an_ticket_tipologia.UTENZEGESTIONEESCLUSIVA LIKE '%" & Login.Utente & "%')"
                    where += ")"
                End If

                where += "  AND ARGOMENTO NOT IN (SELECT an_ticket_argo.CODICE FROM an_ticket_argo WHERE an_ticket_argo.ESCLUDIDARAPPORTINI = 1 OR (an_ticket_argo.UTENZEGESTIONEESCLUSIVA NOT LIKE '' AND an_ticket_argo.UTENZEGESTIONEESCLUSIVA NOT LIKE '%" & Login.Utente & "%')) "
                where += " AND TIPO NOT IN (SELECT an_ticket_tipologia.CODICE FROM an_ticket_tipologia WHERE an_ticket_tipologia.ESCLUDIDARAPPORTINI = 1 OR (an_ticket_tipologia.UTENZEGESTIONEESCLUSIVA NOT LIKE '' AND an_ticket_tipologia.UTENZEGESTIONEESCLUSIVA NOT LIKE '%" & Login.Utente & "%')) "
                where += ")"

                ' Gestione della query legata ai filtri aggiuntivi
                If Dati.Filtri IsNot Nothing Then
                    ' Cerco i filtri all'interno della richiesta
                    Dim Filtro = Dati.Filtri.FirstOrDefault(Function(F) F.NomeCampo = "PRJ_RAPP")
                    If Filtro IsNot Nothing Then
                        ' Preparazione controllo
                        Dim aValues As String() = Filtro.Valore.Split(",")
                        Dim iValues = aValues.Select(Function(v As String) As Integer?
                                                         Dim i As Integer
                                                         If Integer.TryParse(v, i) Then Return i
                                                         Return Nothing
                                                     End Function).Where(Function(V) V.HasValue)
                        ' Aggiungi la condizione
                        If iValues.Count > 0 Then
                            where += " OR CHIAVE IN (" & iValues.Concat(",") & ")"
                        End If
                    End If
                End If

                where += ")"
                sortByClause = " CHIAVE DESC"
            End If

            ' end custom case

            If where <> "" Then
                SQLQuery += " WHERE "
                If where.StartsWith(" AND ") Then
                    where = where.Remove(0, 5)
                End If
                SQLQuery += where
            End If
            SQLQuery += " ORDER BY " + sortByClause
            SQLQuery += Utility.SQL_Paginate(0, Math.Max(1, numRecord))
            Return SQLQuery

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return Nothing

        End Try
    End Function


#End Region

End Class
