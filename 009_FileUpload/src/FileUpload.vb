' Renders a web control that embeds the upload page, fileuploadengine.aspx, in an iframe and
' passes that page its settings in the query string. The constructor fixes the identifier, the
' save path and the mobile flag. Width, DebugMode, OnUpload and AcceptedFiles can be set before
' PreRender, which reads all of them to build the iframe address and attributes. When a JavaScript
' handler is set, a hidden button with a fixed client id is added next to the frame. Errors while
' building are logged and not rethrown.
Imports System.Web.UI
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions
Public Class FileUpload
    Inherits WebControls.WebControl

    Private Utility As TelnoVan.TelnoVan
    Private Login As StrutturaLogin

    Private SavePath As String

    Private EventoUpload As String
    Private Larghezza As Int16
    Private ModalitaDebug As Boolean
    Private ControlloID As String
    Private ControlName As String
    Private Mobile As Boolean = False

    ''' <summary>
    ''' Holds JavaScript source that becomes the OnClick of the hidden button added at PreRender;
    ''' empty means no button is added.
    ''' </summary>
    Property OnUpload()
        Get
            Return EventoUpload
        End Get
        Set(ByVal value)
            EventoUpload = value
        End Set
    End Property

    Property Width() As Int16
        Get
            Return Larghezza
        End Get
        Set(ByVal value As Int16)
            Larghezza = value
        End Set
    End Property

    Property DebugMode() As Boolean
        Get
            Return ModalitaDebug
        End Get
        Set(ByVal value As Boolean)
            ModalitaDebug = value
        End Set
    End Property

    ''' <summary> Elenco delle estensioni accettate dal widget (es.: jpg, pdf).</summary>
    ''' <remarks>Se non specificato o vuoto ammette tutti i tipi.</remarks>
    Public Property AcceptedFiles As List(Of String)

    Public Sub New(ByVal LoginValue As StrutturaLogin, ID As String, ParentID As String, SaveTo As String, Optional IsMobile As Boolean = False)
        MyBase.New()

        Me.Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)

        'controllo id univoco del file upload
        ControlloID = ID
        ControlName = ID

        ' A non-blank ParentID prefixes the id, so ParentID "Panel1" and ID "Doc" give
        ' "Panel1_Doc"; Nothing or whitespace leaves "Doc".
        If Not ParentID Is Nothing AndAlso Not ParentID.Trim = "" Then
            ControlloID = ParentID & "_" & ID
        End If

        SavePath = SaveTo

        EventoUpload = ""
        Larghezza = 100
        ModalitaDebug = False

        Mobile = IsMobile
    End Sub

    Private Sub FileUpload_PreRender(sender As Object, e As System.EventArgs) Handles Me.PreRender
        Try
            Dim IFrameConrol As New HtmlControls.HtmlGenericControl("IFRAME")
            Dim Path As String = Page.Request.Url.GetLeftPart(UriPartial.Path)
            Path = Path.Remove(Path.LastIndexOf("/"), Path.Length - Path.LastIndexOf("/"))

            Dim ParamUrl = "&width=" & Larghezza.ToString

            'codifico lo storage in modo da evitare errori con le backslash
            ParamUrl = ParamUrl & "&savepathname=" & Utility.CryptData(SavePath)

            ParamUrl = ParamUrl & "&pwfactory=" & Login.Azienda

            ParamUrl += "&mobile=" + Mobile.ToString().ToLower()

            ' With AcceptedFiles Nothing, ?.Any yields Nothing, which If treats as false. Only
            ' non-empty entries are joined, so {"jpg","","pdf"} is sent escaped as jpg%2Cpdf.
            If AcceptedFiles?.Any(Function(m) m.IsNotEmpty) Then
                ParamUrl += "&acceptedFiles=" + Uri.EscapeDataString(String.Join(",", AcceptedFiles.Where(Function(m) m.IsNotEmpty).ToArray()))
            End If

            ' The id parameter opens the query with "?", which is why every other parameter above
            ' begins with "&".
            IFrameConrol.Attributes.Add("src", Path & "/applications/fileupload/fileuploadengine.aspx?id=" & ControlloID & ParamUrl)
            IFrameConrol.Attributes.Add("height", "150px")
            IFrameConrol.Attributes.Add("Scrolling", "no")
            IFrameConrol.Attributes.Add("marginheight", "0px")
            IFrameConrol.Attributes.Add("marginwidth", "0px")
            IFrameConrol.Attributes.Add("width", "100%")
            ' DebugMode only makes the frame border visible.
            If ModalitaDebug = True Then
                IFrameConrol.Attributes.Add("FrameBorder", "1")
            Else
                IFrameConrol.Attributes.Add("FrameBorder", "0")
            End If
            Me.Controls.Add(IFrameConrol)

            'se esiste un evento js lo aggiungo come control
            If EventoUpload.Trim <> "" Then
                Dim EventoJS As HtmlControls.HtmlInputButton = New HtmlControls.HtmlInputButton()
                EventoJS.ID = ControlloID & "_EVENTOUPLOAD"
                ' Static mode keeps the rendered id exactly ControlloID & "_EVENTOUPLOAD", the
                ' same id value passed to the iframe plus a suffix, so client script can find the
                ' button without naming-container prefixes.
                EventoJS.ClientIDMode = ClientIDMode.Static
                EventoJS.Attributes.Add("OnClick", EventoUpload)
                EventoJS.Style.Add("Display", "none")
                Me.Controls.Add(EventoJS)
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub
End Class
