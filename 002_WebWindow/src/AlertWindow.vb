' Builds a Yes/No question dialog as a server control. At PreRender it assembles a table holding
' either the Body control or the Message text, a localized prompt and two buttons, then emits
' client script that opens that table in a Window named by the control's ID. The properties only
' store values and are read in PreRender, so they must be set before then. Both buttons and the
' window's onClose switch off the 'questionwindow' and 'toolquestionwindow' key lists that the two
' KeyboardManager children register, and the Esc binding added after opening is removed again on
' close.
Imports ControlliGrafici

''' <summary>
''' Classe per la creazione ed il dispatch di un control su client
''' </summary>
Public Class AlertWindow : Inherits System.Web.UI.Control
    ''' <summary>
    ''' Built in the constructor from Login; PreRender uses it to load the label dictionary, to pass
    ''' the title through ValidateString and to log any exception.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Login given to the constructor; its Lingua selects the dictionary language, and the same
    ''' value is handed to each KeyboardManager child.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin

    Private Larghezza As Integer
    Private Altezza As Integer
    Private WindowMessage As String
    ''' <summary>
    ''' Optional child control; when set, it replaces Message in the first table cell.
    ''' </summary>
    Private WindowBody As System.Web.UI.Control
    Private WindowIcon As IconType
    ''' <summary>
    ''' Appended at the end of the Yes button's onclick, so it runs after the key lists are turned
    ''' off and the close call has been made.
    ''' </summary>
    Private YesJavascript As String
    Private NoJavascript As String
    Private TitleText As String
    ''' <summary>
    ''' Inserted at the start of the onClose function body, ahead of the container removal and key
    ''' cleanup calls.
    ''' </summary>
    Private ChiusuraScript As String

    ''' <summary>
    ''' Codice javascript da eseguire al momento della pressione di un qualunque bottone della window
    ''' </summary>
    Public Property OnCloseWindow() As String
        Get
            Return Me.ChiusuraScript
        End Get
        Set(ByVal value As String)
            Me.ChiusuraScript = value
        End Set
    End Property
    ''' <summary>
    ''' Titolo della window
    ''' </summary>
    Public Property Title() As String
        Get
            Return Me.TitleText
        End Get
        Set(ByVal value As String)
            Me.TitleText = value
        End Set
    End Property
    ''' <summary>
    ''' indica il tipo di icon che si desidera visualizzare sulla window di alert
    ''' </summary>
    Public Enum IconType
        Information
        Warning
        [Error]
        Wait
        Question
    End Enum
    ''' <summary>
    ''' Icon che dovra essere visualizzata
    ''' </summary>
    Public Property Icon() As IconType
        Get
            Return Me.WindowIcon
        End Get
        Set(ByVal value As IconType)
            Me.WindowIcon = value
        End Set
    End Property
    ''' <summary>
    ''' body della window
    ''' </summary>
    Public Property Body() As System.Web.UI.Control
        Get
            Return WindowBody
        End Get
        Set(ByVal value As System.Web.UI.Control)
            WindowBody = value
        End Set
    End Property
    ''' <summary>
    ''' Messaggio da visualizzare nella window
    ''' </summary>
    Public Property Message() As String
        Get
            Return Me.WindowMessage
        End Get
        Set(ByVal value As String)
            Me.WindowMessage = value
        End Set
    End Property
    ''' <summary>
    ''' Codice javascript da eseguire al momento della pressione del tasto No
    ''' </summary>
    Public Property ActionOnNo() As String
        Get
            Return Me.NoJavascript
        End Get
        Set(ByVal value As String)
            Me.NoJavascript = value
        End Set
    End Property
    ''' <summary>
    ''' Codice javascript da eseguire al momento della pressione del tasto Yes
    ''' </summary>
    Public Property ActionOnYes() As String
        Get
            Return Me.YesJavascript
        End Get
        Set(ByVal value As String)
            Me.YesJavascript = value
        End Set
    End Property
    ''' <summary>
    ''' Larghezza della window
    ''' </summary>
    Public Property Width() As Integer
        Get
            Return Me.Larghezza
        End Get
        Set(ByVal value As Integer)
            Me.Larghezza = value
        End Set
    End Property
    ''' <summary>
    ''' Altezza della window
    ''' </summary>
    Public Property Height() As Integer
        Get
            Return Me.Altezza
        End Get
        Set(ByVal value As Integer)
            Me.Altezza = value
        End Set
    End Property

    ''' <summary>
    ''' Costruttore della classe Window
    ''' </summary>
    ''' <param name="ID">Identificativo della finestra da creare</param>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal ID As String)
        ' ID is set first because PreRender uses it as the client window name, as the prefix of
        ' both button ids, and to strip the parent prefix off ClientID.
        Me.ID = ID
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub

    Private Sub WebWindow_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
    End Sub

    ''' <summary>
    ''' Runs at PreRender, so values set during Load or postback handlers are already in place. The
    ''' whole child tree is rebuilt on each request as four rows: content, a blank spacer, the
    ''' prompt, and the buttons.
    ''' </summary>
    Private Sub QuestionWindow_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        Try
            ' Labels are looked up by key. Each lookup below checks ContainsKey and falls back to
            ' a literal, so a missing entry shows text such as 'vuoiproseguire' or 'Yes' instead
            ' of throwing.
            Dim ELENCO_MESSAGGI As Dictionary(Of String, String) = Utility.GetDictionary(Login.Lingua, Page.Server.MapPath("Applications/WebWindow/Dictionary"), "application")

            Dim MainContainer As New Web.UI.HtmlControls.HtmlGenericControl("div")
            MainContainer.ID = "ContainerQuestion"

            Dim tbQuestion As New Web.UI.WebControls.Table
            tbQuestion.CssClass = "WindowTable"

            Dim trRow As New Web.UI.WebControls.TableRow
            Dim tcCell As New Web.UI.WebControls.TableCell

            tcCell.CssClass = "Message"
            tcCell.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Left
            ' Body takes precedence over Message; if neither is set, the cell renders empty.
            If Me.Body IsNot Nothing Then
                tcCell.Controls.Add(Me.Body)
            Else
                tcCell.Text = Me.Message
            End If
            trRow.Cells.Add(tcCell)
            tbQuestion.Rows.Add(trRow)

            trRow = New Web.UI.WebControls.TableRow
            tcCell = New Web.UI.WebControls.TableCell
            tcCell.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center
            ' A non-breaking space keeps the spacer row from collapsing to zero height.
            tcCell.Text = "&nbsp;"
            trRow.Cells.Add(tcCell)
            tbQuestion.Rows.Add(trRow)


            trRow = New Web.UI.WebControls.TableRow
            tcCell = New Web.UI.WebControls.TableCell
            tcCell.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center

            If (ELENCO_MESSAGGI.ContainsKey("vuoiproseguire")) Then
                tcCell.Text = ELENCO_MESSAGGI.Item("vuoiproseguire")
            Else
                tcCell.Text = "vuoiproseguire"
            End If

            trRow.Cells.Add(tcCell)
            tbQuestion.Rows.Add(trRow)


            trRow = New Web.UI.WebControls.TableRow
            tcCell = New Web.UI.WebControls.TableCell
            tcCell.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center

            Dim button As New Web.UI.HtmlControls.HtmlInputButton
            If (ELENCO_MESSAGGI.ContainsKey("yes")) Then
                button.Value = ELENCO_MESSAGGI.Item("yes")
            Else
                button.Value = "Yes"
            End If

            ' The handler runs in this order: both key lists are turned off, the window found
            ' under ID is closed, then ActionOnYes runs. The list names must match the names
            ' passed to the KeyboardManager children below.
            button.Attributes.Add("onclick", "DeActivateActionKeyList('questionwindow');DeActivateFunctionKeyList('toolquestionwindow');$('" & ID & "').win.close();" & ActionOnYes)
            ' The '_Ok' and '_Annulla' suffixes are rebuilt for the YesKey and NoKey bindings
            ' further down, so a change to one must be made to both.
            button.ID = ID & "_Ok"
            button.Attributes.Add("class", "ButtonGreen")
            tcCell.Controls.Add(button)

            button = New Web.UI.HtmlControls.HtmlInputButton
            If (ELENCO_MESSAGGI.ContainsKey("no")) Then
                button.Value = ELENCO_MESSAGGI.Item("no")
            Else
                button.Value = "No"
            End If

            ' Same sequence as the Yes button, ending with ActionOnNo instead.
            button.Attributes.Add("onclick", "DeActivateActionKeyList('questionwindow');DeActivateFunctionKeyList('toolquestionwindow');$('" & ID & "').win.close();" & ActionOnNo)
            button.ID = ID & "_Annulla"
            button.Attributes.Add("class", "ButtonRed")

            tcCell.Controls.Add(button)
            trRow.Cells.Add(tcCell)
            tbQuestion.Rows.Add(trRow)
            MainContainer.Controls.Add(tbQuestion)
            ' The container is added before the script blocks, so its markup precedes the script
            ' that passes its id to setContent.
            Me.Controls.Add(MainContainer)

            Dim GenericScript As New Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
            Dim PrefissoClient As String = Me.ClientID.Substring(0, Me.ClientID.Length - ID.Length)
            ' Width and Height go in as plain integers, so an unset size gives 0. Only the title
            ' is run through ValidateString before it is placed inside the quoted literal.
            GenericScript.InnerHtml() = "var win = new Window('" & ID & "',{title:'" & Utility.ValidateString(TitleText, TelnoVan.TelnoVan.MatchType.EscapeString) & "',recenterAuto: false, " & _
                " width:" & Me.Width.ToString & ", height:" & Me.Height.ToString() & ","
            GenericScript.InnerHtml &= "minimizable:false,"
            GenericScript.InnerHtml &= "maximizable:false,"
            GenericScript.InnerHtml &= "resizable:false,"
            GenericScript.InnerHtml &= "draggable:false,"
            GenericScript.InnerHtml &= "closable:true,"
            ' onClose runs OnCloseWindow first, then removes the container, turns off both key
            ' lists and drops the Esc binding made by the second script. This undoes what
            ' PreRender set up.
            GenericScript.InnerHtml &= "onClose: function() {" & Me.OnCloseWindow & "RemoveAjaxContainerChild('" & PrefissoClient & MainContainer.ID & "');DeActivateActionKeyList('questionwindow');DeActivateFunctionKeyList('toolquestionwindow');EliminaEscKeyXChiusuraWindow();}});"
            ' Takes ClientID without the trailing ID as the parent prefix (empty at page level),
            ' then appends the container id. Example: ClientID "ctl00_Main_Ask" with ID "Ask" gives
            ' "ctl00_Main_ContainerQuestion".
            GenericScript.InnerHtml &= "win.setContent('" & PrefissoClient & MainContainer.ID & "');"
            GenericScript.InnerHtml &= "win.setDestroyOnClose();"
            GenericScript.InnerHtml &= "win.showCenter(true);"
            GenericScript.InnerHtml &= "Window.keepMultiModalWindow = true;"
            Me.Controls.Add(GenericScript)

            GenericScript = New Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
            ' A separate block binds Esc to the window named by ID; the
            ' EliminaEscKeyXChiusuraWindow call in onClose removes that binding.
            GenericScript.InnerHtml() = "SettaEscKeyXChiusuraWindow('" & ID & "');"
            Me.Controls.Add(GenericScript)

            Dim ActionKeys As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction()
            ' Same prefix rule. For example, "ctl00_Main_" & "Ask_Ok" is the Yes button's client
            ' id.
            ActionKeys.YesKey = PrefissoClient & ID & "_Ok"
            ActionKeys.NoKey = PrefissoClient & ID & "_Annulla"
            ' The 'questionwindow' name ties this manager to the DeActivateActionKeyList calls in
            ' both buttons and in onClose.
            Dim HK As New KeyboardManager(Login, ActionKeys, "questionwindow")
            Me.Controls.Add(HK)

            ' A second manager with an empty function-key list, registered as 'toolquestionwindow'
            ' to match the DeActivateFunctionKeyList calls.
            Dim HK_M As New KeyboardManager(Login, New KeyboardManager.KeyboardButtonsListFunction, "toolquestionwindow")
            Me.Controls.Add(HK_M)
        Catch ex As Exception
            ' Any failure is logged and swallowed, so the page still renders; children added
            ' before the failure stay in Controls and are output.
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub
End Class
