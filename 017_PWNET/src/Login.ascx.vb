' Implements an ASP.NET user control that answers four kinds of request, chosen by the "app"
' parameter: the login form and its submission, the forced change of an expired password, polling
' for instant notifications, and polling for process progress. Page_Load builds its helpers from
' the login structure kept in Session("PWLOGIN") and then dispatches to one handler. Each handler
' either adds window controls or adds SCRIPT elements whose JavaScript the client runs. The
' session login structure is the shared state: EseguiLogin, InizializzaSessione and
' ModificaPassword write it, and the form builders read it to decide which fields are locked or
' filled. Buttons post back through AjaxExecute with query strings built here, so control IDs and
' parameter names on both sides must stay in step.
Imports WebWindow
Imports System.Web.UI.WebControls

''' <summary>
''' A new instance handles each request, so the fields below are rebuilt in Page_Load every time;
''' only Session carries login data between postbacks.
''' </summary>
Public Class Login
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Used for logging, dictionary loading and code lookups; EseguiLogin replaces it after a
    ''' session key is obtained so that later log records carry the new login data.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Translation table keyed by text code. Every lookup in this class checks ContainsKey first
    ''' and falls back to the key itself, so a missing translation shows the raw code instead of
    ''' throwing.
    ''' </summary>
    Private Language As Dictionary(Of String, String)
    Private FunzioniPegasoWeb As PWKernel.FunzioniPegasoWeb
    Private PWPassMan As PWPasswordManager.PWPasswordManager
    ''' <summary>
    ''' Set only by EseguiLogin to "er_login" when GetLogin reports neither a normal login nor an
    ''' expired password; GeneraWindowLogin_Table shows it, translated when possible, in the red row
    ''' of the form.
    ''' </summary>
    Private ErrorMessage As String

#Region " Web Form Designer Generated Code "

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        ' The fixed ID feeds ClientID, and the generated script finds elements by ClientID plus
        ' suffixes such as "_User", "_Pwd" or "_ButtonConferma"; changing this ID changes every
        ' one of those element IDs.
        Me.ID = "Login"
    End Sub

#End Region

    ''' <summary>
    ''' Entry point for every request to the control: it loads the helpers and then chooses a
    ''' handler from Request("app"). Appending "" to a request value turns a missing parameter into
    ''' an empty string, so an absent "app" matches no Case and the response stays empty.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Carico l'utility
        Utility = New TelnoVan.TelnoVan(CType(Session("PWLOGIN"), TelnoVan.TelnoVan.StrutturaLogin))
        ' Utility is created before the Try so that the Catch below can always use it for logging.
        Try
            ' The language code is read late-bound from the session object, and the dictionary
            ' files are looked up under the site's "Dictionary" folder.
            Language = Utility.GetDictionary(Session("PWLOGIN").Lingua, Server.MapPath("Dictionary"), "dictionary")
            FunzioniPegasoWeb = New PWKernel.FunzioniPegasoWeb(CType(Session("PWLOGIN"), TelnoVan.TelnoVan.StrutturaLogin))
            PWPassMan = New PWPasswordManager.PWPasswordManager(CType(Session("PWLOGIN"), TelnoVan.TelnoVan.StrutturaLogin))
            ' "login" covers both the login form and the expired password change; the other two
            ' values are polling calls that only emit script.
            Select Case CType(Page.Request("app") & "", String)
                Case "login"
                    'Controllo che l'utente non deve cambiare la password scaduta
                    If CType(Request("azione") & "", String) = "modificapassword" Then
                        'Utente che vuole cambiare la password scaduta
                        Dim Confermato As Boolean = CType(Request("confermato") & "", String) = "true"
                        ' Only the confirm button built in
                        ' GeneraWindowModificaPassword_Tabella_Dati sends confermato=true. A
                        ' request with azione=modificapassword but without that flag just shows
                        ' the empty change form.
                        If Confermato Then
                            'Controllo se i dati inseriti sono corretti
                            Dim Ok As String = ControllaDatiModificaPassword()
                            ' An empty result means every check in ControllaDatiModificaPassword
                            ' passed. Any other result is a text code such as "at_newpassword" or
                            ' "er_pasword" that doubles as a dictionary key.
                            If CType(Ok & "", String) = "" Then
                                ModificaPassword()
                            Else
                                ' The form is rebuilt and the reason is shown in a separate
                                ' InfoWindow. That window has no OK action, so the user stays on
                                ' the change form and can try again.
                                GeneraWindowModificaPassword()
                                GeneraWindowInformazioni(Ok)
                            End If
                        Else
                            'Genero una window chiedendo all'utente se vuole cambiare la password
                            GeneraWindowModificaPassword()
                        End If
                    Else
                        'Utente che vuole fare login al sistema
                        EseguiLogin()
                    End If
                Case "controllamessaggiistantanei"
                    ' Polled call; it emits script for update notices and notifications, or
                    ' nothing.
                    ControllaMessaggiIstantanei()
                Case "controllaavanzamentoprocessi"
                    ' Polled call; it emits script only when a titled progress message is waiting.
                    ControllaAvanzamentoProcessi()
            End Select

        Catch ex As Exception
            ' Every failure is logged and swallowed. The response then holds whatever controls
            ' were added before the exception.
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    ''' <summary>
    ''' Runs a login attempt. It merges request fields with the session structure, calls GetLogin,
    ''' and stores the result in session. When user, password, company and group are all known, it
    ''' either asks for a password change or opens a session and redirects. Otherwise it redraws the
    ''' form, which unlocks the next field. Example: the first submit with only user and password
    ''' fills those two fields, so the form comes back with the company list enabled. A second
    ''' submit with a company locks it and enables the group list.
    ''' </summary>
    Private Sub EseguiLogin()
        Try
            'Recupero i dati inseriti dall'utente o quelli in sessione
            Dim Login As TelnoVan.TelnoVan.StrutturaLogin = CType(Session("PWLOGIN"), TelnoVan.TelnoVan.StrutturaLogin)
            ' The user comes from the request when typed. It falls back to the session only when
            ' the session already holds both user and password, and is blank otherwise. Example:
            ' an empty form on a fresh session gives a blank user, and the gate below redraws the
            ' form.
            If CType(Request("user") & "", String).Trim <> "" Then
                Login.Utente = CType(Request("user") & "", String)
            ElseIf Session("PWLOGIN").Utente <> "" And Session("PWLOGIN").Password <> "" Then
                Login.Utente = Session("PWLOGIN").Utente
            Else
                Login.Utente = ""
            End If
            ' A typed password is trimmed and then encrypted with the user name before GetLogin
            ' sees it. The session password was stored in that encrypted form by earlier passes,
            ' here and in ModificaPassword, so it is reused without encrypting it again.
            If CType(Request("pass") & "", String).Trim <> "" Then
                Login.Password = PWPassMan.EncryptPWD(CType(Request("pass") & "", String).Trim, True, Login.Utente)
            ElseIf Session("PWLOGIN").Utente <> "" And Session("PWLOGIN").Password <> "" Then
                Login.Password = Session("PWLOGIN").Password
            Else
                Login.Password = ""
            End If
            ' Company and group have no session fallback: they always come from the request. When
            ' they are empty, GetLogin runs without them and the four-field gate below sends the
            ' user back to the form.
            Login.Azienda = CType(Request("company") & "", String)
            Login.Gruppo = CType(Request("group") & "", String)

            'Carico la struttura di login
            Dim ModificaPwd As Boolean = False
            ' Username is set only when a user name was typed in this request. On later passes it
            ' keeps what the session structure already holds.
            If CType(Request("user") & "", String).Trim <> "" Then Login.Username = Login.Utente
            Login.TipoLogin = TelnoVan.TelnoVan.TipologiaLogin.VS
            Dim Risultato As TelnoVan.TelnoVan.StrutturaLogin = Nothing
            ' GetLogin fills Risultato through its third argument. Its outcome decides between a
            ' normal login, a forced password change, or the "er_login" message.
            Dim Esito As PWKernel.FunzioniPegasoWeb.EsitoLogin = FunzioniPegasoWeb.GetLogin(Login, Request.UserHostAddress, Risultato)
            ' An expired password is not treated as a failure, so no error text is set for it and
            ' the change window is shown instead.
            ModificaPwd = Esito = PWKernel.FunzioniPegasoWeb.EsitoLogin.PasswordScaduta
            If Esito <> PWKernel.FunzioniPegasoWeb.EsitoLogin.Normale AndAlso Not ModificaPwd Then ErrorMessage = "er_login"
            ' The session keeps the structure returned by GetLogin when there is one, and
            ' otherwise the one built here. Partly entered values therefore survive into the next
            ' rendering of the form.
            Session("PWLOGIN") = If(Risultato, Login)

            'Eseguo il login solo se ho un App da aprire all'avvio 
            If Session("PWLOGIN").Utente & "" <> "" AndAlso Session("PWLOGIN").Password & "" <> "" AndAlso Session("PWLOGIN").Azienda & "" <> "" AndAlso Session("PWLOGIN").Gruppo & "" <> "" Then
                'L'utente deve cambiare la password
                If ModificaPwd = True Then
                    ' The change form's confirm button posts azione=modificapassword together with
                    ' the current app ("login"), so the next request goes back through Page_Load
                    ' into the change branch.
                    GeneraWindowModificaPassword()
                Else
                    'Inizializzazione della sessione
                    Dim Chiave As String = InizializzaSessione(CType(Session("PWLOGIN"), TelnoVan.TelnoVan.StrutturaLogin))
                    ' An empty key is returned when serial validation gives NonValido, when
                    ' creaNuovaSessionePW returns nothing, or when any exception occurs. Every one
                    ' of these cases ends in the maximum-sessions window.
                    If Chiave <> "" Then
                        'aggiorno il mio oggetto utility x il logrecord
                        Utility = New TelnoVan.TelnoVan(CType(Session("PWLOGIN"), TelnoVan.TelnoVan.StrutturaLogin))

                        ' This helper is built from the local Login. The structure passed to
                        ' RecuperaApplicazioneDiAvvio is the one now stored in session, which may
                        ' be the one GetLogin returned.
                        Dim funzioni As New PWKernel.FunzioniPegasoWeb(Login)
                        Dim appAvvio As PWKernel.FunzioniPegasoWeb.ApplicazioneDiAvvio
                        ' The start application also becomes the tab application.
                        ' VerificaCondizioneMessaggioIstantaneo later reads that tab application
                        ' from the session.
                        appAvvio = funzioni.RecuperaApplicazioneDiAvvio(CType(Session("PWLOGIN"), TelnoVan.TelnoVan.StrutturaLogin))
                        'l'app del tab è uguale a quello di avvio
                        Session("PWLOGIN").ApplicazioneDelTab = appAvvio.Applicazione

                        'carico l'applicazione e creo il nuovo contenitore
                        Dim Script As New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
                        ' The client is sent to HomePage with the start application and page as
                        ' query values, for example
                        ' HomePage.aspx?pwazione=caricaapplicazioni&app=X&page=Y.
                        Script.InnerHtml = "window.location.href='HomePage.aspx?pwazione=caricaapplicazioni&app=" & appAvvio.Applicazione & "&page=" & appAvvio.Pagina & "';"
                        ' The redirect only happens when the client runs this script element from
                        ' the response.
                        Controls.Add(Script)
                    Else
                        'numero max di sessioni raggiunto
                        GeneraWindowNumeroMaxSessioniRaggiunto()
                    End If
                End If
            Else
                'se non sono loggato ed ho premuto il pulsante entra con qualche campo vuoto, rimando alla pagina di login vuota
                GeneraWindowLogin()
            End If

        Catch ex As Exception
            ' A failure here leaves the session with whatever was already stored, and the response
            ' has no window.
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    ''' <summary>
    ''' Builds the login window. Maximise, minimise, move, close and resize are all disabled, so the
    ''' window cannot be dismissed and the user can only submit it. The container that receives it
    ''' comes from the request.
    ''' </summary>
    Private Sub GeneraWindowLogin()
        Try
            Dim Window As New WebWindow.WebWindow(CType(Session("PWLOGIN"), TelnoVan.TelnoVan.StrutturaLogin), "WindowLogin", True, Request("container"))
            Window.Width = 380
            Window.Height = 170
            If Language.ContainsKey("logintitle") Then
                Window.Title = Language("logintitle")
            Else
                Window.Title = "logintitle"
            End If
            Window.Massimizzabile = False
            Window.Minimizzabile = False
            Window.Movibile = False
            Window.Chiudibile = False
            Window.Ridimensionabile = False
            ' The table builder receives the window, adds the form to it, and also registers the
            ' Enter key handler on this control.
            GeneraWindowLogin_Table(Window)

            ' The window is added after its content is complete.
            Me.Controls.Add(Window)

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    ''' <summary>
    ''' Lays out the login form. The outer padded table holds a parameter table. That table has an
    ''' icon cell spanning four rows, four label/spacer/input rows, a red error row and a button
    ''' row. Column widths 30+27+3+40 add up to 100 percent. Which fields are locked depends on what
    ''' the session already holds, and focus goes to the last field that was unlocked.
    ''' </summary>
    Private Sub GeneraWindowLogin_Table(ByRef Window As WebWindow.WebWindow)
        Try
            'Tabella principale che mi incapsula la tabella dei parametri
            Dim PrincipalTable As New Table
            PrincipalTable.CssClass = "PadTable"
            PrincipalTable.Width = Unit.Percentage(100)
            Dim PrincipalRow As New TableRow
            Dim PrincipalCell As New TableCell
            PrincipalCell.CssClass = "PadCell"

            Dim ParamTable As New Table
            ParamTable.CssClass = "WhiteTable"

            Dim ParamTableRow As New TableRow
            Dim ParamTableCell As New TableCell

            ' RowSpan 4 keeps the icon beside the user, password, company and group rows. This is
            ' why those later rows add only three cells each.
            ParamTableCell.RowSpan = 4
            ParamTableCell.Width = Unit.Percentage(30)
            Dim ParamTableHtmlGeneric As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
            ParamTableHtmlGeneric.Attributes.Add("class", "IconDiv userLogin")
            ParamTableCell.Controls.Add(ParamTableHtmlGeneric)

            ParamTableRow.Cells.Add(ParamTableCell)
            ParamTableCell = New TableCell
            ParamTableCell.Width = Unit.Percentage(27)
            ParamTableCell.CssClass = "BoldBlueCell"
            If Language.ContainsKey("user") Then
                ParamTableCell.Text = Language("user")
            Else
                ParamTableCell.Text = "user"
            End If
            ParamTableRow.Cells.Add(ParamTableCell)
            ParamTableCell = New TableCell
            ParamTableCell.Width = Unit.Percentage(3)
            ParamTableCell.Text = "&nbsp;"
            ParamTableRow.Cells.Add(ParamTableCell)
            ParamTableCell = New TableCell
            ParamTableCell.Width = Unit.Percentage(40)
            ParamTableCell.HorizontalAlign = HorizontalAlign.Center
            Dim ParamTextbox As New TextBox
            ParamTextbox.Width = Unit.Percentage(90)
            ' Once the session holds both user and password, the user field is locked, because
            ' only company and group remain to be chosen.
            If CType(Session("PWLOGIN").Utente & "", String) <> "" AndAlso CType(Session("PWLOGIN").Password & "", String) <> "" Then
                ParamTextbox.Enabled = False
                ParamTextbox.CssClass = "InputGray"
            Else
                ParamTextbox.CssClass = "InputWhite"
            End If
            ParamTextbox.ID = "User"
            ' Focus starts on User and moves to Company or Group when those lists are enabled
            ' below. The last assignment wins: with a company already in session, focus ends on
            ' Group.
            Dim AttFocus As String = "User"
            ' The typed user is written back into the field so it survives a failed attempt.
            If CType(Me.Page.Request("user") & "", String) <> "" Then
                ParamTextbox.Text = CType(Me.Page.Request("user") & "", String)
            End If
            ParamTableCell.Controls.Add(ParamTextbox)
            ParamTableRow.Cells.Add(ParamTableCell)
            ParamTable.Rows.Add(ParamTableRow)

            ParamTableRow = New TableRow
            ParamTableCell = New TableCell
            ParamTableCell.CssClass = "BoldBlueCell"
            If Language.ContainsKey("pwd") Then
                ParamTableCell.Text = Language("pwd")
            Else
                ParamTableCell.Text = "pwd"
            End If
            ParamTableRow.Cells.Add(ParamTableCell)
            ParamTableCell = New TableCell
            ParamTableCell.Text = "&nbsp;"
            ParamTableRow.Cells.Add(ParamTableCell)
            ParamTableCell = New TableCell
            ParamTableCell.HorizontalAlign = HorizontalAlign.Center
            ParamTextbox = New TextBox
            ParamTextbox.Width = Unit.Percentage(90)
            If CType(Session("PWLOGIN").Utente & "", String) <> "" AndAlso CType(Session("PWLOGIN").Password & "", String) <> "" Then
                ' ASP.NET does not render the Text of a Password-mode TextBox. The browser
                ' therefore sends an empty pass, and EseguiLogin falls back to the session
                ' password.
                ParamTextbox.Text = Session("PWLOGIN").Password
                ParamTextbox.CssClass = "InputGray"
                ParamTextbox.Enabled = False
            Else
                ParamTextbox.CssClass = "InputWhite"
            End If
            ParamTextbox.TextMode = TextBoxMode.Password
            ParamTextbox.ID = "Pwd"
            ParamTableCell.Controls.Add(ParamTextbox)
            ParamTableRow.Cells.Add(ParamTableCell)
            ParamTable.Rows.Add(ParamTableRow)

            ParamTableRow = New TableRow
            ParamTableCell = New TableCell
            ParamTableCell.CssClass = "BoldBlueCell"
            If Language.ContainsKey("company") Then
                ParamTableCell.Text = Language("company")
            Else
                ParamTableCell.Text = "company"
            End If
            ParamTableRow.Cells.Add(ParamTableCell)
            ParamTableCell = New TableCell
            ParamTableCell.Text = "&nbsp;"
            ParamTableRow.Cells.Add(ParamTableCell)
            ParamTableCell = New TableCell
            ParamTableCell.HorizontalAlign = HorizontalAlign.Center
            Dim ParamDroplist As New DropDownList
            ParamDroplist.ID = "Company"
            ParamDroplist.Width = Unit.Percentage(90)
            ' The company field has three states. With a company in session, it is a single locked
            ' item whose text comes from GetCodeValue on an_aziende. With user and password known
            ' but no company, it is an open list of available companies. Otherwise it is a locked,
            ' empty list.
            If Session("PWLOGIN").Azienda & "" <> "" Then
                ParamDroplist.CssClass = "InputGray"
                Dim ListItem As New ListItem
                ListItem.Value = Session("PWLOGIN").Azienda
                ListItem.Text = Utility.GetCodeValue(Page.Session("PWLOGIN").DBString, "an_aziende", Session("PWLOGIN").Azienda, "CODICE", "DESCRIZIONE", False, Nothing)
                ParamDroplist.Items.Add(ListItem)
                ParamDroplist.SelectedValue = Session("PWLOGIN").Azienda
                ParamDroplist.Enabled = False
            Else
                If CType(Session("PWLOGIN").Utente & "", String) <> "" AndAlso CType(Session("PWLOGIN").Password & "", String) <> "" Then
                    ParamDroplist.CssClass = "InputWhite"
                    'faccio anche il caricamento della lista es. lo uso per il tasto ESCi e mi torna qua nel caso di aziende non valide
                    Dim FunzioniPegasoWeb As New PWKernel.FunzioniPegasoWeb(Nothing)
                    ' The items are read late-bound through key and value members, so the list may
                    ' hold any type that exposes those names.
                    For Each Kvp As Object In FunzioniPegasoWeb.CaricaListaAziendeDisponibili(CType(Session("PWLOGIN"), TelnoVan.TelnoVan.StrutturaLogin))
                        Dim ListItem As New ListItem
                        ListItem.Value = Kvp.key
                        ListItem.Text = Kvp.value
                        ParamDroplist.Items.Add(ListItem)
                    Next
                    ' A requested company must be one of the listed keys. A value outside the list
                    ' is rejected by SelectedValue, and the exception ends the table build in the
                    ' Catch.
                    If CType(Request("company") & "", String) <> "" Then
                        ParamDroplist.SelectedValue = CType(Me.Page.Request("company") & "", String)
                    End If
                    AttFocus = "Company"
                Else
                    ParamDroplist.CssClass = "InputGray"
                    ParamDroplist.Enabled = False
                End If
            End If
            ParamTableCell.Controls.Add(ParamDroplist)
            ParamTableRow.Cells.Add(ParamTableCell)
            ParamTable.Rows.Add(ParamTableRow)

            ParamTableRow = New TableRow
            ParamTableCell = New TableCell
            ParamTableCell.CssClass = "BoldBlueCell"
            If Language.ContainsKey("group") Then
                ParamTableCell.Text = Language("group")
            Else
                ParamTableCell.Text = "group"
            End If
            ParamTableRow.Cells.Add(ParamTableCell)
            ParamTableCell = New TableCell
            ParamTableCell.Text = "&nbsp;"
            ParamTableRow.Cells.Add(ParamTableCell)
            ParamTableCell = New TableCell
            ParamTableCell.HorizontalAlign = HorizontalAlign.Center
            ParamDroplist = New DropDownList
            ParamDroplist.ID = "Group"
            ParamDroplist.Width = Unit.Percentage(90)
            ' Groups are listed only once a company is fixed in session. The list is loaded
            ' through the field helper, which was built from the session login.
            If Session("PWLOGIN").Azienda & "" <> "" Then
                ParamDroplist.CssClass = "InputWhite"
                AttFocus = "Group"
                ParamDroplist.Enabled = True
                For Each Kvp As Object In FunzioniPegasoWeb.CaricaListaGruppiDisponibili(CType(Session("PWLOGIN"), TelnoVan.TelnoVan.StrutturaLogin))
                    Dim ListItem As New ListItem
                    ListItem.Value = Kvp.key
                    ListItem.Text = Kvp.value
                    ParamDroplist.Items.Add(ListItem)
                Next
                If CType(Me.Page.Request("group") & "", String).Trim() <> "" Then
                    ParamDroplist.SelectedValue = CType(Me.Page.Request("group") & "", String)
                End If
            Else
                ParamDroplist.CssClass = "InputGray"
                ParamDroplist.Enabled = False
            End If
            ParamTableCell.Controls.Add(ParamDroplist)
            ParamTableRow.Cells.Add(ParamTableCell)
            ParamTable.Rows.Add(ParamTableRow)

            ParamTableRow = New TableRow
            ParamTableCell = New TableCell
            ParamTableCell.ColumnSpan = 4
            ParamTableCell.HorizontalAlign = HorizontalAlign.Center
            ParamTableCell.CssClass = "BoldRedCell"
            ' On the first visit the error text is empty, so the row stays blank. "er_login" is
            ' replaced by its translation when the dictionary has it.
            If Language.ContainsKey(CType(ErrorMessage & "", String)) Then
                ParamTableCell.Text = Language(CType(ErrorMessage & "", String))
            Else
                ParamTableCell.Text = CType(ErrorMessage & "", String)
            End If
            ParamTableRow.Cells.Add(ParamTableCell)
            ParamTable.Rows.Add(ParamTableRow)

            ParamTableRow = New TableRow
            ParamTableCell = New TableCell
            ParamTableCell.ColumnSpan = 4
            ParamTableCell.HorizontalAlign = HorizontalAlign.Right
            Dim CustomB As New System.Web.UI.HtmlControls.HtmlInputButton
            If Language.ContainsKey("login") Then
                CustomB.Value = Language("login")
            Else
                CustomB.Value = "login"
            End If
            CustomB.ID = "LoginButton"
            CustomB.Attributes.Add("Class", "ButtonBlue")
            ' The string becomes the body of a single-quoted JavaScript literal inside
            ' AjaxExecute('...'). Each "'+ ... +'" piece closes the literal, reads a field value
            ' at click time, and reopens the literal. Example: app=login&user='+
            ' document.getElementById('Login_User').value +'&pass=...
            Dim cmdString As String = "app=login"
            ' The element IDs are ClientID plus the control IDs set above ("User", "Pwd",
            ' "Company", "Group"). Renaming a control means changing the matching line here.
            cmdString &= "&user='+ document.getElementById('" & Me.ClientID & "_User').value +'"
            cmdString &= "&pass='+ document.getElementById('" & Me.ClientID & "_Pwd').value +'"
            cmdString &= "&company='+ document.getElementById('" & Me.ClientID & "_Company').value +'"
            cmdString &= "&group='+ document.getElementById('" & Me.ClientID & "_Group').value +'"

            'Aggiungo il container
            cmdString &= "&container=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container"))
            ' The "Login" key list is deactivated before posting. Its name matches the
            ' KeyboardManager registered below, and the target container and window name are
            ' passed to AjaxExecute.
            CustomB.Attributes.Add("OnClick", "DeActivateActionKeyList('Login');" & "AjaxExecute('" & cmdString & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container")) & "','POST','WindowLogin');")
            ParamTableCell.Controls.Add(CustomB)
            ParamTableRow.Cells.Add(ParamTableCell)
            ParamTable.Rows.Add(ParamTableRow)

            PrincipalCell.Controls.Add(ParamTable)
            PrincipalRow.Cells.Add(PrincipalCell)
            PrincipalTable.Rows.Add(PrincipalRow)
            Window.Controls.Add(PrincipalTable)
            ' The focus target is the full client ID of the field chosen through AttFocus, for
            ' example ClientID & "_Group".
            Window.AttivaFocus = Me.ClientID & "_" & AttFocus

            'ControllooTastiIntestazione
            Dim ListaAzioni As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' Pressing Enter triggers LoginButton, which runs the same AjaxExecute call as a
            ' click.
            ListaAzioni.EnterKey = Me.ClientID & "_LoginButton"
            Dim KeyboardManager As New ControlliGrafici.KeyboardManager(CType(Session("PWLOGIN"), TelnoVan.TelnoVan.StrutturaLogin), ListaAzioni, "Login")
            Me.Controls.Add(KeyboardManager)

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the new session key, or an empty string. When serial validation is NonValido, no
    ''' session is created and the key stays empty. When creation returns an empty key, the
    ''' exception raised is logged and an empty string is returned. Callers treat an empty result as
    ''' "maximum sessions reached".
    ''' </summary>
    Private Function InizializzaSessione(ByVal Login As TelnoVan.TelnoVan.StrutturaLogin) As String
        Try
            Dim Chiave As String = ""

            'Creo una nuova sessione se il login è andato a buon termine 
            Dim FunzioniPegasoWeb As New PWKernel.FunzioniPegasoWeb(Login)
            ' The serial key is checked for "pwnet". Any outcome other than NonValido allows the
            ' session to be created.
            Dim Convalidation As PWKernel.FunzioniPegasoWeb.ConvalidationApplication = FunzioniPegasoWeb.ConvalidateSerialKey(Session("PWLOGIN"), "pwnet")
            If Convalidation.IsValid <> PWKernel.FunzioniPegasoWeb.resultConvalidation.NonValido Then
                Chiave = FunzioniPegasoWeb.creaNuovaSessionePW(Login, PWKernel.FunzioniPegasoWeb.CODICEAPP_PEGASO, Login.TipoLogin)
                If Chiave = "" Then
                    ' The thrown code carries the login's IDLogin. The Catch turns it into a log
                    ' record and an empty return value.
                    Throw New Exception("er_creaNuovaSessionePW_" & Login.IDLogin)
                End If
            End If

            ' The structure is written back to session whether or not a key was obtained, provided
            ' no exception occurred first.
            Session("PWLOGIN") = Login

            Return Chiave

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Warns that the session limit is reached. Both OK and closing the window send the browser to
    ''' homepage.aspx?logout=true, so the user is always logged out.
    ''' </summary>
    Private Sub GeneraWindowNumeroMaxSessioniRaggiunto()
        Try
            Dim Window As New ConfirmWindow(CType(Session("PWLOGIN"), TelnoVan.TelnoVan.StrutturaLogin), "WindowNumeroMaxSessioniRaggiunto")
            Window.Width = 300
            Window.Height = 100
            If Language.ContainsKey("attenzione") Then
                Window.Title = Language("attenzione")
            Else
                Window.Title = "attenzione"
            End If
            Window.Icon = ConfirmWindow.IconType.Icona_Attenzione
            Window.ActionOnOk = "window.location.href='homepage.aspx?logout=true';"
            Window.OnCloseWindow = "window.location.href='homepage.aspx?logout=true';"
            If Language.ContainsKey("numeromaxsessioniraggiunto") Then
                Window.Message = Language("numeromaxsessioniraggiunto")
            Else
                Window.Message = "numeromaxsessioniraggiunto"
            End If
            Me.Controls.Add(Window)

        Catch ex As Exception
            ' Unlike the other handlers, this one logs under the value of Session("PWUSER")
            ' instead of the fixed "PWNET" source.
            Utility.LogRecord(ex, CType(Session("PWUSER"), String))
        End Try
    End Sub

    'funzioni x modificare password
    Private Sub GeneraWindowModificaPassword()
        ' Builds the movable password-change window and registers two keyboard managers:
        ' "windowmodificapassword" maps Enter to the confirm button, and
        ' "toolwindowmodificapassword" has no function keys. Closing the window deactivates both
        ' lists by those same names.
        Try
            Dim Window As New WebWindow.WebWindow(CType(Session("PWLOGIN"), TelnoVan.TelnoVan.StrutturaLogin), "windowmodificapassword", True, Request("container"))
            Window.Width = 450
            Window.Height = 250
            Window.Movibile = True
            If Language.ContainsKey("modificapassword") Then
                Window.Title = Language("modificapassword")
            Else
                Window.Title = "modificapassword"
            End If
            GeneraWindowModificaPassword_Tabella(Window)
            ' The names passed to both deactivation calls must match the KeyboardManager names
            ' registered below.
            Window.OnCloseWindow = "DeActivateActionKeyList('windowmodificapassword');DeActivateFunctionKeyList('toolwindowmodificapassword');"
            Me.Controls.Add(Window)
            'Controllo Tasti Azione
            Dim ListaAzioni As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' Enter triggers ButtonConferma, which posts the change request exactly as a click
            ' would.
            ListaAzioni.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim KeyboardManager As New ControlliGrafici.KeyboardManager(CType(Session("PWLOGIN"), TelnoVan.TelnoVan.StrutturaLogin), ListaAzioni, "windowmodificapassword")
            Me.Controls.Add(KeyboardManager)
            'Creo intercettazione tasti funzione
            Dim KeyboardManager2 As New ControlliGrafici.KeyboardManager(CType(Session("PWLOGIN"), TelnoVan.TelnoVan.StrutturaLogin), CType(Nothing, ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction), "toolwindowmodificapassword")
            ' Registered with a Nothing function-key list, so this manager intercepts function
            ' keys under its name without mapping any of them to an action.
            Me.Controls.Add(KeyboardManager2)

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    ''' <summary>
    ''' Adds the lock header first, then a three-column table whose 20-pixel side cells pad the data
    ''' table placed in the middle cell.
    ''' </summary>
    Private Sub GeneraWindowModificaPassword_Tabella(ByRef Window As WebWindow.WebWindow)
        Try
            GeneraWindowModificaPassword_Tabella_Intestazione(Window)
            Dim PrincipalTable As New Table
            PrincipalTable.Width = Unit.Percentage(100)
            PrincipalTable.HorizontalAlign = HorizontalAlign.Center
            PrincipalTable.CellPadding = 0
            PrincipalTable.CellSpacing = 0
            PrincipalTable.CssClass = "WhiteTable"
            Dim PrincipalRow As New TableRow
            Dim PrincipalCell As New TableCell
            PrincipalCell.Width = Unit.Pixel(20)
            PrincipalCell.Text = "&nbsp;"
            PrincipalRow.Cells.Add(PrincipalCell)
            PrincipalCell = New TableCell
            GeneraWindowModificaPassword_Tabella_Dati(PrincipalCell)
            PrincipalRow.Cells.Add(PrincipalCell)
            PrincipalCell = New TableCell
            PrincipalCell.Width = Unit.Pixel(20)
            PrincipalCell.Text = "&nbsp;"
            PrincipalRow.Cells.Add(PrincipalCell)
            PrincipalTable.Rows.Add(PrincipalRow)
            Window.Controls.Add(PrincipalTable)

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    ''' <summary>
    ''' The header is one row: an 80-pixel lock icon cell and a centred explanation text, translated
    ''' when the dictionary has it.
    ''' </summary>
    Private Sub GeneraWindowModificaPassword_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim PrincipalTable As New Table
            PrincipalTable.CssClass = "WhiteTable"
            PrincipalTable.Width = Unit.Percentage(100)
            PrincipalTable.CellPadding = 2
            PrincipalTable.CellSpacing = 6
            Dim PrincipalRow As New TableRow
            Dim PrincipalCell As New TableCell
            PrincipalCell.Width = Unit.Pixel(80)
            Dim Img As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Img.Attributes.Add("Class", "IconDiv Lock")
            PrincipalCell.Controls.Add(Img)
            PrincipalRow.Cells.Add(PrincipalCell)
            PrincipalCell = New TableCell
            PrincipalCell.CssClass = "BlueCell"
            PrincipalCell.HorizontalAlign = HorizontalAlign.Center
            If Language.ContainsKey("spiegazionemodificapasswordscaduta") Then
                PrincipalCell.Text = Language("spiegazionemodificapasswordscaduta")
            Else
                PrincipalCell.Text = "spiegazionemodificapasswordscaduta"
            End If
            PrincipalRow.Cells.Add(PrincipalCell)
            PrincipalTable.Rows.Add(PrincipalRow)
            Window.Controls.Add(PrincipalTable)

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    ''' <summary>
    ''' Builds the change form. The rows are: old password, new password, a strength bar, a strength
    ''' text row that starts hidden, confirm password, a filler row and the confirm button. The
    ''' button posts all three entries plus the bar's score, and ControllaDatiModificaPassword
    ''' checks them on the server.
    ''' </summary>
    Private Sub GeneraWindowModificaPassword_Tabella_Dati(ByRef CellPrincipale As TableCell)
        Try
            Dim PrincipalTable As New Table
            PrincipalTable.Width = Unit.Percentage(100)
            PrincipalTable.HorizontalAlign = HorizontalAlign.Center
            PrincipalTable.CellPadding = 3
            PrincipalTable.CellSpacing = 3
            PrincipalTable.CssClass = "WhiteTable"
            Dim PrincipalRow As New TableRow
            Dim PrincipalCell As New TableCell
            PrincipalCell.Width = Unit.Percentage(40)
            PrincipalCell.CssClass = "BlueCell"
            If Language.ContainsKey("oldpassword") Then
                PrincipalCell.Text = Language("oldpassword")
            Else
                PrincipalCell.Text = "oldpassword"
            End If
            PrincipalRow.Cells.Add(PrincipalCell)
            PrincipalCell = New TableCell
            PrincipalCell.Width = Unit.Percentage(60)
            Dim TxtBox As New TextBox
            TxtBox.ID = "TextOldPassword"
            TxtBox.TextMode = TextBoxMode.Password
            TxtBox.Width = Unit.Percentage(80)
            TxtBox.CssClass = "InputWhite"
            PrincipalCell.Controls.Add(TxtBox)
            PrincipalRow.Cells.Add(PrincipalCell)
            PrincipalTable.Rows.Add(PrincipalRow)
            PrincipalRow = New TableRow
            PrincipalCell = New TableCell
            PrincipalCell.Width = Unit.Percentage(40)
            PrincipalCell.CssClass = "BlueCell"
            If Language.ContainsKey("newpassword") Then
                PrincipalCell.Text = Language("newpassword")
            Else
                PrincipalCell.Text = "newpassword"
            End If
            PrincipalRow.Cells.Add(PrincipalCell)
            PrincipalCell = New TableCell
            PrincipalCell.Width = Unit.Percentage(60)
            TxtBox = New TextBox
            TxtBox.ID = "TextNewPassword"
            TxtBox.CssClass = "InputWhite"
            TxtBox.TextMode = TextBoxMode.Password
            TxtBox.Width = Unit.Percentage(80)
            ' Builds a JavaScript object literal mapping scores 0 to 3 to labels. Without
            ' translations the result is {0:'scarsa',1:'bassa',2:'media',3:'alta'}.
            Dim Levels As String = "{"
            Levels &= CType(0, Integer) & ":"
            If Language.ContainsKey("scarsa") Then
                Levels &= "'" & Language("scarsa") & "',"
            Else
                Levels &= "'scarsa',"
            End If
            Levels &= CType(1, Integer) & ":"
            If Language.ContainsKey("bassa") Then
                Levels &= "'" & Language("bassa") & "',"
            Else
                Levels &= "'bassa',"
            End If
            Levels &= CType(2, Integer) & ":"
            If Language.ContainsKey("media") Then
                Levels &= "'" & Language("media") & "',"
            Else
                Levels &= "'media',"
            End If
            Levels &= CType(3, Integer) & ":"
            If Language.ContainsKey("alta") Then
                Levels &= "'" & Language("alta") & "',"
            Else
                Levels &= "'alta'"
            End If
            Levels &= "}"
            ' On each key press the client computes a score for the new password and updates the
            ' element with ID ClientID & "_ProgBar" using these labels.
            TxtBox.Attributes.Add("onkeyup", "CalcPwdComplexity(this.value, 0, '" & Me.ClientID & "_ProgBar', " & Levels & ");")
            PrincipalCell.Controls.Add(TxtBox)
            PrincipalRow.Cells.Add(PrincipalCell)
            PrincipalTable.Rows.Add(PrincipalRow)
            PrincipalRow = New TableRow
            PrincipalCell = New TableCell
            PrincipalCell.Text = ""
            PrincipalRow.Cells.Add(PrincipalCell)
            PrincipalCell = New TableCell
            'riga che mi gestisce la barra
            Dim BgDiv As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
            BgDiv.Attributes.Add("class", "ProgressBarBG")
            Dim PasBarDiv As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
            ' The bar's value attribute starts at 0. The confirm button reads it as pwdscore, and
            ' the server compares it with the required complexity and then recomputes the score
            ' itself.
            PasBarDiv.ID = "ProgBar"
            PasBarDiv.Attributes.Add("value", CStr(0))
            BgDiv.Controls.Add(PasBarDiv)
            PrincipalCell.Controls.Add(BgDiv)
            PrincipalRow.Cells.Add(PrincipalCell)
            PrincipalTable.Rows.Add(PrincipalRow)
            PrincipalRow = New TableRow
            ' The text row and text cell IDs are derived from the bar ID ("ProgBar_TextRow",
            ' "ProgBar_Text"). The row starts with display:none.
            PrincipalRow.ID = PasBarDiv.ID & "_TextRow"
            PrincipalRow.Style.Add("display", "none")
            PrincipalCell = New TableCell
            PrincipalCell.Text = ""
            PrincipalRow.Cells.Add(PrincipalCell)
            PrincipalCell = New TableCell
            PrincipalCell.CssClass = "ProgressBarText"
            PrincipalCell.ID = PasBarDiv.ID & "_Text"
            PrincipalCell.Text = ""
            PrincipalRow.Cells.Add(PrincipalCell)
            PrincipalTable.Rows.Add(PrincipalRow)

            'Riga conferma password
            PrincipalRow = New TableRow
            PrincipalCell = New TableCell
            PrincipalCell.Width = Unit.Percentage(40)
            PrincipalCell.CssClass = "BlueCell"
            If Language.ContainsKey("confirmpassword") Then
                PrincipalCell.Text = Language("confirmpassword")
            Else
                PrincipalCell.Text = "confirmpassword"
            End If
            PrincipalRow.Cells.Add(PrincipalCell)
            PrincipalCell = New TableCell
            PrincipalCell.Width = Unit.Percentage(60)
            TxtBox = New TextBox
            TxtBox.ID = "TextConfirmPassword"
            TxtBox.CssClass = "InputWhite"
            TxtBox.TextMode = TextBoxMode.Password
            TxtBox.Width = Unit.Percentage(80)
            PrincipalCell.Controls.Add(TxtBox)
            PrincipalRow.Cells.Add(PrincipalCell)
            PrincipalTable.Rows.Add(PrincipalRow)

            'Riga riempimento
            PrincipalRow = New TableRow
            PrincipalCell = New TableCell
            PrincipalCell.ColumnSpan = 2
            PrincipalCell.Text = "&nbsp;"
            PrincipalRow.Cells.Add(PrincipalCell)
            PrincipalTable.Rows.Add(PrincipalRow)

            'Riga bottone conferma
            PrincipalRow = New TableRow
            PrincipalCell = New TableCell
            PrincipalCell.ColumnSpan = 2
            PrincipalCell.HorizontalAlign = HorizontalAlign.Right
            Dim CustomB As New System.Web.UI.HtmlControls.HtmlInputButton
            CustomB.Attributes.Add("class", "ButtonBlue")
            CustomB.ID = "ButtonConferma"
            If Language.ContainsKey("conferma") Then
                CustomB.Value = Language("conferma")
            Else
                CustomB.Value = "conferma"
            End If

            ' The current app and page are echoed back so the post returns to the same branch of
            ' Page_Load. They are JavaScript-string encoded because they are placed inside the
            ' quoted literal.
            Dim cmdString As String = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("app"))
            cmdString &= "&page=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("page"))
            cmdString &= "&azione=modificapassword"
            cmdString &= "&confermato=true"
            ' Each password is URI-encoded at click time, so characters such as "&" or "=" inside
            ' a password do not split the query string.
            cmdString &= "&oldpassword='+ encodeURIComponent($('" & Me.ClientID & "_TextOldPassword').value)+'"
            cmdString &= "&newpassword='+ encodeURIComponent($('" & Me.ClientID & "_TextNewPassword').value)+'"
            cmdString &= "&confirmpassword='+ encodeURIComponent($('" & Me.ClientID & "_TextConfirmPassword').value)+'"
            cmdString &= "&pwdscore='+ encodeURIComponent($('" & Me.ClientID & "_ProgBar').value)+'"
            cmdString &= "&container=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container"))
            ' The post targets the request's container and names the change window.
            CustomB.Attributes.Add("onclick", "AjaxExecute('" & cmdString & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container")) & "','POST','windowmodificapassword');")
            PrincipalCell.Controls.Add(CustomB)
            PrincipalRow.Cells.Add(PrincipalCell)
            PrincipalTable.Rows.Add(PrincipalRow)

            CellPrincipale.Controls.Add(PrincipalTable)

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    ''' <summary>
    ''' Returns "" when the change may go ahead, otherwise the code of the first failed check. The
    ''' order is: missing old, new or confirm password; new differs from confirm; old equals new;
    ''' wrong old password; score below the required complexity. Example: new "abc1" with confirm
    ''' "abc2" returns "at_password" before the old password is ever verified. The values are
    ''' compared after trimming.
    ''' </summary>
    Private Function ControllaDatiModificaPassword()
        Try
            If CType(Request("oldpassword") & "", String).Trim = "" Then
                Return "at_oldpassword"
            End If
            If CType(Request("newpassword") & "", String).Trim = "" Then
                Return "at_newpassword"
            End If
            If CType(Request("confirmpassword") & "", String).Trim = "" Then
                Return "at_confirmpassword"
            End If
            If CType(Request("newpassword") & "", String).Trim <> CType(Request("confirmpassword") & "", String).Trim Then
                Return "at_password"
            End If
            If CType(Request("oldpassword") & "", String).Trim = CType(Request("newpassword") & "", String).Trim Then
                Return "at_password"
            End If

            'RECUPERO I DATI DELL UTENTE ED I PARAMETRI DI SICUREZZA
            Dim FunzioniPegasoWeb As New PWKernel.FunzioniPegasoWeb(CType(Session("PWLOGIN"), TelnoVan.TelnoVan.StrutturaLogin))
            ' The stored user record is read by the session user name; it supplies the stored
            ' password, the user code and the complexity settings.
            Dim StrutturaUtente As PWKernel.FunzioniPegasoWeb.StrutturaUtente = FunzioniPegasoWeb.RecuperaUtente(Session("PWLOGIN").Utente)
            'Controllo password vecchia 
            If Not PWPassMan.VerifyPWD(CType(Request("oldpassword") & "", String).Trim, StrutturaUtente.Password, StrutturaUtente.Codice) Then
                Return "at_oldpassword"
            End If
            'Controllo complessità della password
            Dim ComplessitaPassword As PWKernel.FunzioniPegasoWeb.Complessita = StrutturaUtente.PassComplex
            ' A user complexity of Default means the company group's setting applies. A group
            ' lookup that returns no code throws, and the Catch turns that into "er_pasword".
            If ComplessitaPassword = PWKernel.FunzioniPegasoWeb.Complessita.[Default] Then
                Dim StrutturaGruppoAzienda As PWKernel.FunzioniPegasoWeb.StrutturaGruppoAzienda = FunzioniPegasoWeb.RecuperaGruppoAzienda(StrutturaUtente.GruppoAziende)
                If CType(StrutturaGruppoAzienda.Codice & "", String).Trim = "" Then
                    Throw New Exception("er_RecuperaGruppoAzienda_" & StrutturaUtente.GruppoAziende)
                Else
                    'Complessita
                    ComplessitaPassword = StrutturaGruppoAzienda.PassComplex
                End If
            End If
            ' There are three ways to fail: no score, a client score below the requirement, or a
            ' server-computed score below it. A non-numeric score makes Integer.Parse throw, which
            ' ends in "er_pasword". Example: required 2, client score 3, server score 1 gives
            ' "at_complessita".
            If CType(Request("pwdscore") & "", String).Trim = "" OrElse (Integer.Parse(CType(Request("pwdscore") & "", String).Trim) < ComplessitaPassword) OrElse TelnoVan.TelnoVan.CalcPwdComplexity(Request("newpassword") & "") < ComplessitaPassword Then
                Return "at_complessita"
            End If

            ' Every check passed; Page_Load then calls ModificaPassword.
            Return ""

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            ' Any exception is reported with this error code, which GeneraWindowInformazioni
            ' classifies as an error because it contains "er_".
            Return "er_pasword"
        End Try
    End Function

    ''' <summary>
    ''' Opens an ODBC connection on DBString and starts a transaction, reads the user within it, and
    ''' then calls ModificaPasswordUtente. On success it commits and stores the new encrypted
    ''' password in session. On failure it rolls back and shows an error. The Finally block closes
    ''' the connection on every path.
    ''' </summary>
    Private Sub ModificaPassword()
        'Creo la connessione
        Dim con As New Odbc.OdbcConnection
        Dim Transaction As Odbc.OdbcTransaction = Nothing

        Try
            con.ConnectionString = Session("PWLOGIN").DBString
            con.Open()
            Transaction = con.BeginTransaction()

            'Modifico la password
            Dim FunzioniPegasoWeb As New PWKernel.FunzioniPegasoWeb(CType(Session("PWLOGIN"), TelnoVan.TelnoVan.StrutturaLogin))
            'RECUPERO I DATI DELL UTENTE ED I PARAMETRI DI SICUREZZA
            Dim StrutturaUtente As PWKernel.FunzioniPegasoWeb.StrutturaUtente = FunzioniPegasoWeb.RecuperaUtente(con, Transaction, Session("PWLOGIN").Utente)

            ' The new password is taken from the request as posted. ModificaPasswordUtente
            ' receives only the user code and this value.
            Dim NuovaPassword As String = Request("newpassword")
            If Not FunzioniPegasoWeb.ModificaPasswordUtente(StrutturaUtente.Codice, NuovaPassword) Then
                Throw New Exception("er_ModificaUtente")
            End If

            ' The commit comes before the session update, so the session changes only after the
            ' database work succeeded.
            Transaction.Commit()
            'Chiudo la connessione
            con.Close()
            'la sessione tiene la nuova password: l'OK della finestra rifà il login con i dati in sessione
            Session("PWLOGIN").Password = PWPassMan.EncryptPWD(NuovaPassword, True, StrutturaUtente.Codice)

            ' On success, the OK button re-posts app, page and container without azione.
            ' EseguiLogin then logs in with the session data.
            GeneraWindowInformazioniPassword("ok_modificapassword")

        Catch ex As Exception
            ' A rollback is needed only when BeginTransaction was reached; a failure while opening
            ' leaves Transaction as Nothing.
            If Not (Transaction Is Nothing) Then Transaction.Rollback()
            GeneraWindowInformazioniPassword("er_modificapassword")
            Utility.LogRecord(ex, "PWNET")
        Finally
            'Chiudo la connessione
            If con.State <> ConnectionState.Closed Then con.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Shows a ConfirmWindow whose icon and title depend on the code: "at_" anywhere in it gives
    ''' attention, otherwise "er_" anywhere gives error, and anything else gives information.
    ''' Example: "er_modificapassword" gives the error icon and "ok_modificapassword" gives
    ''' information. The message is translated when possible.
    ''' </summary>
    Private Sub GeneraWindowInformazioniPassword(ByVal Informazioni As String)
        Try
            Dim TipoInformazioni As String = "informazioni"
            If CType(Informazioni & "", String).ToString.IndexOf("at_") <> -1 Then
                TipoInformazioni = "attenzione"
            ElseIf CType(Informazioni & "", String).ToString.IndexOf("er_") <> -1 Then
                TipoInformazioni = "errore"
            End If

            Dim Window As New ConfirmWindow(CType(Session("PWLOGIN"), TelnoVan.TelnoVan.StrutturaLogin), "WindowInformazioni")
            Window.Width = 300
            Window.Height = 100
            If TipoInformazioni = "informazioni" Then
                Window.Icon = ConfirmWindow.IconType.Icona_Informazione
                If Language.ContainsKey("informazioni") Then
                    Window.Title = Language("informazioni")
                Else
                    Window.Title = "informazioni"
                End If
            ElseIf TipoInformazioni = "attenzione" Then
                Window.Icon = ConfirmWindow.IconType.Icona_Attenzione
                If Language.ContainsKey("attenzione") Then
                    Window.Title = Language("attenzione")
                Else
                    Window.Title = "attenzione"
                End If
            ElseIf TipoInformazioni = "errore" Then
                Window.Icon = ConfirmWindow.IconType.Icona_Errore
                If Language.ContainsKey("errore") Then
                    Window.Title = Language("errore")
                Else
                    Window.Title = "errore"
                End If
            End If
            If Language.ContainsKey(CType(Informazioni & "", String)) Then
                Window.Message &= Language(CType(Informazioni & "", String))
            Else
                Window.Message &= CType(Informazioni & "", String)
            End If

            ' The OK and close actions both re-post the current app, page and container. Only the
            ' OK action also passes the window name to AjaxExecute.
            Dim cmdString As String = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("app"))
            cmdString &= "&page=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("page"))
            cmdString &= "&container=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container"))
            Window.ActionOnOk = "AjaxExecute('" & cmdString & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container")) & "','POST','WindowInformazioni');"
            Window.OnCloseWindow = "AjaxExecute('" & cmdString & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container")) & "','POST');"

            Me.Controls.Add(Window)

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    ''' <summary>
    ''' Same classification and translation as GeneraWindowInformazioniPassword, but it uses an
    ''' InfoWindow with no OK or close actions. It sits beside the re-rendered change form instead
    ''' of sending a new request.
    ''' </summary>
    Private Sub GeneraWindowInformazioni(ByVal Informazioni As String)
        Try
            Dim TipoInformazioni As String = "informazioni"
            If CType(Informazioni & "", String).ToString.IndexOf("at_") <> -1 Then
                TipoInformazioni = "attenzione"
            ElseIf CType(Informazioni & "", String).ToString.IndexOf("er_") <> -1 Then
                TipoInformazioni = "errore"
            End If

            Dim Window As New WebWindow.InfoWindow(CType(Session("PWLOGIN"), TelnoVan.TelnoVan.StrutturaLogin), "WindowInformazioni")
            Window.Width = 300
            Window.Height = 100
            If TipoInformazioni = "informazioni" Then
                Window.Icon = WebWindow.InfoWindow.IconType.Icona_Informazione
                If Language.ContainsKey("informazioni") Then
                    Window.Title = Language("informazioni")
                Else
                    Window.Title = "informazioni"
                End If
            ElseIf TipoInformazioni = "attenzione" Then
                Window.Icon = WebWindow.InfoWindow.IconType.Icona_Attenzione
                If Language.ContainsKey("attenzione") Then
                    Window.Title = Language("attenzione")
                Else
                    Window.Title = "attenzione"
                End If
            ElseIf TipoInformazioni = "errore" Then
                Window.Icon = WebWindow.InfoWindow.IconType.Icona_Errore
                If Language.ContainsKey("errore") Then
                    Window.Title = Language("errore")
                Else
                    Window.Title = "errore"
                End If
            End If
            If Language.ContainsKey(CType(Informazioni & "", String)) Then
                Window.Message &= Language(CType(Informazioni & "", String))
            Else
                Window.Message &= CType(Informazioni & "", String)
            End If
            Me.Controls.Add(Window)

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    ''' <summary>
    ''' Answers the notification poll. After checking that five parameters are present, it looks for
    ''' flag files in the session's MessaggiIstantaneiPath in a fixed order; the first one found
    ''' emits its script and ends the call. Without flags, users other than "servizio" get their
    ''' pending notifications written into the container, and all fetched notifications are marked
    ''' as shown in one transaction on the company database.
    ''' </summary>
    Private Sub ControllaMessaggiIstantanei()
        'Creo la connessione
        Dim con As New Odbc.OdbcConnection
        Dim Transaction As Odbc.OdbcTransaction = Nothing

        Try
            ' Only presence is checked. Of these five values, only containermessaggi is used
            ' further down.
            If CType(Request("containermessaggi") & "", String).Trim = "" _
            OrElse CType(Request("gruppoazienda") & "", String).Trim = "" _
            OrElse CType(Request("utente") & "", String).Trim = "" _
            OrElse CType(Request("gruppo") & "", String).Trim = "" _
            OrElse CType(Request("azienda") & "", String).Trim = "" Then
                Throw New Exception("er_parametri_ControllaMessaggiIstantanei")
            Else
                Dim TipoMessaggio As TelnoVan.TelnoVan.TipoMessaggioIstantaneo
                TipoMessaggio = Nothing

                Dim titolo As String = ""
                Dim desc As String = ""
                Dim DataOra As String = ""
                Dim UtenteMittente As String = ""

                'Controllo la presenza della chiusura di emergenza del programma 
                If IO.File.Exists(Session("PWLOGIN").MessaggiIstantaneiPath & "\EXITAGGINCORSO") Then
                    ' The exit flag has top priority: the client is sent straight to logout and no
                    ' other flag or notification is checked.
                    Dim Script As New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
                    Script.InnerHtml = "window.location.href='homepage.aspx?logout=true';"
                    Me.Controls.Add(Script)
                    ' Returning inside the Try still runs the Finally block. The connection was
                    ' never opened here, so no Close is needed.
                    Return
                End If

                'Controllo la presenza della chiusura di emergenza del programma 
                If IO.File.Exists(Session("PWLOGIN").MessaggiIstantaneiPath & "\AGGIORNAMENTOINCORSO") Then
                    ' An update in progress replaces the header message text with the translated
                    ' notice or the English fallback, and stops here.
                    Dim Script As New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
                    Dim AggIncorso As String = ""
                    If Language.ContainsKey("aggiornmanetoincorso") Then
                        AggIncorso = Language("aggiornmanetoincorso")
                    Else
                        AggIncorso = "ATTENTION!!! SYSTEM UPDATE..."
                    End If
                    ' The text goes into the header's message field through innerText, inside a
                    ' single-quoted script literal.
                    Script.InnerHtml = "$('HeaderBrowser_CampoMessaggio').innerText='" & AggIncorso & "';"
                    Me.Controls.Add(Script)
                    Return
                End If

                'Controllo se c'è un aggiornamento tra 2 minyti
                If IO.File.Exists(Session("PWLOGIN").MessaggiIstantaneiPath & "\TRAPOCOAGGIORNAMENT2") Then
                    ' The two-minute notice is checked before the five-minute one, so when both
                    ' flag files exist, the nearer update is the one announced.
                    Dim Script As New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
                    Dim AggIncorso As String = ""
                    If Language.ContainsKey("trapocoaggiornmaneto2") Then
                        AggIncorso = Language("trapocoaggiornmaneto2")
                    Else
                        AggIncorso = "ATTENTION!! In 2 minutes there will be a system update."
                    End If
                    Script.InnerHtml = "$('HeaderBrowser_CampoMessaggio').innerText='" & AggIncorso & "';"
                    Me.Controls.Add(Script)
                    Return
                End If

                'Controllo se c'è un aggiornamento tra 5 minyti
                If IO.File.Exists(Session("PWLOGIN").MessaggiIstantaneiPath & "\TRAPOCOAGGIORNAMENTO") Then
                    ' Lowest-priority flag; it is reached only when none of the three files above
                    ' exist.
                    Dim Script As New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
                    Dim AggIncorso As String = ""
                    If Language.ContainsKey("trapocoaggiornmaneto") Then
                        AggIncorso = Language("trapocoaggiornmaneto")
                    Else
                        AggIncorso = "ATTENTION!!! In 5 minutes there will be a system update."
                    End If
                    Script.InnerHtml = "$('HeaderBrowser_CampoMessaggio').innerText='" & AggIncorso & "';"
                    Me.Controls.Add(Script)
                    Return
                End If

                ' The comparison trims and lowercases the session user, so " Servizio " also skips
                ' notifications.
                If (Session("PWLOGIN").Utente & "").Trim.ToLower <> "servizio" Then
                    'Apro la connessione
                    con.ConnectionString = Session("PWLOGIN").DBAziendaString
                    ' Notifications live on the company database (DBAziendaString), while the
                    ' password change uses DBString.
                    con.Open()
                    'Dichiaro il transaction
                    Transaction = con.BeginTransaction()

                    'Recupero le notifiche da mostrare
                    Dim notifiche As ArrayList = FunzioniPegasoWeb.RecuperaNotificheDaMostrare(con, Transaction)
                    ' Nothing is treated as a read failure. It throws, so the transaction is
                    ' rolled back and the failure is logged.
                    If notifiche Is Nothing Then
                        Throw New Exception("er_RecuperaNotificheDaMostrare")
                    End If
                    If notifiche.Count > 0 Then
                        Dim Script As New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
                        ' The client has three message slots. Up to two notifications go into
                        ' slots 0 and 1. With more, the first two are shown and slot 2 holds a
                        ' summary. Example: five notifications fill slots 0 and 1, and %NUMERO% in
                        ' the summary becomes 3.
                        If notifiche.Count <= 2 Then
                            'Avverto le solite 2
                            For Indice As Integer = 0 To notifiche.Count - 1
                                ' Title and description go through ValidateString with the
                                ' JavaScript match type before being placed in quotes; the
                                ' container name is JavaScript-string encoded.
                                Script.InnerHtml &= "ControllaMessaggiIstantanei_ScriviMessaggio('" & System.Web.HttpUtility.JavaScriptStringEncode(Request("containermessaggi")) & "'," & Indice & ",'" & Utility.ValidateString((notifiche(Indice).TitoloNotifica & "").Trim, TelnoVan.TelnoVan.MatchType.JavaScript) & "','" & Utility.ValidateString((notifiche(Indice).DescNotifica & "").Trim, TelnoVan.TelnoVan.MatchType.JavaScript) & "');"
                            Next
                        Else
                            For IndiceSuperficie As Integer = 0 To 1
                                Script.InnerHtml &= "ControllaMessaggiIstantanei_ScriviMessaggio('" & System.Web.HttpUtility.JavaScriptStringEncode(Request("containermessaggi")) & "'," & IndiceSuperficie & ",'" & Utility.ValidateString((notifiche(IndiceSuperficie).TitoloNotifica & "").Trim, TelnoVan.TelnoVan.MatchType.JavaScript) & "','" & Utility.ValidateString((notifiche(IndiceSuperficie).DescNotifica & "").Trim, TelnoVan.TelnoVan.MatchType.JavaScript) & "');"
                            Next
                            Dim testo As String = ""
                            If Language.ContainsKey("altrenotifiche") Then
                                testo = Language("altrenotifiche")
                            Else
                                testo = "altrenotifiche"
                            End If
                            ' The summary takes its count by replacing the %NUMERO% placeholder in
                            ' the translated text.
                            testo = CType(testo & "", String).Trim().Replace("%NUMERO%", CStr(notifiche.Count - 2))
                            Script.InnerHtml &= "ControllaMessaggiIstantanei_ScriviMessaggio('" & System.Web.HttpUtility.JavaScriptStringEncode(Request("containermessaggi")) & "'," & 2 & ",'" & CType(testo & "", String).Trim() & "','');"
                        End If
                        Me.Controls.Add(Script)

                        ' Every fetched notification is marked as shown, including those only
                        ' counted in the summary. A failed mark throws, which rolls back all marks
                        ' made in this transaction.
                        For Each Notifica As PWKernel.FunzioniPegasoWeb.Notifica In notifiche
                            'imposto le notifiche mostrate 
                            If Not FunzioniPegasoWeb.ImpostaNotificaMostrata(con, Transaction, Notifica.Chiave, Notifica.ProgrammaOrigine) Then
                                Throw New Exception("er_ImpostaNotificaMostrata_" & Notifica.Chiave & "_" & Notifica.ProgrammaOrigine)
                            End If
                        Next
                    End If

                    ' The commit happens only after every mark succeeded; the connection is then
                    ' closed, and Finally skips closing it again.
                    Transaction.Commit()
                    'Chiudo la connessione
                    con.Close()
                End If

            End If

        Catch ex As Exception
            ' A rollback is needed only when a transaction exists, which is never the case for the
            ' parameter or flag-file paths.
            If Not (Transaction Is Nothing) Then Transaction.Rollback()
            Utility.LogRecord(ex, "PWNET")
        Finally
            'Chiudo la connessione
            If con.State <> ConnectionState.Closed Then con.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when the last comma-separated part of the session's tab application equals
    ''' Condizione. Example: "A,B,C" with "C" gives True, and with "B" gives False. A missing tab
    ''' application makes Split throw, which the Catch turns into False.
    ''' </summary>
    Private Function VerificaCondizioneMessaggioIstantaneo(ByVal Condizione As String) As Boolean
        Try
            Dim StrutturaLogin As TelnoVan.TelnoVan.StrutturaLogin = CType(Session("PWLOGIN"), TelnoVan.TelnoVan.StrutturaLogin)
            Dim StrTab() As String = StrutturaLogin.ApplicazioneDelTab.Split(",")
            ' The last index is Count - 1 of the same split, so a value without commas is compared
            ' as a whole.
            If StrTab(StrutturaLogin.ApplicazioneDelTab.Split(",").Count - 1) = Condizione Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Answers the progress poll. It requires the same five parameters as the notification poll and
    ''' throws the same parameter code when one is missing. It then reads a waiting message through
    ''' Utility, and emits a script call only when both its title and description are non-blank.
    ''' </summary>
    Private Sub ControllaAvanzamentoProcessi()
        Try
            If CType(Request("containeravanzamentoprocessi") & "", String).Trim = "" _
            OrElse CType(Request("gruppoazienda") & "", String).Trim = "" _
            OrElse CType(Request("utente") & "", String).Trim = "" _
            OrElse CType(Request("gruppo") & "", String).Trim = "" _
            OrElse CType(Request("azienda") & "", String).Trim = "" Then
                Throw New Exception("er_parametri_ControllaMessaggiIstantanei")
            Else
                Dim TipoMessaggio As TelnoVan.TelnoVan.TipoMessaggioIstantaneo
                Dim titolo As String = ""
                Dim desc As String = ""
                Dim DataOra As String = ""
                Dim UtenteMittente As String = ""

                ' Utility fills the message type, title, description, timestamp and sender through
                ' the arguments that follow the four identifiers. A False return throws and is
                ' logged.
                Dim ret As Boolean = Utility.RecuperaMessaggioIstantaneo(CType(Request("gruppoazienda"), String), CType(Request("utente"), String), CType(Request("gruppo"), String), CType(Request("azienda"), String), TipoMessaggio, titolo, desc, DataOra, UtenteMittente)
                If Not ret Then
                    Throw New Exception("er_RecuperaMessaggioIstantaneo")
                End If
                ' A message lacking either a title or a description emits no script, so the client
                ' sees no change for that poll.
                If CType(titolo & "", String).Trim() <> "" AndAlso CType(desc & "", String).Trim() <> "" Then
                    'devo passare parametri....
                    Dim Script As New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
                    ' The container, title and description are JavaScript-string encoded because
                    ' each is placed inside a single-quoted argument.
                    Script.InnerHtml = "ControllaAvanzamentoProcessi_ScriviProcesso('" & System.Web.HttpUtility.JavaScriptStringEncode(Request("containeravanzamentoprocessi")) & "','" & System.Web.HttpUtility.JavaScriptStringEncode(titolo) & "','" & System.Web.HttpUtility.JavaScriptStringEncode(desc) & "');"
                    Me.Controls.Add(Script)
                End If
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

End Class
