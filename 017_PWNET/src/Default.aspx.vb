' Serves the entry page: on each load it builds or refreshes the login kept in Session("PWLOGIN"),
' links the stylesheets and scripts found in the site folders, and sets the thread culture and the
' word dictionary. It then checks the serial key and loads the requested application control into
' ContainerDefault. Page_Load fixes the order: CaricaSessionLogin must run first, because every
' later step reads the session login or the Utility built from it. The helper methods log their
' own errors and carry on, but CaricaSessionLogin rethrows, so Page_Load's handler logs the error
' and skips the remaining steps.
Imports System.Data.Odbc
Imports PWKernel.FunzioniPegasoWeb
Imports TelnoVan.TelnoVan
Imports System.IO
Imports System.Web
Imports System.Web.UI.HtmlControls
Imports Libreria = PWKernel.FunzioniPegasoWeb
Imports System.Web.UI.WebControls
Imports System.Web.UI

Partial Class PWNET
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Helper built from the login; it is rebuilt whenever the session login is replaced, so
    ''' logging and lookups see current data.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Filled in Page_Load from the Dictionary folder for the login's language.
    ''' </summary>
    Private Language As Dictionary(Of String, String)
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        Me.ID = "Default"
    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Built before the login is refreshed because CaricaSessionLogin calls Utility.DecryptData
        ' before it creates its own instance, and the Catch below also needs it for logging.
        Utility = New TelnoVan.TelnoVan(DirectCast(Session("PWLOGIN"), TelnoVan.TelnoVan.StrutturaLogin))
        Try

            ' No caching, so every visit runs the session and licence checks again.
            Response.Cache.SetCacheability(HttpCacheability.NoCache)

            ' A missing login is built in full from the configuration and the request; an existing
            ' one is only re-read from the database.
            If Session("PWLOGIN") Is Nothing Then
                CaricaSessionLogin(True)
            Else
                CaricaSessionLogin(False)
            End If

            ' Rebuilt because CaricaSessionLogin has just stored a new login object.
            Utility = New TelnoVan.TelnoVan(DirectCast(Session("PWLOGIN"), TelnoVan.TelnoVan.StrutturaLogin))
            LoadStyle()
            LoadScript()

            ' Without a culture name the thread keeps its default; an unknown name makes
            ' CreateSpecificCulture throw, which is logged below and skips the rest of the load.
            If (Session("PWLOGIN").CultureInfo & "").trim <> "" Then
                System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture(Session("PWLOGIN").CultureInfo)
            End If

            Language = Utility.GetDictionary(Session("PWLOGIN").Lingua,
                                             Server.MapPath("Dictionary"),
                                             "dictionary")

            Dim Libreria As New Libreria(DirectCast(Session("PWLOGIN"), TelnoVan.TelnoVan.StrutturaLogin))
            Dim key As String = "pwnet"
            ' The trimmed app value picks which key is checked, so "?app= sales " checks "sales";
            ' a blank or absent value falls back to "pwnet".
            If Request("app") IsNot Nothing AndAlso String.Concat(Request("app"), "").Trim <> "" Then key = String.Concat(Request("app"), "").Trim

            Dim resultConv = Libreria.ConvalidateSerialKey(Session("PWLOGIN"), key)

            ' Too many users only adds the message; loading still continues.
            If resultConv.IsValid = resultConvalidation.InvalidMaxUserNumber Then
                Me.Controls.Add(resultConv.HtmlResul)
            End If
            ' An expired date adds the message and stops before any application is loaded.
            If resultConv.IsValid = resultConvalidation.InvalidEXPDate Then
                Me.Controls.Add(resultConv.HtmlResul)
                Exit Sub
            End If

            LoadApplication()
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try

    End Sub
    ''' <summary>
    ''' Completo True builds the login from AppSettings and the request; False starts from the
    ''' stored one. In both cases the record is refreshed from the database by SessionID and written
    ''' back to the session only on success.
    ''' </summary>
    Private Sub CaricaSessionLogin(ByVal Completo As Boolean)
        Dim Connx As New OdbcConnection
        Try
            Dim Login As New StrutturaLogin
            If Completo = False Then
                Login = DirectCast(Session("PWLOGIN"), TelnoVan.TelnoVan.StrutturaLogin)
            Else
                Session("PWWINDOW") = System.Configuration.ConfigurationManager.AppSettings("WINDOW")

                ' A missing or unknown DBTYPE falls back to MySQL.
                Select Case System.Configuration.ConfigurationManager.AppSettings("DBTYPE")
                    Case "MYSQL"
                        Login.DBType = DBType.MySqlServer
                    Case "ORACLE"
                        Login.DBType = DBType.Oracle
                    Case "SQLSERVER"
                        Login.DBType = DBType.Sqlserver
                    Case Else
                        Login.DBType = DBType.MySqlServer
                End Select

                Login.DBString = Utility.DecryptData(System.Configuration.ConfigurationManager.AppSettings("PWDB"))
                ' a new session (the tab reopened after the site restarted) has no login yet: its flag stays unset and the licence check below still applies
                If Session("PWLOGIN") IsNot Nothing Then Login.validLicense = Session("PWLOGIN").validLicense
            End If
            Connx.ConnectionString = Login.DBString
            Connx.Open()
            If Completo Then
                Login.RootPath = System.Configuration.ConfigurationManager.AppSettings("ROOTPATH")
                Login.AliasWeb = Request.Url.ToString.Substring(0, Request.Url.ToString.LastIndexOf("/"))
                Login.Image = System.Configuration.ConfigurationManager.AppSettings("IMAGES")
                Login.Storage = System.Configuration.ConfigurationManager.AppSettings("STORAGE")
                Login.SMTP = System.Configuration.ConfigurationManager.AppSettings("SMTP")
                Login.SMTPUser = System.Configuration.ConfigurationManager.AppSettings("SMTPUSER")
                Login.SMTPPassword = System.Configuration.ConfigurationManager.AppSettings("SMTPPASSWORD")
                If Not System.Configuration.ConfigurationManager.AppSettings("SMTPPORT") Is Nothing AndAlso Not System.Configuration.ConfigurationManager.AppSettings("SMTPPORT") Is DBNull.Value Then Login.SMTPPort = System.Configuration.ConfigurationManager.AppSettings("SMTPPORT")
                ' Parsed only when not blank; any value other than true or false makes
                ' Boolean.Parse throw, and the error reaches Page_Load through the rethrow.
                If Not System.Configuration.ConfigurationManager.AppSettings("SMTPSSL") Is Nothing AndAlso Not System.Configuration.ConfigurationManager.AppSettings("SMTPSSL") Is DBNull.Value AndAlso String.Concat(System.Configuration.ConfigurationManager.AppSettings("SMTPSSL"), "").Trim() <> "" Then Login.SMTPSSL = Boolean.Parse(String.Concat(System.Configuration.ConfigurationManager.AppSettings("SMTPSSL"), ""))
                If Not System.Configuration.ConfigurationManager.AppSettings("MailSender") Is Nothing AndAlso Not System.Configuration.ConfigurationManager.AppSettings("MailSender") Is DBNull.Value AndAlso String.Concat(System.Configuration.ConfigurationManager.AppSettings("MailSender"), "").Trim() <> "" Then Login.MAILSender = System.Configuration.ConfigurationManager.AppSettings("MailSender")

                Login.IndirizzoVecchiaPWNET = System.Configuration.ConfigurationManager.AppSettings("INDIRIZZOVECCHIAPWNET")
                Login.RangeIndirizziInterni = System.Configuration.ConfigurationManager.AppSettings("RANGEINDIRIZZIINTERNI")

                Login.TempPath = Server.MapPath("Temp")
                Login.MessaggiIstantaneiPath = Server.MapPath("MessaggiIstantanei")
                Login.IDLogin = String.Concat(Request("idlogin"), "")
                Login.SessionID = String.Concat(Login.IDLogin, "_", CStr(Login.TabSelezionata))
                Login.ApplicazioneDelTab = String.Concat(Request("app"), "")
            End If

            ' Applies in both modes, so a tab number in the request overrides the stored tab and
            ' session id.
            If String.Concat(Request("pwtabbrowser"), "").Trim <> "" Then
                Login.TabSelezionata = Request("pwtabbrowser")
                ' For example, idlogin 42 with pwtabbrowser 3 gives SessionID "42_3".
                Login.SessionID = String.Concat(Login.IDLogin, "_", CStr(Login.TabSelezionata))
            End If
            Utility = New TelnoVan.TelnoVan(Login)
            Dim Libreria As New Libreria(Login)
            ' Login is reassigned to the returned record, so the values set above remain only if
            ' this call carries them over.
            Login = Libreria.RecuperaDatiSessione(Connx, Login.SessionID)

            ' A blank Azienda is taken as a failed lookup; throwing here leaves the previous
            ' session value untouched.
            If String.Concat(Login.Azienda, "").Trim() = "" Then
                Throw New Exception("er_ RecuperaDatiSessione")
            End If
            Connx.Close()
            Session("PWLOGIN") = Login

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Throw

        Finally
            ' Closes the connection when an exception skipped the Close above.
            If Connx.State <> Global.System.Data.ConnectionState.Closed Then Connx.Close()
        End Try
    End Sub
    Private Sub LoadStyle()
        Try
            ' Theme sheets are linked before those in the style folder, so a rule of equal
            ' specificity in the style folder comes later in the header.
            For Each file As String In Directory.GetFiles(MapPath("style/themes"))
                Dim fInfo As New FileInfo(file)
                If fInfo.Extension.ToLower() = ".css" Then
                    Dim css As New HtmlGenericControl("LINK")
                    css.Attributes.Add("type", "text/css")
                    css.Attributes.Add("rel", "stylesheet")
                    css.Attributes.Add("href", "style/themes/" & fInfo.Name)
                    Me.Header.Controls.Add(css)
                End If
            Next

            For Each file As String In Directory.GetFiles(MapPath("style"))
                Dim fInfo As New FileInfo(file)
                If fInfo.Extension.ToLower() = ".css" Then
                    Dim css As New HtmlGenericControl("LINK")
                    css.Attributes.Add("type", "text/css")
                    css.Attributes.Add("rel", "stylesheet")
                    css.Attributes.Add("href", "style/" & fInfo.Name)
                    Me.Header.Controls.Add(css)
                End If
            Next
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub
    Private Sub LoadScript()
        Try
            ' Every .js file in Script gets a header tag; other extensions are ignored.
            For Each file As String In Directory.GetFiles(MapPath("Script"))
                Dim fInfo As New FileInfo(file)
                If fInfo.Extension.ToLower() = ".js" Then
                    Dim script As New HtmlGenericControl("SCRIPT")
                    script.Attributes.Add("type", "text/javascript")
                    script.Attributes.Add("src", "Script/" & fInfo.Name)
                    Me.Header.Controls.Add(script)
                End If
            Next

            ' ContainsKey guards a missing parameter, but a value that is not a boolean throws and
            ' is logged, so neither Google script is added.
            If Session("PWLOGIN").ParametriAziendali.ContainsKey("GOOGLESCRIPT") AndAlso Boolean.Parse(Session("PWLOGIN").ParametriAziendali("GOOGLESCRIPT")) Then
                Dim script As New HtmlGenericControl("SCRIPT")
                script.Attributes.Add("type", "text/javascript")
                script.Attributes.Add("src", "https://www.google.com/jsapi")
                ' The loader is added before the inline call because google.load only exists once
                ' jsapi has run.
                Me.Controls.Add(script)

                script = New HtmlGenericControl("SCRIPT")
                script.Attributes.Add("type", "text/javascript")
                script.InnerHtml = "google.load('visualization', '1', {packages:['orgchart']});"
                Me.Controls.Add(script)
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub
    Private Sub LoadApplication()
        Try

            ' Without an app value the desktop control is shown.
            If String.Concat(Request("app"), "") <> "" Then
                Dim NumeroPagina As Integer
                ' page defaults to 1; a non-numeric value makes Integer.Parse throw, which is
                ' logged and leaves the container empty.
                If Request("page") Is Nothing OrElse Request("page") = "" Then
                    NumeroPagina = 1
                Else
                    NumeroPagina = Integer.Parse(Request("page"))
                End If
                Dim ApplicazionePaginaConfiguration = Utility.GetApplicationPageConfiguration(Request("app"), NumeroPagina)
                ' A blank Applicazione means no configuration was found for this app and page, so
                ' an error label is shown instead of a control.
                If String.Concat(ApplicazionePaginaConfiguration.Applicazione, "").Trim = "" Then
                    Dim labError As New Label
                    labError.CssClass = "LabelBlue"
                    labError.Text = "Error loading application!"
                    ContainerDefault.Controls.Add(labError)
                Else
                    ContainerDefault.Controls.Add(Me.Page.LoadControl(ApplicazionePaginaConfiguration.Ascx))
                End If
            Else
                ContainerDefault.Controls.Add(Me.Page.LoadControl("Desktop.ascx"))
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub
End Class
