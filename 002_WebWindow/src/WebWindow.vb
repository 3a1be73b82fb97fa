' Four server controls that each turn their settings into client-side script during PreRender,
' creating a JavaScript Window object named by the control's ID. InfoWindow and QuestionWindow
' build their own content (icon, message, buttons) in a div and hand that div's client id to
' setContent. LoadingWindow and WebWindow instead show an element whose id the caller passes in.
' Each constructor builds a TelnoVan helper from the login, used for title filtering, dictionary
' lookup and logging. Properties must therefore be set before PreRender, and any exception there
' goes to LogRecord and is not rethrown.
Imports TelnoVan
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports ControlliGrafici

''' <summary>
''' Modal message box: an icon cell and a message cell on one row, and a single Ok button on a
''' second row.
''' </summary>
Public Class InfoWindow
    Inherits System.Web.UI.Control
    ''' <summary>
    ''' Built in the constructor from the login; PreRender uses it to filter the title and to log
    ''' exceptions.
    ''' </summary>
    Dim Utility As TelnoVan.TelnoVan
    Dim Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Width and height have no default here, so unless set they reach the script as 0.
    ''' </summary>
    Dim Larghezza As Integer
    Dim Altezza As Integer
    Dim WindowMessage As String
    ''' <summary>
    ''' Unset, this is Information, the first member (value 0).
    ''' </summary>
    Dim WindowIcon As IconType
    ''' <summary>
    ''' Only six distinct values exist (0 to 5); every later member is an alias of one of them, e.g.
    ''' Attenzione and Attention both equal Warning, so they take the Warning branch in PreRender.
    ''' </summary>
    Enum IconType
        Information
        Warning
        [Error]
        Wait
        Question
        Pegaso
        Icona_Informazione = Information
        Icona_Attenzione = Warning
        Icona_Errore = [Error]
        Informazioni = Information
        Attenzione = Warning
        Attention = Warning
        Errore = [Error]
    End Enum
    Dim TitleText As String
    Dim ChiusuraScript As String
    ''' <summary>
    ''' Raw JavaScript placed at the start of the onClose function body, directly before another
    ''' call; a non-empty value must end with ';' itself, since nothing here adds one.
    ''' </summary>
    Public Property OnCloseWindow As String
        Get
            Return ChiusuraScript
        End Get
        Set(value As String)
            ChiusuraScript = value
        End Set
    End Property
    Public Property Title As String
        Get
            Return TitleText
        End Get
        Set(value As String)
            TitleText = value
        End Set
    End Property
    Public Property Icon As IconType
        Get
            Return WindowIcon
        End Get
        Set(value As IconType)
            WindowIcon = value
        End Set
    End Property
    Public Property Message As String
        Get
            Return WindowMessage
        End Get
        Set(value As String)
            WindowMessage = value
        End Set
    End Property
    Public Property Width As Integer
        Get
            Return Larghezza
        End Get
        Set(value As Integer)
            Larghezza = value
        End Set
    End Property
    Public Property Height As Integer
        Get
            Return Altezza
        End Get
        Set(value As Integer)
            Altezza = value
        End Set
    End Property
    ''' <summary>
    ''' The ID is set first because it names the client window, the Ok button and the Esc binding in
    ''' PreRender.
    ''' </summary>
    Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ID As String)
        Me.ID = ID
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub
    Private Sub WebWindow_Load(sender As Object, e As System.EventArgs) Handles Me.Load

    End Sub

    ''' <summary>
    ''' All markup and script are produced here rather than at Load, so property values set by the
    ''' page up to PreRender are the ones rendered.
    ''' </summary>
    Private Sub InfoWindow_PreRender(sender As Object, e As System.EventArgs) Handles Me.PreRender
        Try
            Dim Div As New HtmlGenericControl("div")
            ' The ID is fixed, so every InfoWindow under the same naming container gets the same
            ' content client id.
            Div.ID = "InfoContainer"
            Dim Tabella As New Table
            Tabella.CssClass = "WindowTable"
            Dim Riga As New TableRow
            Dim Cella As New TableCell
            Cella.Width = 54
            Cella.HorizontalAlign = HorizontalAlign.Center
            Dim divSimbolo As New HtmlGenericControl("div")
            ' Aliases match their base member's case. Case Else catches values outside the enum,
            ' such as an integer 9 cast to IconType, and shows the Information class.
            Select Case Icon
                Case InfoWindow.IconType.Question
                    divSimbolo.Attributes.Add("Class", "Question")
                Case InfoWindow.IconType.Information
                    divSimbolo.Attributes.Add("Class", "Information")
                Case InfoWindow.IconType.Warning
                    divSimbolo.Attributes.Add("Class", "Warning")
                Case InfoWindow.IconType.Error
                    divSimbolo.Attributes.Add("Class", "Error")
                Case InfoWindow.IconType.Wait
                    divSimbolo.Attributes.Add("Class", "Wait")
                Case InfoWindow.IconType.Pegaso
                    divSimbolo.Attributes.Add("Class", "Pegaso")
                Case Else
                    divSimbolo.Attributes.Add("Class", "Information")
            End Select
            Cella.Controls.Add(divSimbolo)
            Riga.Cells.Add(Cella)
            Cella = New TableCell
            Cella.CssClass = "Message"
            ' TableCell.Text is written without HTML encoding, so markup in Message renders as
            ' markup.
            Cella.Text = Message
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)
            Riga = New TableRow
            Cella = New TableCell
            Cella.ColumnSpan = 2
            Cella.HorizontalAlign = HorizontalAlign.Center
            Dim Bottone As New System.Web.UI.HtmlControls.HtmlInputButton
            Bottone.Value = "Ok"
            ' The two context names deactivated here must match those given to the
            ' KeyboardManagers at the end of this method. The window is found via the raw ID
            ' because the script at 138 creates it under that id, not under ClientID.
            Bottone.Attributes.Add("onclick", "DeActivateActionKeyList('windowinformazioni');DeActivateFunctionKeyList('toolwindowinformazioni');$('" & ID & "').win.close();")
            Bottone.ID = ID & "_Ok"
            Bottone.Attributes.Add("class", "ButtonGreen")
            Cella.Controls.Add(Bottone)
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)
            Div.Controls.Add(Tabella)
            ' The div joins the control tree before its ClientID is read below, so that id carries
            ' the naming-container prefix the browser will see.
            Controls.Add(Div)
            Dim Script As New HtmlGenericControl("SCRIPT")
            ' The title goes through ValidateString with AlfaNumerico before being put inside
            ' single quotes. Width 300 and Height 150 give "width:300, height:150,".
            Script.InnerHtml = "var win = new Window('" & ID & "',{title:'" & Utility.ValidateString(TitleText, TelnoVan.TelnoVan.MatchType.AlfaNumerico) & "',recenterAuto: false, " & _
                               " width:" & Me.Width.ToString() & ", height:" & Me.Height.ToString() & ","
            Script.InnerHtml += "minimizable:false,"
            Script.InnerHtml += "maximizable:false,"
            Script.InnerHtml += "resizable:false,"
            Script.InnerHtml += "draggable:false,"
            Script.InnerHtml += "closable:true,"
            ' On close: the caller's script runs first, then the content div is removed, both
            ' keyboard contexts are deactivated and the Esc binding is dropped. A Nothing
            ' OnCloseWindow concatenates as an empty string.
            Script.InnerHtml += "onClose: function() {" & OnCloseWindow & "RemoveAjaxContainerChild('" & Div.ClientID & "');DeActivateActionKeyList('windowinformazioni');DeActivateFunctionKeyList('toolwindowinformazioni');EliminaEscKeyXChiusuraWindow();}});"
            Script.InnerHtml += "win.setContent('" & Div.ClientID & "');"
            Script.InnerHtml += "win.setDestroyOnClose();"
            ' The argument true is what WebWindow passes when it is modal, so this box always
            ' opens modal.
            Script.InnerHtml += "win.showCenter(true);"
            Script.InnerHtml += "Window.keepMultiModalWindow = true;"
            Controls.Add(Script)
            Script = New HtmlGenericControl("SCRIPT")
            ' Registers Esc to close this window; the onClose handler above undoes it with
            ' EliminaEscKeyXChiusuraWindow.
            Script.InnerHtml = "SettaEscKeyXChiusuraWindow('" & ID & "');"
            Controls.Add(Script)

            Dim KeyboardButtonsList As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' The OK button's client id, so Enter presses it. For example, "Main_Info1_Ok" for
            ' ID "Info1" inside the user control "Main". The content div's client id is used above
            ' the same way.
            KeyboardButtonsList.EnterKey = Bottone.ClientID
            ' Registered under "windowinformazioni", the name the Ok button and onClose
            ' deactivate.
            Dim KeyboardManagerAction As New ControlliGrafici.KeyboardManager(Login, KeyboardButtonsList, "windowinformazioni")
            Controls.Add(KeyboardManagerAction)

            ' An empty function-key list under "toolwindowinformazioni", again paired with the
            ' deactivation calls above.
            Dim KeyboardButtonsListFunction As New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction
            Dim KeyboardManagerFunction As New ControlliGrafici.KeyboardManager(Login, KeyboardButtonsListFunction, "toolwindowinformazioni")
            Controls.Add(KeyboardManagerFunction)
        Catch ex As Exception
            ' Controls added before the failure stay in the tree, so the page can render a partial
            ' window.
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub


End Class

''' <summary>
''' Modal Yes/No box; each button closes the window and then runs caller-supplied JavaScript.
''' </summary>
Public Class QuestionWindow
    Inherits System.Web.UI.Control
    Dim Utility As TelnoVan.TelnoVan
    Dim Login As TelnoVan.TelnoVan.StrutturaLogin
    Dim Larghezza As Integer
    Dim Altezza As Integer
    Dim WindowMessage As String
    ''' <summary>
    ''' Defaults to Question, unlike InfoWindow, whose default is Information.
    ''' </summary>
    Dim WindowIcon As IconType = IconType.Question
    ''' <summary>
    ''' The icon's CSS class is the member name itself (via ToString), so each member needs a
    ''' matching style.
    ''' </summary>
    Enum IconType
        Information
        Warning
        [Error]
        Wait
        Question
    End Enum
    ''' <summary>
    ''' Yes/No scripts are appended after the close call in each button's onclick; Nothing appends
    ''' nothing.
    ''' </summary>
    Dim YesJavascript As String
    Dim NoJavascript As String
    Dim TitleText As String
    Dim ChiusuraScript As String
    ''' <summary>
    ''' Inserted as is at the start of onClose, like InfoWindow's, so a non-empty value needs its
    ''' own trailing ';'.
    ''' </summary>
    Public Property OnCloseWindow As String
        Get
            Return ChiusuraScript
        End Get
        Set(value As String)
            ChiusuraScript = value
        End Set
    End Property
    Public Property Title As String
        Get
            Return TitleText
        End Get
        Set(value As String)
            TitleText = value
        End Set
    End Property
    Public Property Icon As IconType
        Get
            Return WindowIcon
        End Get
        Set(value As IconType)
            WindowIcon = value
        End Set
    End Property
    Public Property Message As String
        Get
            Return WindowMessage
        End Get
        Set(value As String)
            WindowMessage = value
        End Set
    End Property
    Public Property ActionOnNo As String
        Get
            Return NoJavascript
        End Get
        Set(value As String)
            NoJavascript = value
        End Set
    End Property
    Public Property ActionOnYes As String
        Get
            Return YesJavascript
        End Get
        Set(value As String)
            YesJavascript = value
        End Set
    End Property
    Public Property Width As Integer
        Get
            Return Larghezza
        End Get
        Set(value As Integer)
            Larghezza = value
        End Set
    End Property
    Public Property Height As Integer
        Get
            Return Altezza
        End Get
        Set(value As Integer)
            Altezza = value
        End Set
    End Property
    Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ID As String)
        Me.ID = ID
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub

    Private Sub WebWindow_Load(sender As Object, e As System.EventArgs) Handles Me.Load

    End Sub
    ''' <summary>
    ''' Same layout as InfoWindow, with two localized buttons and a different keyboard context name
    ''' pair.
    ''' </summary>
    Private Sub QuestionWindow_PreRender(sender As Object, e As System.EventArgs) Handles Me.PreRender
        Try
            ' Labels come from a dictionary chosen by Login.Lingua. MapPath with this relative
            ' path resolves against the current request's folder, so the page's location decides
            ' which folder is read.
            Dim Globalization As Dictionary(Of String, String) = Utility.GetDictionary(Login.Lingua, Page.Server.MapPath("Applications/WebWindow/Dictionary"), "application")

            Dim Div As New HtmlGenericControl("div")
            Div.ID = "ContainerQuestion"
            Dim Tabella As New Table
            Tabella.CssClass = "WindowTable"
            Dim Riga As New TableRow
            Dim Cella As New TableCell
            Cella.Width = 54
            Cella.HorizontalAlign = HorizontalAlign.Center
            Dim divSimbolo As New HtmlGenericControl("div")
            ' A value outside the enum, such as 7 cast to IconType, gives the class "7", because
            ' there is no default branch here.
            divSimbolo.Attributes.Add("Class", Icon.ToString())
            Cella.Controls.Add(divSimbolo)
            Riga.Cells.Add(Cella)
            Cella = New TableCell
            Cella.CssClass = "Message"
            Cella.Text = Message
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)
            Riga = New TableRow
            Cella = New TableCell
            Cella.ColumnSpan = 2
            Cella.HorizontalAlign = HorizontalAlign.Center

            Dim Bottone As New System.Web.UI.HtmlControls.HtmlInputButton
            ' Missing "yes" or "no" keys fall back to the English labels.
            If (Globalization.ContainsKey("yes")) Then
                Bottone.Value = Globalization.Item("yes")
            Else
                Bottone.Value = "Yes"
            End If
            ' The order matters: keyboard contexts are deactivated and the window is closed before
            ' ActionOnYes runs.
            Bottone.Attributes.Add("onclick", "DeActivateActionKeyList('questionwindow');DeActivateFunctionKeyList('toolquestionwindow');$('" & ID & "').win.close();" & ActionOnYes)
            Bottone.ID = ID & "_Ok"
            Bottone.Attributes.Add("class", "ButtonGreen")
            Cella.Controls.Add(Bottone)
            ' The variable is reused; the Yes button is already in the cell, so this creates a
            ' second, independent control.
            Bottone = New System.Web.UI.HtmlControls.HtmlInputButton
            If (Globalization.ContainsKey("no")) Then
                Bottone.Value = Globalization.Item("no")
            Else
                Bottone.Value = "No"
            End If
            Bottone.Attributes.Add("onclick", "DeActivateActionKeyList('questionwindow');DeActivateFunctionKeyList('toolquestionwindow');$('" & ID & "').win.close();" & ActionOnNo)
            Bottone.ID = ID & "_Annulla"
            Bottone.Attributes.Add("class", "ButtonRed")
            Cella.Controls.Add(Bottone)
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)
            Div.Controls.Add(Tabella)
            Controls.Add(Div)
            Dim Script As New HtmlGenericControl("SCRIPT")
            ' The window script is built the same way as InfoWindow's, but uses the
            ' "questionwindow" and "toolquestionwindow" context names.
            Script.InnerHtml = "var win = new Window('" & ID & "',{title:'" & Utility.ValidateString(TitleText, TelnoVan.TelnoVan.MatchType.AlfaNumerico) & "',recenterAuto: false, " & _
                               " width:" & Me.Width.ToString() & ", height:" & Me.Height.ToString() & ","
            Script.InnerHtml += "minimizable:false,"
            Script.InnerHtml += "maximizable:false,"
            Script.InnerHtml += "resizable:false,"
            Script.InnerHtml += "draggable:false,"
            Script.InnerHtml += "closable:true,"
            ' The content div removed on close is ContainerQuestion's client id, read after the
            ' div joined the tree at 315.
            Script.InnerHtml += "onClose: function() {" & OnCloseWindow & "RemoveAjaxContainerChild('" & Div.ClientID & "');DeActivateActionKeyList('questionwindow');DeActivateFunctionKeyList('toolquestionwindow');EliminaEscKeyXChiusuraWindow();}});"
            Script.InnerHtml += "win.setContent('" & Div.ClientID & "');"
            Script.InnerHtml += "win.setDestroyOnClose();"
            Script.InnerHtml += "win.showCenter(true);"
            Script.InnerHtml += "Window.keepMultiModalWindow = true;"
            Controls.Add(Script)

            Script = New HtmlGenericControl("SCRIPT")
            ' Esc closes this window; onClose removes the binding again.
            Script.InnerHtml = "SettaEscKeyXChiusuraWindow('" & ID & "');"
            Controls.Add(Script)

            Dim KeyboardButtonsList As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' The Yes/No shortcut targets are the buttons' client ids: this control's client id
            ' plus the suffixes of the button IDs set above. They must stay in step if those
            ' suffixes change.
            KeyboardButtonsList.YesKey = Me.ClientID & "_Ok"
            KeyboardButtonsList.NoKey = Me.ClientID & "_Annulla"
            ' "questionwindow" must match the name deactivated by both buttons and by onClose.
            Dim KeyboardManagerAction As New ControlliGrafici.KeyboardManager(Login, KeyboardButtonsList, "questionwindow")
            Controls.Add(KeyboardManagerAction)

            Dim KeyboardButtonsListFunction As New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction
            ' The function-key context "toolquestionwindow" is registered empty and deactivated on
            ' close.
            Dim KeyboardManagerFunction As New ControlliGrafici.KeyboardManager(Login, KeyboardButtonsListFunction, "toolquestionwindow")
            Controls.Add(KeyboardManagerFunction)
        Catch ex As Exception
            ' The exception is logged and not rethrown, so a missing dictionary or other failure
            ' leaves the box partly built.
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub
End Class

''' <summary>
''' Non-closable busy window whose content is an element supplied by the caller.
''' </summary>
Public Class LoadingWindow
    Inherits System.Web.UI.Control
    Dim Utility As TelnoVan.TelnoVan
    Dim Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Unlike the other windows, this one has defaults, so an unset size renders as 200 by 100.
    ''' </summary>
    Dim Altezza As Integer = 100
    Dim Larghezza As Integer = 200
    ''' <summary>
    ''' Client id of an existing element: it becomes the window content and is removed when the
    ''' window closes.
    ''' </summary>
    Dim ContainerAjax As String
    Public Property Width As Integer
        Get
            Return Larghezza
        End Get
        Set(value As Integer)
            Larghezza = value
        End Set
    End Property
    Public Property Height As Integer
        Get
            Return Altezza
        End Get
        Set(value As Integer)
            Altezza = value
        End Set
    End Property
    Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ID As String, ByVal AjaxContainer As String)
        Me.ID = ID
        ContainerAjax = AjaxContainer
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub

    Private Sub WebWindow_Load(sender As Object, e As System.EventArgs) Handles Me.Load

    End Sub
    Private Sub WebWindow_PreRender(sender As Object, e As System.EventArgs) Handles Me.PreRender
        Try
            Dim Globalization As Dictionary(Of String, String) = Utility.GetDictionary(Login.Lingua, Page.Server.MapPath("Applications/WebWindow"), "application")
            Dim Script As New HtmlGenericControl("SCRIPT")
            ' The empty title and closable: false mean no close button and no Esc binding, so only
            ' other script can close it.
            Script.InnerHtml = "var win = new Window('" & ID & "',{"
            Script.InnerHtml += " title: '',"
            Script.InnerHtml += " recenterAuto: false,"
            Script.InnerHtml += " width: " & Me.Width.ToString() & ","
            Script.InnerHtml += " height: " & Me.Height.ToString() & ","
            Script.InnerHtml += " minimizable: false,"
            Script.InnerHtml += " maximizable: false,"
            Script.InnerHtml += " resizable: false,"
            Script.InnerHtml += " draggable: false,"
            Script.InnerHtml += " closable: false,"
            ' Removes the supplied container on close, so the same id must be rebuilt before
            ' another LoadingWindow reuses it.
            Script.InnerHtml += " onClose: function() {RemoveAjaxContainerChild('" & ContainerAjax & "');}"
            Script.InnerHtml += " });"
            Script.InnerHtml += "win.setContent('" & ContainerAjax & "');"
            Script.InnerHtml += "win.setDestroyOnClose(true);"
            Script.InnerHtml += "win.showCenter(true);"
            Script.InnerHtml += "Window.keepMultiModalWindow = true;"
            Controls.Add(Script)

            Script = New HtmlGenericControl("SCRIPT")
            ' A separate script block placed after the window script, so it runs once the window
            ' has been created.
            Script.InnerHtml = "WindowLoadingVisible(false);"
            Controls.Add(Script)
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub
End Class

''' <summary>
''' Configurable window around a caller-supplied element: size, title, modality and behaviour flags
''' all turn into Window options.
''' </summary>
Public Class WebWindow
    Inherits System.Web.UI.Control
    Dim Utility As TelnoVan.TelnoVan
    Dim Login As TelnoVan.TelnoVan.StrutturaLogin
    Dim TitleText As String
    Dim Altezza As Integer
    Dim Larghezza As Integer
    ''' <summary>
    ''' Fixed at construction; it selects showCenter(true) or showCenter() in PreRender.
    ''' </summary>
    Dim IsModal As Boolean
    Dim IsMaximizable As Boolean
    Dim IsMinimizable As Boolean
    Dim IsMaximized As Boolean
    Dim IsClosable As Boolean
    Dim IsDraggable As Boolean
    Dim IsResizable As Boolean
    Dim ContainerAjax As String
    ''' <summary>
    ''' Empty by default; a non-empty value is emitted as a SetFocus call in onShow.
    ''' </summary>
    Dim FocusedId As String
    Dim ChiusuraScript As String
    Dim ScriptOnShow As String
    ''' <summary>
    ''' When true, a close confirmation is attached after the window is shown.
    ''' </summary>
    Dim AlertOnClose As Boolean
    Public Property OnCloseAlert As Boolean
        Get
            Return AlertOnClose
        End Get
        Set(value As Boolean)
            AlertOnClose = value
        End Set
    End Property
    ''' <summary>
    ''' Normalized in PreRender: trimmed and given a trailing ';' if missing, and written back to
    ''' this property.
    ''' </summary>
    Public Property OnCloseWindow As String
        Get
            Return ChiusuraScript
        End Get
        Set(value As String)
            ChiusuraScript = value
        End Set
    End Property
    Public Property OnShowWindow As String
        Get
            Return ScriptOnShow
        End Get
        Set(value As String)
            ScriptOnShow = value
        End Set
    End Property
    Public Property Width As Integer
        Get
            Return Larghezza
        End Get
        Set(value As Integer)
            Larghezza = value
        End Set
    End Property
    Public Property Height As Integer
        Get
            Return Altezza
        End Get
        Set(value As Integer)
            Altezza = value
        End Set
    End Property
    Public Property Title As String
        Get
            Return TitleText
        End Get
        Set(value As String)
            TitleText = value
        End Set
    End Property
    Public Property Massimizzabile As Boolean
        Get
            Return IsMaximizable
        End Get
        Set(value As Boolean)
            IsMaximizable = value
        End Set
    End Property
    Public Property Massimizzata As Boolean
        Get
            Return IsMaximized
        End Get
        Set(value As Boolean)
            IsMaximized = value
        End Set
    End Property

    Public Property Minimizzabile As Boolean
        Get
            Return IsMinimizable
        End Get
        Set(value As Boolean)
            IsMinimizable = value
        End Set
    End Property

    Public Property Chiudibile As Boolean
        Get
            Return IsClosable
        End Get
        Set(value As Boolean)
            IsClosable = value
        End Set
    End Property

    Public Property Movibile As Boolean
        Get
            Return IsDraggable
        End Get
        Set(value As Boolean)
            IsDraggable = value
        End Set
    End Property

    Public Property Ridimensionabile As Boolean
        Get
            Return IsResizable
        End Get
        Set(value As Boolean)
            IsResizable = value
        End Set
    End Property
    Public Property AttivaFocus As String
        Get
            Return FocusedId
        End Get
        Set(value As String)
            FocusedId = value
        End Set
    End Property
    ''' <summary>
    ''' Defaults: draggable and closable on; maximizable, minimizable, resizable and maximized off.
    ''' </summary>
    Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ID As String, Modal As Boolean, ByVal AjaxContainer As String)
        Me.ID = ID
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
        FocusedId = ""
        ContainerAjax = AjaxContainer
        IsModal = Modal
        IsMaximizable = False
        IsMinimizable = False
        IsResizable = False
        IsDraggable = True
        IsClosable = True
        IsMaximized = False
    End Sub

    Private Sub WebWindow_Load(sender As Object, e As System.EventArgs) Handles Me.Load

    End Sub

    Private Sub WebWindow_PreRender(sender As Object, e As System.EventArgs) Handles Me.PreRender
        Try
            Dim Script As New HtmlGenericControl("SCRIPT")
            Script.InnerHtml = "var win = new Window('" & ID & "',{title:'" & Utility.ValidateString(TitleText, TelnoVan.TelnoVan.MatchType.AlfaNumerico) & "',recenterAuto: false, " & _
                               " width:" & Me.Width.ToString() & ", height:" & Me.Height.ToString() & ","
            ' Boolean.ToString gives "True" or "False"; ToLower turns these into the JavaScript
            ' literals true and false.
            Script.InnerHtml += "minimizable: " & Minimizzabile.ToString.ToLower & ","
            Script.InnerHtml += "maximizable: " & Massimizzabile.ToString.ToLower & ","
            Script.InnerHtml += "resizable: " & Ridimensionabile.ToString.ToLower & ","
            Script.InnerHtml += "draggable: " & Movibile.ToString.ToLower & ","
            ' wiredDrag is emitted only for draggable windows.
            If (Movibile = True) Then
                Script.InnerHtml += "wiredDrag: true,"
            End If
            Script.InnerHtml += "closable: " & Chiudibile.ToString.ToLower & ","
            ' onShow is written only when there is something to run. AttivaFocus "txtName" with
            ' OnShowWindow "init();;" gives "onShow: function() {SetFocus('txtName');init();}, ",
            ' since TrimEnd strips every trailing ';' before one is added.
            If (AttivaFocus <> "" OrElse Not String.IsNullOrWhiteSpace(ScriptOnShow)) Then
                Script.InnerHtml += "onShow: function() {"
                If (AttivaFocus <> "") Then
                    Script.InnerHtml += "SetFocus('" & AttivaFocus & "');"
                End If
                If Not String.IsNullOrWhiteSpace(ScriptOnShow) Then
                    Script.InnerHtml += ScriptOnShow.TrimEnd(";"c) & ";"
                End If
                Script.InnerHtml += "}, "
            End If
            ' Nothing & "" becomes "", so an unset value turns into ";", an empty statement.
            ' "save()" becomes "save();".
            If Not (OnCloseWindow & "").Trim.EndsWith(";") Then OnCloseWindow = (OnCloseWindow & "").Trim & ";"
            ' On close: the caller's script runs first, then the close alert is cleared, the
            ' container is removed and the Esc binding is dropped.
            Script.InnerHtml += "onClose: function() {" & OnCloseWindow & "win.unsetAlertOnClose('" & ID & "');RemoveAjaxContainerChild('" & ContainerAjax & "');EliminaEscKeyXChiusuraWindow();},"
            Script.InnerHtml += "});"
            Script.InnerHtml += "win.setContent('" & ContainerAjax & "');"
            Script.InnerHtml += "win.setDestroyOnClose();"
            ' true shows the window modal; with no argument it is shown non-modal.
            If IsModal Then
                Script.InnerHtml += "win.showCenter(true);"
            Else
                Script.InnerHtml += "win.showCenter();"
            End If

            ' Maximizing comes after showCenter, so the window is first placed and then enlarged.
            If Massimizzata Then
                Script.InnerHtml += "win.maximize();"
            End If

            ' The confirmation text is fixed here and not taken from a language dictionary.
            If OnCloseAlert Then
                Script.InnerHtml += "win.setAlertOnClose('" & ID & "','Si è sicuri di chiudere la finestra?');"
            End If
            Script.InnerHtml += "Window.keepMultiModalWindow = true;"
            Controls.Add(Script)
            ' A closable window binds Esc to itself. Otherwise any existing Esc binding is
            ' removed, so Esc cannot close a window that has no close button.
            If Chiudibile = True Then
                Script = New HtmlGenericControl("SCRIPT")
                Script.InnerHtml = "SettaEscKeyXChiusuraWindow('" & ID & "');"
                Controls.Add(Script)
            Else
                Script = New HtmlGenericControl("SCRIPT")
                Script.InnerHtml = "EliminaEscKeyXChiusuraWindow();"
                Controls.Add(Script)
            End If

        Catch ex As Exception
            ' Logged and not rethrown; script controls added before the failure still render.
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub
End Class
