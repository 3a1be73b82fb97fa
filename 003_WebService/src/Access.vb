' Serves per-call WCF requests for API information and user login. Each request gets a new
' instance whose constructor loads the login settings from the application configuration, builds
' helper objects that share that login structure, sets the thread UI culture from Accept-Language
' and tries to initialise the ObnoNo.Utils single sign-on component. GetApiInfo reports the
' assembly version and, once that component is initialised, its sign-on settings. GetLogin checks
' the Authorization header, validates the credentials, and on success creates a session inside a
' database transaction and returns user, employee and company data.
Imports TelnoVan
Imports TelnoVan.Extensions
Imports PWKernel
Imports PWPasswordManager
Imports TelnoVanWS
Imports TelnoVanWS.Access
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.Net
Imports System.Net.Http.Headers
Imports System.Configuration
Imports System.Data.Odbc

<ServiceBehavior(InstanceContextMode:=InstanceContextMode.PerCall)>
Partial Public Class Access
    Implements TelnoVanWS.Access.IAccess

    ''' <summary>
    ''' Name under which the Log helper records exceptions.
    ''' </summary>
    Const LogUser = "WS_Access"

    Dim Utility As TelnoVan.TelnoVan
    Dim PWLogin As TelnoVan.TelnoVan.StrutturaLogin
    Dim FunzioniPegasoWeb As PWKernel.FunzioniPegasoWeb
    Dim FunzioniWS As PWKernel.FunzioniWS
    Dim PWPassMan As PWPasswordManager.PWPasswordManager
    Dim FunzioniAccessiWS As FunzioniAccessiWS

    ''' <summary>
    ''' Stays Nothing until InizializzaValori runs, so the constructor must not read headers before
    ''' that call.
    ''' </summary>
    Dim ctx As WebOperationContext = Nothing

    Dim Version As String

    Dim ProvataInizializzMSAuth As Boolean

    ''' <summary>
    ''' Defaults to five minutes; the constructor can only raise it, never lower it.
    ''' </summary>
    Dim ScadenzaTokenApprovazione As TimeSpan = TimeSpan.FromMinutes(5)

    Private Sub Log(ex As Exception)
        Utility.LogRecord(ex, LogUser, ex.LogLevel)
    End Sub

    Public Sub New()
        ' TIMEOUTAPPR must be in hh:mm:ss form. For example "00:10:00" raises the value to 10
        ' minutes, while "00:03:00" or an unparsable value leaves it at 5 minutes.
        Dim TimeoutAppr = ConfigurationManager.AppSettings("TIMEOUTAPPR")
        Dim TimeSpTimeoutAppr As New TimeSpan
        If TimeSpan.TryParseExact(TimeoutAppr, "hh\:mm\:ss", Nothing, TimeSpTimeoutAppr) Then
            If TimeSpTimeoutAppr > ScadenzaTokenApprovazione Then ScadenzaTokenApprovazione = TimeSpTimeoutAppr
        End If

        ' Must run before the header lookup below, because it is what assigns ctx.
        InizializzaValori()

        'Find request culture
        Dim opCtx = OperationContext.Current
        Dim cAcceptLang As String = ctx.IncomingRequest.Headers.Get("Accept-Language")

        ' An empty header forces Italian. A header with no usable entry, or with no exactly
        ' matching culture name, leaves the thread culture unchanged.
        If cAcceptLang.IsNotEmpty Then
            ' Picks the entry with the highest quality, and an entry without q counts as 1. For
            ' "en-US,it;q=0.8", en-US (1) beats it (0.8), so a culture named "en-US" is looked up.
            Dim LangHeader = cAcceptLang.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries) _
                        .Select(Function(S) As StringWithQualityHeaderValue
                                    Dim value As StringWithQualityHeaderValue = Nothing
                                    StringWithQualityHeaderValue.TryParse(S, value)
                                    Return value
                                End Function) _
                        .Where(Function(H) H IsNot Nothing) _
                        .OrderByDescending(Function(H) H.Quality.GetValueOrDefault(1)).FirstOrDefault

            If LangHeader IsNot Nothing Then
                ' The match is an exact comparison of culture names, so it is case-sensitive.
                Dim CInfo = System.Globalization.CultureInfo.GetCultures(Globalization.CultureTypes.AllCultures) _
                    .FirstOrDefault(Function(C) C.Name = LangHeader.Value)

                If CInfo IsNot Nothing Then System.Threading.Thread.CurrentThread.CurrentUICulture = CInfo
            End If
        Else
            System.Threading.Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo("it")
        End If

        ' Initialisation is attempted only when ID_INSTALL is configured and the component is not
        ' already initialised. A failure is only logged, so the request still proceeds with single
        ' sign-on reported as disabled.
        If Not ProvataInizializzMSAuth AndAlso
                ConfigurationManager.AppSettings("ID_INSTALL").IsNotEmpty AndAlso
                Not ObnoNo.Utils.Initialized Then
            Try
                ObnoNo.Utils.Init(ConfigurationManager.AppSettings("ID_INSTALL"))
            Catch ex As Exception
                Log(ex)
            End Try

            ' Set whether or not Init succeeded, so this instance does not attempt it again.
            ProvataInizializzMSAuth = True
        End If
    End Sub

    'Inizializzazione classi comuni
    Private Sub InizializzaValori()
        Try
            Version = My.Application.Info.Version.ToString()

            'Istanzio WebOperationContext per poter accedere all'HEADER delle chiamate
            ctx = WebOperationContext.Current
            ' Utility is first built with an empty login so logging is available while the real
            ' settings are loaded.
            PWLogin = New TelnoVan.TelnoVan.StrutturaLogin()
            Utility = New TelnoVan.TelnoVan(PWLogin)
            ' Replaces PWLogin with the configured values. The helpers below are created only
            ' afterwards, so each of them receives the loaded structure.
            PWLogin = Utility.CaricaLoginWebConfig(System.Configuration.ConfigurationManager.AppSettings)
            FunzioniPegasoWeb = New PWKernel.FunzioniPegasoWeb(PWLogin)
            FunzioniWS = New PWKernel.FunzioniWS(PWLogin)
            PWPassMan = New PWPasswordManager.PWPasswordManager(PWLogin)

            ' Rebuilt so Utility also works with the loaded login rather than the empty one.
            Utility = New TelnoVan.TelnoVan(PWLogin)
            FunzioniAccessiWS = New FunzioniAccessiWS(PWLogin)
        Catch ex As Exception
            Utility.LogRecord(ex, PWLogin.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the caller's remote address only if it parses as an IP address. In every other case,
    ''' including a missing context or property, it returns an empty string.
    ''' </summary>
    Friend Shared Function GetRequestIP() As String
        Try
            Dim client As OperationContext = OperationContext.Current
            Dim prop As System.ServiceModel.Channels.MessageProperties = client.IncomingMessageProperties
            Dim endpoint As System.ServiceModel.Channels.RemoteEndpointMessageProperty = DirectCast(prop(System.ServiceModel.Channels.RemoteEndpointMessageProperty.Name), System.ServiceModel.Channels.RemoteEndpointMessageProperty)
            Dim sIP = endpoint.Address

            Dim IP As IPAddress = Nothing
            If IPAddress.TryParse(sIP, IP) Then
                Return endpoint.Address
            Else
                Return ""
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Always returns True, so callers can use it to check that the service answers.
    ''' </summary>
    Public Function testConnection() As Boolean Implements IAccess.testConnection
        Return True
    End Function

    Public Function GetApiInfo() As TelnoVanWS.GetResult(Of TelnoVanWS.Access.ApiInfo) Implements IAccess.GetApiInfo
        Try
            Dim AI As New TelnoVanWS.Access.ApiInfo With {
                .Version = Me.Version
            }

            ' The redirect URI is sent as Nothing when it is empty, and scopes hold only the
            ' AppApi value.
            If ObnoNo.Utils.Initialized Then
                AI.SSOInfo = New TelnoVanWS.Access.SSOInfo With {
                    .Enabled = True,
                    .ClientId = ObnoNo.Utils.MS_Entra_Conf.ClientID,
                    .TenantId = ObnoNo.Utils.MS_Entra_Conf.TenantId,
                    .Scopes = New List(Of String) From {ObnoNo.Utils.MS_Entra_Conf.AppApi},
                    .RedirectURI = If(ObnoNo.Utils.MS_Entra_Conf.AppRedirectUri.IsEmpty, Nothing, ObnoNo.Utils.MS_Entra_Conf.AppRedirectUri)
                }
            Else
                AI.SSOInfo = New TelnoVanWS.Access.SSOInfo With {
                    .Enabled = False
                }
            End If

            Return New GetResult(Of TelnoVanWS.Access.ApiInfo)(AI, "")
        Catch ex As Exception
            Log(ex)
            ' On failure the result carries no data, only the exception description.
            Return New GetResult(Of TelnoVanWS.Access.ApiInfo)(DirectCast(Nothing, TelnoVanWS.Access.ApiInfo), ex.Description)
        End Try
    End Function

    Public Function GetLogin(ByVal User As String, ByVal Password As String, ByVal Azienda As String) As TelnoVanWS.Access.Login Implements IAccess.GetLogin
        Dim cn As New OdbcConnection
        Dim tr As OdbcTransaction = Nothing
        Try
            ' The request is rejected only when Basic, Bearer and every extra schema all refuse
            ' the header. The 401 status is set before throwing, and the catch below then returns
            ' Nothing.
            Dim sAuthorization = TelnoVanWS.TelnoVanWS.GetDataFromHeaders(ctx, "Authorization")

            'Verifica l'avvenuta autenticazione in base agli schemi accettati dal servizio
            If Not TelnoVanWS.TelnoVanWS.CheckAuthentication(TelnoVanWS.TelnoVanWS.AuthSchema.Basic, sAuthorization) _
                AndAlso Not TelnoVanWS.TelnoVanWS.CheckAuthentication(TelnoVanWS.TelnoVanWS.AuthSchema.Bearer, sAuthorization) _
                AndAlso
                    TelnoVanWS.TelnoVanWS.ExtAuthSchemas.All(Function(aa) Not TelnoVanWS.TelnoVanWS.CheckAuthentication(aa, sAuthorization)) Then
                ctx.OutgoingResponse.StatusCode = HttpStatusCode.Unauthorized

                Throw New Exception("er_CheckAuthentication")
            End If

            cn.ConnectionString = PWLogin.DBString
            cn.Open()

            PWLogin.Username = If(User, "").Trim()
            ' The password is encrypted together with the trimmed username, so Username must be
            ' set first.
            PWLogin.Password = PWPassMan.EncryptPWD(Password, True, PWLogin.Username)
            PWLogin.Azienda = If(Azienda, "").Trim()
            PWLogin.Gruppo = ""
            PWLogin.TipoLogin = TelnoVan.TelnoVan.TipologiaLogin.AltreApp

            Dim EsitoLogin As PWKernel.FunzioniPegasoWeb.EsitoLogin
            Dim LogWS As TelnoVan.TelnoVan.StrutturaLogin = Nothing

            EsitoLogin = FunzioniPegasoWeb.GetLogin(PWLogin, GetRequestIP(), LogWS)

            ' When authentication returns its own login structure, that structure replaces
            ' PWLogin, so the identity fields used below come from it.
            If EsitoLogin <> PWKernel.FunzioniPegasoWeb.EsitoLogin.ErroreGenerico AndAlso LogWS IsNot Nothing Then
                PWLogin = LogWS
            End If

            If EsitoLogin = PWKernel.FunzioniPegasoWeb.EsitoLogin.ErroreGenerico Then
                Throw WSDescException.GenericError("er_GetLogin IP: '{0}' Usern: '{1}' Azienda: '{2}'", GetRequestIP(), User, Azienda)
            End If

            Dim oLogin As New Login
            ' A locked user gets identity data and UserLocked but no session. If neither this
            ' branch nor the next one applies, the empty Login is returned as is.
            If EsitoLogin = PWKernel.FunzioniPegasoWeb.EsitoLogin.UtenteBloccato Then
                oLogin.UserLocked = True
                oLogin.IDLogin = PWLogin.IDLogin
                oLogin.UserDescription = PWLogin.DescrizioneUtente
                oLogin.UserCode = PWLogin.Utente
                oLogin.EmployeeCode = ""
            ElseIf PWLogin.Utente <> "" AndAlso PWLogin.Password <> "" Then
                'Avvio la transazione dell'intera procedura di creazione della sessione
                tr = cn.BeginTransaction

                ' The session is created inside the transaction, and an empty session ID throws,
                ' so the catch rolls it back.
                Dim IDSessione As String = FunzioniPegasoWeb.creaNuovaSessionePW(cn, tr, PWLogin, "PEGASOAPP", TelnoVan.TelnoVan.TipologiaLogin.AltreApp)

                If If(IDSessione, "").Trim() = "" Then
                    Throw New Exception(String.Format("er_CreaNuovaSessionePW_{0}", PWLogin.Utente))
                End If

                ' tr is cleared after commit so the catch block never tries to roll back a
                ' committed transaction.
                tr.Commit()
                tr = Nothing

                oLogin = New Login
                oLogin.IDLogin = PWLogin.IDLogin
                oLogin.UserDescription = PWLogin.DescrizioneUtente
                oLogin.UserCode = PWLogin.Utente
                oLogin.EmployeeCode = ""
                If PWLogin.Lingua <> "" Then
                    oLogin.Language = PWLogin.Lingua
                Else
                    ' EN is the fallback when the login carries no language.
                    oLogin.Language = "EN"
                End If

                Dim coll As ArrayList = FunzioniPegasoWeb.RecuperaElementiLegatiAUtente(cn, "", PWLogin.Utente, PWKernel.FunzioniPegasoWeb.TipoEleCollegato.Operatore)

                If coll Is Nothing Then
                    Throw New Exception(String.Format("er_RecuperaElementiLegatiAUtente_{0}", PWLogin.Utente))
                Else
                    ' Only the first linked operator element becomes the employee code. An empty
                    ' collection leaves it as an empty string.
                    For Each sKey As String In coll
                        oLogin.EmployeeCode = sKey
                        Exit For
                    Next
                End If

                ' Uses the username exactly as received, not the trimmed value.
                oLogin.UserName = User
                oLogin.WebServiceVersion = Version

                If Not GetCompanyList(oLogin) Then Throw New Exception("er_GetCompanyList")

                ' Reader sections and additional options are loaded only when a company was given.
                ' Any False result aborts the login.
                If PWLogin.Azienda <> "" Then
                    If Not EnableReaderSectionByCompany(cn, oLogin) Then Throw New Exception("er_EnableReaderSection")
                    If Not GetAdditionaOptionListByCompany(cn, oLogin) Then Throw New Exception("er_GetAdditionaOptionList")
                End If
            End If

            cn.Close()

            Return oLogin
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            ' The rollback runs before the Finally block closes the connection, which the
            ' transaction needs.
            If tr IsNot Nothing Then tr.Rollback()
            ' Every failure, including a rejected Authorization header, returns Nothing to the
            ' caller.
            Return Nothing
        Finally
            If cn.State <> ConnectionState.Closed Then cn.Close()
        End Try
    End Function

End Class
