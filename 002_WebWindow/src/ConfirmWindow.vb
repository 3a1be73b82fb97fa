' Builds a single-button confirmation dialog as a server control. At PreRender it lays out an icon
' chosen by Icon beside the Message text, adds a localized OK button, and emits client script that
' opens the table in a Window named by the control's ID. The properties only hold values read in
' PreRender, so they must be set beforehand. The OK button and the window's onClose both switch
' off the 'confirmwindow' and 'toolconfirmwindow' key lists registered by two KeyboardManager
' children, and Enter is bound to the OK button.
Imports ControlliGrafici

''' <summary>
''' Classe per la creazione ed il dispatch di un control su client
''' </summary>
Public Class ConfirmWindow : Inherits System.Web.UI.Control
    ''' <summary>
    ''' Created from Login in the constructor; used for the dictionary, the title passed through
    ''' ValidateString, and error logging.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    Private Login As TelnoVan.TelnoVan.StrutturaLogin

    Private Larghezza As Integer
    Private Altezza As Integer
    Private WindowMessage As String
    Private WindowIcon As IconType
    ''' <summary>
    ''' Appended at the end of the OK button's onclick, so it runs after the key lists are turned
    ''' off and the close call has been made.
    ''' </summary>
    Private OkJavascript As String
    Private TitleText As String
    ''' <summary>
    ''' Placed at the start of onClose, before the container removal and key cleanup.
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
        ''' <summary>
        ''' These aliases share the numeric values of Information, Warning and Error, so they land
        ''' in the same Case branches and get the same CSS classes.
        ''' </summary>
        Icona_Informazione = Information
        Icona_Attenzione = Warning
        Icona_Errore = [Error]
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
    ''' Codice javascript da eseguire al momento della pressione del tasto Ok
    ''' </summary>
    Public Property ActionOnOk() As String
        Get
            Return Me.OkJavascript
        End Get
        Set(ByVal value As String)
            Me.OkJavascript = value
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
        ' ID names the client window and the Esc binding, and it prefixes the OK button id.
        Me.ID = ID
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub

    Private Sub WebWindow_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
    End Sub

    ''' <summary>
    ''' Rebuilds the control tree on every request in two rows: icon plus message, then the button
    ''' row.
    ''' </summary>
    Private Sub ConfirmWindow_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        Try
            Dim ELENCO_MESSAGGI As Dictionary(Of String, String) = Utility.GetDictionary(Login.Lingua, Page.Server.MapPath("Applications/WebWindow/Dictionary"), "application")

            Dim MainContainer As New Web.UI.HtmlControls.HtmlGenericControl("div")
            MainContainer.ID = "ContainerConfirm"

            Dim tbQuestion As New Web.UI.WebControls.Table
            tbQuestion.CssClass = "WindowTable"

            Dim trRow As New Web.UI.WebControls.TableRow
            Dim tcCell As New Web.UI.WebControls.TableCell

            ' A fixed 54px column holds the icon div; the icon's appearance comes from the CSS
            ' class chosen below.
            tcCell.Width = System.Web.UI.WebControls.Unit.Pixel(54)
            tcCell.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center
            Dim GenericControl As New Web.UI.HtmlControls.HtmlGenericControl("div")
            Select Case Me.Icon
                Case IconType.Question
                    GenericControl.Attributes.Add("Class", "Question")
                Case IconType.Information
                    GenericControl.Attributes.Add("Class", "Information")
                Case IconType.Warning
                    GenericControl.Attributes.Add("Class", "Warning")
                Case IconType.Error
                    GenericControl.Attributes.Add("Class", "Error")
                Case IconType.Wait
                    GenericControl.Attributes.Add("Class", "Wait")
                ' Reached only for numbers outside the enum, such as CType(9, IconType), which
                ' fall back to the Information class. An unset Icon is 0, which is already
                ' Information.
                Case Else
                    GenericControl.Attributes.Add("Class", "Information")
            End Select

            tcCell.Controls.Add(GenericControl)
            trRow.Cells.Add(tcCell)
            tcCell = New Web.UI.WebControls.TableCell
            tcCell.CssClass = "Message"
            ' Message is placed as cell text; unlike the question dialog, there is no Body
            ' alternative.
            tcCell.Text = Me.Message
            trRow.Cells.Add(tcCell)
            tbQuestion.Rows.Add(trRow)

            trRow = New Web.UI.WebControls.TableRow
            tcCell = New Web.UI.WebControls.TableCell
            ' Spans both the icon and message columns, so the button is centered under the whole
            ' table.
            tcCell.ColumnSpan = 2
            tcCell.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center

            Dim button As New Web.UI.HtmlControls.HtmlInputButton

            ' A missing 'ok' key falls back to the literal 'ok'.
            If (ELENCO_MESSAGGI.ContainsKey("ok")) Then
                button.Value = ELENCO_MESSAGGI.Item("ok")
            Else
                button.Value = "ok"
            End If

            ' Turns off both key lists, closes the window found under ID, then runs ActionOnOk.
            ' The list names must match those given to the KeyboardManager children below.
            button.Attributes.Add("onclick", "DeActivateActionKeyList('confirmwindow');DeActivateFunctionKeyList('toolconfirmwindow');$('" & ID & "').win.close();" & ActionOnOk)
            ' The Enter binding below uses this button's client id.
            button.ID = ID & "_Ok"
            button.Attributes.Add("class", "ButtonGreen")

            tcCell.Controls.Add(button)
            trRow.Cells.Add(tcCell)
            tbQuestion.Rows.Add(trRow)
            MainContainer.Controls.Add(tbQuestion)
            ' Added before the scripts, so the container's markup precedes the setContent call
            ' that refers to it.
            Me.Controls.Add(MainContainer)

            Dim GenericScript As New Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
            ' Width and Height are emitted as integers, giving 0 when unset. The title goes
            ' through ValidateString before it is quoted.
            GenericScript.InnerHtml() = "var win = new Window('" & ID & "',{title:'" & Utility.ValidateString(TitleText, TelnoVan.TelnoVan.MatchType.EscapeString) & "',recenterAuto: false, " & _
                " width:" & Me.Width.ToString & ", height:" & Me.Height.ToString & ","
            GenericScript.InnerHtml &= "minimizable:false,"
            GenericScript.InnerHtml &= "maximizable:false,"
            GenericScript.InnerHtml &= "resizable:false,"
            GenericScript.InnerHtml &= "draggable:false,"
            GenericScript.InnerHtml &= "closable:true,"
            ' On close, OnCloseWindow runs first, then the container is removed, both key lists
            ' are turned off and the Esc binding is dropped.
            GenericScript.InnerHtml &= "onClose: function() {" & Me.OnCloseWindow & "RemoveAjaxContainerChild('" & MainContainer.ClientID & "');DeActivateActionKeyList('confirmwindow');DeActivateFunctionKeyList('toolconfirmwindow');EliminaEscKeyXChiusuraWindow();}});"
            ' Uses the client id of the container, already placed in the control tree.
            GenericScript.InnerHtml &= "win.setContent('" & MainContainer.ClientID & "');"
            GenericScript.InnerHtml &= "win.setDestroyOnClose();"
            GenericScript.InnerHtml &= "win.showCenter(true);"
            GenericScript.InnerHtml &= "Window.keepMultiModalWindow = true;"
            Me.Controls.Add(GenericScript)

            GenericScript = New Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
            ' Binds Esc to this window; the EliminaEscKeyXChiusuraWindow call in onClose removes
            ' it.
            GenericScript.InnerHtml() = "SettaEscKeyXChiusuraWindow('" & ID & "');"
            Me.Controls.Add(GenericScript)


            Dim ActionKeys As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction()
            ' This is the client id of the OK button, so Enter presses it.
            ActionKeys.EnterKey = button.ClientID
            ' The 'confirmwindow' name must match the DeActivateActionKeyList calls in the button
            ' and in onClose.
            Dim HK As New KeyboardManager(Login, ActionKeys, "confirmwindow")
            Me.Controls.Add(HK)

            ' Registers an empty function-key list under 'toolconfirmwindow', which
            ' DeActivateFunctionKeyList turns off.
            Dim HK_M As New KeyboardManager(Login, New KeyboardManager.KeyboardButtonsListFunction, "toolconfirmwindow")
            Me.Controls.Add(HK_M)
        Catch ex As Exception
            ' Exceptions are logged and swallowed; any children already added still render.
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub
End Class
