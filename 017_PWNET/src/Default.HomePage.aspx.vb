' Builds the application's main shell page from the login structure kept in Session("PWLOGIN").
' Page_Load drives everything: ResetSession rebuilds that structure from application settings
' whenever the SESSIONIINIZIALIZZATE flag is not "true". The page then does one of three things:
' it writes a one-time popup-blocker check and ends the response, redirects to an update page, or
' assembles the page. Assembly links every stylesheet and script file on disk and adds the popup,
' loading and message containers. A logged-in user gets a header plus a row of tab iframes, with
' the first tab's session created before the header script runs; anyone else gets the login form
' loaded into the popup container.
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI

Partial Public Class PWNETHomePage
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Built at the start of every load and used by every catch block for logging, and by
    ''' ResetSession for decryption.
    ''' </summary>
    Dim Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Filled on each load from the dictionary folder for the session's language.
    ''' </summary>
    Dim Language As Dictionary(Of String, String)

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        ' A fixed control ID for the page itself.
        Me.ID = "HomePage"
    End Sub
    ''' <summary>
    ''' Se il login viene fatto attraverso la pagina login.aspx vengono settata la struttura
    ''' login prendendo le impostazioni da web.config
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            ' This comes before ResetSession because the reset needs Utility, even when the
            ' session does not yet hold a login structure.
            Utility = New TelnoVan.TelnoVan(CType(Session("PWLOGIN"), TelnoVan.TelnoVan.StrutturaLogin))
            ' Clearing the flag makes the next check call ResetSession, which throws away the
            ' whole login structure and the tab histories.
            If Request("logout") & "" = "true" Then Session("SESSIONIINIZIALIZZATE") = Nothing

            ' Anything other than the exact string "true", including a missing value, triggers a
            ' reset.
            If Session("SESSIONIINIZIALIZZATE") Is Nothing OrElse Session("SESSIONIINIZIALIZZATE") & "" <> "true" Then ResetSession()

            ' Right after a reset Lingua is "en", so the English dictionary is loaded until the
            ' login sets another language.
            Language = Utility.GetDictionary(Session("PWLOGIN").Lingua, Server.MapPath("Dictionary"), "dictionary")

            ' PWWINDOW comes from the WINDOW setting at reset. Because it is set to "caricata" in
            ' both branches, the popup check runs at most once per reset.
            If Session("PWWINDOW") = "true" Then
                'Controlla se il popup block è disabilitato, se NCT prova ad aprire una finestra di popup.
                'Se il popup funziona fa un redirect su default.aspx altrimenti carica la windows.html

                Session("PWWINDOW") = "caricata"
                ' The script opens a 1x1 window and closes it again; if the open call returns
                ' nothing, the browser is treated as blocking popups.
                Response.Write("<script>var popupblock = false;")
                Response.Write("var test = window.open('','','width=1,height=1');")
                Response.Write("if (!test) popupblock = true; else test.close();")
                ' If popups work, HomePage.aspx is opened in a chrome-less window and the current
                ' window then tries to close itself.
                Response.Write("if (!popupblock){javascript:window.open('HomePage.aspx','','dialog=yes,titlebar=no,toolbar=no,status=no,menubar=no,location=no;');")
                Response.Write("window.open('','_parent',''); ")
                Response.Write("window.opener = 'x';")
                Response.Write("window.close();}")
                Response.Write("else")
                ' If popups are blocked, the browser is sent to the static blocked-popup page
                ' instead.
                Response.Write("{window.location.href='popupBlock.html';}")
                Response.Write("</script>")
                ' Response.End raises ThreadAbortException, which the first catch swallows; Exit
                ' Sub is never reached at runtime.
                Response.End()
                Exit Sub

            Else
                Session("PWWINDOW") = "caricata"
            End If

            ' When this marker file exists in the instant-messages folder, the page becomes only a
            ' redirect to systemUpdate.html. No styles, scripts or layout are added.
            If System.IO.File.Exists(Session("PWLOGIN").MessaggiIstantaneiPath & "\EXITAGGINCORSO") Then
                Dim js As New Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
                js.InnerHtml = "window.location.href='systemUpdate.html';"

                Me.Controls.Add(js)

                Exit Sub
            End If
            ' Styles and scripts are linked before any of the containers whose inline scripts call
            ' their functions.
            LoadStyle()
            LoadScript()

            Dim functionsPWeb As New PWKernel.FunzioniPegasoWeb(Nothing)
            Dim risultatoConvalidation As PWKernel.FunzioniPegasoWeb.ConvalidationApplication = _
                functionsPWeb.ConvalidateSerialKey(Session("PWLOGIN"), "pwnet")
            ' An invalid key does not stop the load: the returned HTML is shown in ContainerHome
            ' and the rest of the page is still built.
            If risultatoConvalidation.IsValid <> PWKernel.FunzioniPegasoWeb.resultConvalidation.valid Then
                ContainerHome.Controls.Add(risultatoConvalidation.HtmlResul)
            End If

            ' This must run before the login branch below, whose AjaxExecute call targets
            ' PWNETPopUpContainer.
            GeneraContainerPopUpPWNET()
            GeneraLoading()
            ' Tells the browser and proxies not to cache the shell, so every visit reruns this
            ' logic.
            Response.Cache.SetCacheability(HttpCacheability.NoCache)

            ' A fresh reset leaves IDLogin as "", so any user not yet logged in goes to the else
            ' branch and sees the login form.
            If Session("PWLOGIN").IDLogin IsNot Nothing AndAlso Session("PWLOGIN").IDLogin <> "" Then
                'MOSTRO INTERFACCIA PER NAVIGARE

                If (Session("PWLOGIN").CultureInfo & "").trim <> "" Then
                    ' CreateSpecificCulture turns a neutral name into a specific culture, for
                    ' example "it" into "it-IT". An unknown name throws, and the outer catch then
                    ' logs it and skips the rest of the layout.
                    System.Threading.Thread.CurrentThread.CurrentCulture = _
                        System.Globalization.CultureInfo.CreateSpecificCulture((Session("PWLOGIN").CultureInfo & "").trim)
                End If

                'CREO TABELLA IN CUI APPLICARE LO STILE DA MODIFICARE POI CON CSS
                Dim t As New Web.UI.WebControls.Table
                t.CellPadding = 0
                t.CellSpacing = 0
                t.Width = Web.UI.WebControls.Unit.Percentage(100)
                t.Height = Web.UI.WebControls.Unit.Percentage(100)

                Dim r As New Web.UI.WebControls.TableRow
                r.Width = Web.UI.WebControls.Unit.Percentage(100)

                Dim c As New Web.UI.WebControls.TableCell
                c.Width = Web.UI.WebControls.Unit.Percentage(100)

                Dim div As New Web.UI.HtmlControls.HtmlGenericControl("Div")
                div.Attributes.Add("width", "100%")
                ' This is the header placeholder that the header script fills in.
                div.ID = "Div_HeaderBrowser"
                c.Controls.Add(div)

                Dim scriptAggiornaHeaderBrowser As New Web.UI.HtmlControls.HtmlGenericControl("script")
                scriptAggiornaHeaderBrowser.ID = "ScriptAggiornamentoHeader"

                ' The start application that the login sends (pwazione=caricaapplicazioni) opens in
                ' the first tab; DESKTOP, the start of every other user, is the desktop.
                Dim AppAvvio As String = If(Request("pwazione") & "" = "caricaapplicazioni" AndAlso (Request("app") & "").ToUpper <> "DESKTOP", Request("app") & "", "")
                ' Example: page=abc or a missing page fails TryParse and gives 1; page=3 gives 3.
                Dim PaginaAvvio As Integer
                If Not Integer.TryParse(Request("page") & "", PaginaAvvio) Then PaginaAvvio = 1
                ' This must run before the header script, because that script starts from the
                ' first tab created here.
                InizializzaSessioni(If(AppAvvio = "", "desktop", AppAvvio), PaginaAvvio)

                ' Company and group are concatenated straight into JavaScript string literals.
                scriptAggiornaHeaderBrowser.InnerHtml = "AggiornamentoHeader('inizializzatab','','','','','','" & Session("PWLOGIN").Azienda & "','" & Session("PWLOGIN").Gruppo & "');"

                Form.Controls.Add(scriptAggiornaHeaderBrowser)

                r.Cells.Add(c)
                t.Rows.Add(r)

                r = New Web.UI.WebControls.TableRow
                c = New Web.UI.WebControls.TableCell
                c.Width = Web.UI.WebControls.Unit.Percentage(100)
                ' The bound is inclusive, so NumeroMaxTab = 4 gives five iframes, Browser_Div_0 to
                ' Browser_Div_4.
                For x As Integer = 0 To Session("PWLOGIN").NumeroMaxTab
                    Dim Browser As New Web.UI.HtmlControls.HtmlGenericControl("iframe")
                    Browser.ID = "Browser_Div_" & x
                    Browser.Attributes.Add("scrolling", "auto")
                    Browser.Attributes.Add("frameborder", "0")
                    Browser.Attributes.Add("marginwidth", "0")
                    Browser.Attributes.Add("marginheight", "0")
                    Dim script As New Web.UI.HtmlControls.HtmlGenericControl("Script")
                    ' Each iframe gets its own sizing call, addressed by the same ID built above.
                    script.InnerHtml = "setIframSize('Browser_Div_" & x & "');"
                    Form.Controls.Add(script)
                    If x = 0 Then
                        Dim idLogin As String = "idlogin=" & Session("PWLOGIN").IDLogin
                        ' Example: IDLogin "42" with AppAvvio "ORDINI" and page 2 gives
                        ' default.aspx?idlogin=42&app=ORDINI&page=2. An empty AppAvvio gives just
                        ' default.aspx?idlogin=42.
                        Browser.Attributes.Add("src", "default.aspx?" & idLogin & If(AppAvvio = "", "", "&app=" & HttpUtility.UrlEncode(AppAvvio) & "&page=" & PaginaAvvio))
                    Else
                        ' Only the first tab is visible and loaded; the others stay hidden with no
                        ' source until the client uses them.
                        Browser.Style.Add("display", "none")
                    End If

                    c.Controls.Add(Browser)
                Next

                r.Cells.Add(c)
                t.Rows.Add(r)
                ContainerHome.Controls.Add(t)

                ' Instant-message polling starts only for logged-in users.
                GeneraContainerMessaggiIstantanei()

            Else
                Dim script As New Web.UI.HtmlControls.HtmlGenericControl("Script")
                ' This posts app=login and puts the response in the popup container created
                ' earlier.
                script.InnerHtml = "AjaxExecute('app=login&container=PWNETPopUpContainer','PWNETPopUpContainer','POST');"
                Form.Controls.Add(script)
            End If

        Catch ex As System.Threading.ThreadAbortException
            ' Raised by Response.End after the popup-check script is written; not an error.
        Catch ex As System.Exception
            ' Any other failure is logged and the page renders with whatever controls were already
            ' added.
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub


    Private Sub InizializzaSessioni(ByVal App As String, ByVal Pagina As Integer)
        Try
            Dim FunzioniPegasoWeb As New PWKernel.FunzioniPegasoWeb(Session("PWLOGIN"))
            Dim Configurazione As New TelnoVan.TelnoVan.ApplicationPageConfiguration
            ' A negative return value means no tab was created; that case is turned into an
            ' exception carrying the application name.
            Dim indiceHistory As Integer = FunzioniPegasoWeb.ceaNuovaTabSessionePW(App, Pagina, TelnoVan.TelnoVan.AppType.Browser, Configurazione)
            If indiceHistory < 0 Then Throw New Exception("er_ceaNuovaTabSessionePW_" & App)
        Catch ex As Exception
            ' The failure is only logged, so Page_Load goes on and still points the first iframe
            ' at the requested application.
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub
    Private Sub GeneraContainerMessaggiIstantanei()
        'DIV CHE CONTIENE I MESSAGGI ISTANTANI
        Try
            Dim c As New Web.UI.HtmlControls.HtmlGenericControl("DIV")
            c.ID = "ContainerMessaggiIstantanei"
            c.Attributes.Add("class", "ContainerMessaggiIstantanei")
            c.Style.Add("display", "none")
            ' These containers go into the page's own control collection, not the form, and both
            ' start hidden.
            Me.Controls.Add(c)

            c = New Web.UI.HtmlControls.HtmlGenericControl("DIV")
            c.ID = "ContainerMessaggiIstantanei_Ajax"
            c.Style.Add("display", "none")
            Me.Controls.Add(c)

            Dim s As New Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
            ' The positioning call runs before the checking call. The check receives company
            ' group, user, group and company from the login structure, in that order.
            s.InnerHtml = "PosizionaControllaMessaggiIstantanei('ContainerMessaggiIstantanei');"

            s.InnerHtml &= "ControllaMessaggiIstantanei('ContainerMessaggiIstantanei','" & Session("PWLOGIN").GruppoAzienda & "','" & Session("PWLOGIN").Utente & "','" & Session("PWLOGIN").Gruppo & "','" & Session("PWLOGIN").Azienda & "',false);"
            Me.Controls.Add(s)
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub
    Private Sub GeneraContainerPopUpPWNET()
        Try
            Dim div As New Web.UI.HtmlControls.HtmlGenericControl("DIV")
            div.ID = "PWNETPopUpContainer"
            ' Both containers are empty placeholders that client code fills in; the first is the
            ' login form's target.
            Form.Controls.Add(div)
            div = New Web.UI.HtmlControls.HtmlGenericControl("DIV")
            div.ID = "PWNETPopUpContainer2"
            Form.Controls.Add(div)
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    Public Sub ResetSession()
        Try
            ' The WINDOW setting decides whether the next load runs the popup check (only when it
            ' is "true").
            Session("PWWINDOW") = System.Configuration.ConfigurationManager.AppSettings("WINDOW")

            'Imposta i dati di default
            Dim strutturaLogin As New TelnoVan.TelnoVan.StrutturaLogin
            ' A missing or unrecognised DBTYPE falls through to MySQL.
            Select Case System.Configuration.ConfigurationManager.AppSettings("DBTYPE")
                Case "MYSQL"
                    strutturaLogin.DBType = TelnoVan.TelnoVan.DBType.MySQL
                Case "ORACLE"
                    strutturaLogin.DBType = TelnoVan.TelnoVan.DBType.Oracle
                Case "SQLSERVER"
                    strutturaLogin.DBType = TelnoVan.TelnoVan.DBType.SQLServer
                Case Else
                    strutturaLogin.DBType = TelnoVan.TelnoVan.DBType.MySQL
            End Select
            ' The PWDB setting is stored encrypted and decrypted here into the connection string.
            strutturaLogin.DBString = Utility.DecryptData(System.Configuration.ConfigurationManager.AppSettings("PWDB"))
            strutturaLogin.RootPath = System.Configuration.ConfigurationManager.AppSettings("ROOTPATH")
            ' Keeps everything in the full request URL before its last "/", so the alias is the
            ' folder that contains the page.
            strutturaLogin.AliasWeb = Request.Url.ToString().Substring(0, Request.Url.ToString().LastIndexOf("/"))
            strutturaLogin.Image = System.Configuration.ConfigurationManager.AppSettings("IMAGES")
            strutturaLogin.Storage = System.Configuration.ConfigurationManager.AppSettings("STORAGE")
            strutturaLogin.SMTP = System.Configuration.ConfigurationManager.AppSettings("SMTP")
            strutturaLogin.SMTPUser = System.Configuration.ConfigurationManager.AppSettings("SMTPUSER")
            strutturaLogin.SMTPPassword = System.Configuration.ConfigurationManager.AppSettings("SMTPPASSWORD")
            ' If SMTPPORT is missing, the structure keeps its default port.
            If System.Configuration.ConfigurationManager.AppSettings("SMTPPORT") IsNot Nothing AndAlso _
            System.Configuration.ConfigurationManager.AppSettings("SMTPPORT") IsNot DBNull.Value Then

                strutturaLogin.SMTPPort = System.Configuration.ConfigurationManager.AppSettings("SMTPPORT")
            End If
            If System.Configuration.ConfigurationManager.AppSettings("SMTPSSL") IsNot Nothing AndAlso _
            System.Configuration.ConfigurationManager.AppSettings("SMTPSSL") IsNot DBNull.Value AndAlso _
            CStr(System.Configuration.ConfigurationManager.AppSettings("SMTPSSL") & "").Trim <> "" Then

                ' Boolean.Parse accepts only true or false, in any case. Any other text throws,
                ' the catch logs it and the remaining steps are skipped, so the flag stays unset
                ' and the next load resets again.
                strutturaLogin.SMTPSSL = Boolean.Parse(CStr(System.Configuration.ConfigurationManager.AppSettings("SMTPSSL") & ""))
            End If

            'nuova
            If System.Configuration.ConfigurationManager.AppSettings("MAILSender") IsNot Nothing AndAlso _
            System.Configuration.ConfigurationManager.AppSettings("MAILSender") IsNot DBNull.Value AndAlso _
            CStr(System.Configuration.ConfigurationManager.AppSettings("MAILSender") & "").Trim <> "" Then

                ' MAILSender is copied only when it is non-blank.
                strutturaLogin.MAILSender = System.Configuration.ConfigurationManager.AppSettings("MAILSender")
            End If
            strutturaLogin.IndirizzoVecchiaPWNET = System.Configuration.ConfigurationManager.AppSettings("INDIRIZZOVECCHIAPWNET")
            strutturaLogin.RangeIndirizziInterni = System.Configuration.ConfigurationManager.AppSettings("RANGEINDIRIZZIINTERNI")

            strutturaLogin.TempPath = Server.MapPath("Temp")
            ' This folder is where Page_Load looks for the update marker file.
            strutturaLogin.MessaggiIstantaneiPath = Server.MapPath("MessaggiIstantanei")

            'resettare anche tutte le variabili della struttura login
            strutturaLogin.IDLogin = ""
            strutturaLogin.Utente = ""
            strutturaLogin.Azienda = ""
            strutturaLogin.AliasAzienda = ""
            strutturaLogin.ValutaAzienda = ""
            strutturaLogin.IVAAzienda = ""
            strutturaLogin.Gruppo = ""
            strutturaLogin.GruppoAzienda = ""
            strutturaLogin.DBGlobalString = ""
            strutturaLogin.DBAziendaString = ""
            strutturaLogin.DBAzienda2String = ""
            strutturaLogin.DBArchivioString = ""
            ' "en" is the only non-empty default; Page_Load uses it to pick the dictionary.
            strutturaLogin.Lingua = "en"
            strutturaLogin.EMail = ""
            strutturaLogin.Stampante = ""
            strutturaLogin.TimeOut = 0
            strutturaLogin.Menu = ""
            strutturaLogin.DocPath = ""
            strutturaLogin.ImagePath = ""
            strutturaLogin.TemplatePath = ""
            strutturaLogin.SessionID = ""
            strutturaLogin.ApplicazioneDelTab = ""

            ' The session now holds a brand-new structure, but Utility on this request was still
            ' built from the old one.
            Page.Session("PWLOGIN") = strutturaLogin
            ' Clears the history and index for tab slots 0 to 9.
            For i As Integer = 0 To 9
                Page.Session("PWNAVIGATORHISTORY_" & i) = Nothing
                Page.Session("PWNAVIGATORINDEX_" & i) = Nothing
            Next
            ' The flag is set last, so a failure at any earlier step leaves it unset and the reset
            ' is tried again on the next load.
            Session("SESSIONIINIZIALIZZATE") = "true"
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    Private Sub LoadStyle()
        Dim fileEntries As String()
        Dim fi As System.IO.FileInfo
        Try
            ' Root stylesheets are linked before theme stylesheets, so for equal specificity the
            ' theme rules come later and win. Within a folder, Directory.GetFiles does not
            ' guarantee any order.
            fileEntries = System.IO.Directory.GetFiles(MapPath("style"))
            For i As Integer = 0 To fileEntries.GetUpperBound(0)
                fi = New System.IO.FileInfo(fileEntries(i))
                ' The extension check ignores case, so ".CSS" files are linked too; all other
                ' files are skipped.
                If fi.Extension.ToLower = ".css" Then
                    Dim link As New HtmlControls.HtmlGenericControl("LINK")
                    link.Attributes.Add("type", "text/css")
                    link.Attributes.Add("rel", "stylesheet")
                    link.Attributes.Add("href", "style/" & fi.Name)

                    Header.Controls.Add(link)
                End If
            Next
            ' A missing themes folder throws here and is logged, but the root stylesheets are
            ' already linked.
            fileEntries = System.IO.Directory.GetFiles(MapPath("style/themes"))
            For i As Integer = 0 To fileEntries.GetUpperBound(0)
                fi = New System.IO.FileInfo(fileEntries(i))
                If fi.Extension.ToLower = ".css" Then
                    Dim link As New HtmlControls.HtmlGenericControl("LINK")
                    link.Attributes.Add("type", "text/css")
                    link.Attributes.Add("rel", "stylesheet")
                    link.Attributes.Add("href", "style/themes/" & fi.Name)

                    Header.Controls.Add(link)
                End If
            Next
        Catch ex As Exception
            ' The error is logged and the page renders with only the links added so far.
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub


    Private Sub LoadScript()
        Dim fileEntriesScript() As String
        Dim fi As System.IO.FileInfo
        Try
            ' Every .js file in the Script folder is linked in the head. Inline scripts added
            ' later in Page_Load depend on these, for example AjaxExecute and setIframSize.
            fileEntriesScript = System.IO.Directory.GetFiles(MapPath("Script"))
            For i As Integer = 0 To fileEntriesScript.GetUpperBound(0)
                fi = New System.IO.FileInfo(fileEntriesScript(i))
                ' The extension check ignores case; other files are ignored.
                If fi.Extension.ToLower = ".js" Then
                    Dim js As New HtmlControls.HtmlGenericControl("SCRIPT")
                    js.Attributes.Add("type", "text/javascript")
                    js.Attributes.Add("src", "Script/" & fi.Name)

                    Header.Controls.Add(js)
                End If
            Next
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    Private Sub GeneraLoading()
        Try
            Dim div As New Web.UI.HtmlControls.HtmlGenericControl("DIV")
            div.ID = "ContainerLoading"

            ' The outer div carries the modal overlay class and wraps the loading indicator.
            div.Attributes.Add("class", "Modale")

            Dim divLoading As New Web.UI.HtmlControls.HtmlGenericControl("DIV")
            divLoading.ID = "Loading"

            divLoading.Attributes.Add("class", "Loading")
            ' A non-breaking space keeps the indicator div from rendering empty.
            divLoading.InnerHtml = "&nbsp;"

            div.Controls.Add(divLoading)
            Form.Controls.Add(div)

            Dim js As New Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
            ' The sizing script is added after the div, so both elements already exist when the
            ' browser runs it.
            js.InnerHtml = "ImpostaDimensioniModal();ImpostaDimensioniLoading();"
            Form.Controls.Add(js)
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

End Class
