' Serves the page shown inside the upload iframe. Each request adds the dropzone styles and
' scripts for desktop or mobile, rebuilds the login from session, configuration and a company row,
' and names the form after the id parameter. On postback it decrypts the savepathname parameter
' and writes a single posted "file" under a temporary path. Utility is first built while Login is
' still Nothing, so logging and decryption work during setup. It is then rebuilt once
' CaricaSession has filled Login, so the order of those calls matters.
Imports System.Web.UI
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions
Public Class FileUploadEngine
    Inherits System.Web.UI.Page
    Private Utility As TelnoVan.TelnoVan
    Private Login As StrutturaLogin

    Private Sub Page_Init(sender As Object, e As System.EventArgs) Handles Me.Init
        Me.ID = "FileUploadEngine"
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Utility = New TelnoVan.TelnoVan(Login)
        Try
            Dim IsMobile As Boolean = False
            ' A missing parameter becomes "", and only lowercase "true" counts, which is what the
            ' control sends through ToLower.
            If If(Request("mobile"), "").Trim = "true" Then
                IsMobile = True
            End If

            LoadStyle(IsMobile)
            LoadScript(IsMobile)

            CaricaSession()

            Utility = New TelnoVan.TelnoVan(Login)

            FileUploadForm.Attributes.Add("class", "dropzone")
            Dim InstanceFile As String = Request("id")
            ' An id of "Panel1_Doc" gives the form the id "Panel1_Doc_Form".
            FileUploadForm.ID = InstanceFile & "_Form"

            If IsPostBack Then
                Dim FromSavePathName As String = Utility.DecryptData(Request("savepathname"))

                ' When no path arrives, a new GUID becomes the file name and is returned in a
                ' response header so the client can learn it.
                If FromSavePathName.IsEmpty Then
                    FromSavePathName = Guid.NewGuid.ToString
                    Response.Headers.Set("VND.raldefen.file-guid", FromSavePathName)
                End If

                ' The file name is appended directly to the path that CreatePath returns for
                ' TypePath.Temp.
                Dim PathStorage As String = Utility.CreatePath(TypePath.Temp, "GENERIC", "", "", 0, "") & FromSavePathName
                Dim LoginSessionID As String = If(Login.SessionID, "")
                ' The key from the session replaces part of a file path, so it must be a valid
                ' file-name segment and must not start with "."; otherwise the exception below is
                ' logged and the response becomes a 500.
                If LoginSessionID.IndexOfAny(IO.Path.GetInvalidFileNameChars()) >= 0 OrElse LoginSessionID.StartsWith(".") Then
                    Throw New ArgumentException("sessionid")
                End If
                ' Wherever the ASP.NET session id appears in the path it becomes the login key, so
                ' a segment "abc123" turns into "K1" when the login key is "K1".
                PathStorage = PathStorage.Replace(Session.SessionID, LoginSessionID)
                Dim NomeFileSTR As String = ""

                ' Exactly one posted file under the field name "file" is saved; any other upload
                ' is ignored without an error.
                If Request.Files.Count = 1 AndAlso Not Request.Files.Item("file") Is Nothing Then
                    Request.Files.Item("file").SaveAs(PathStorage)
                    NomeFileSTR = Request.Files.Item("file").FileName
                End If
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            ' Any failure, including the session-key check, reports status 500 to the uploading
            ' script.
            Response.StatusCode = 500
        End Try
    End Sub

    ''' <summary>
    ''' Builds Login from the PWLOGIN session object, the pwfactory parameter and the app settings,
    ''' then loads the company's databases and paths. A failure is logged and leaves Login partly
    ''' filled.
    ''' </summary>
    Private Sub CaricaSession()
        Dim ConnessioneDB As New System.Data.Odbc.OdbcConnection()

        Try
            Login = New StrutturaLogin()
            ' The login and its tab's key are the ones this browser session holds: the address does not carry them.
            Login.IDLogin = TryCast(Session("PWLOGIN"), StrutturaLogin)?.IDLogin
            Login.SessionID = TryCast(Session("PWLOGIN"), StrutturaLogin)?.SessionID
            Login.Azienda = Request("pwfactory")

            ' A missing or unrecognised DBTYPE falls back to MYSQL.
            If Not System.Configuration.ConfigurationManager.AppSettings("DBTYPE") Is Nothing AndAlso Not System.Configuration.ConfigurationManager.AppSettings("DBTYPE") Is DBNull.Value Then
                Select Case System.Configuration.ConfigurationManager.AppSettings("DBTYPE")
                    Case "MYSQL" : Login.DBType = DBType.MYSQL
                    Case "ORACLE" : Login.DBType = DBType.ORACLE
                    Case "SQLSERVER" : Login.DBType = DBType.SQLSERVER
                    Case Else : Login.DBType = DBType.MYSQL
                End Select
            Else
                Login.DBType = DBType.MYSQL
            End If

            Login.DBString = Utility.DecryptData(System.Configuration.ConfigurationManager.AppSettings("PWDB"))
            Login.RootPath = System.Configuration.ConfigurationManager.AppSettings("ROOTPATH")
            Login.Image = System.Configuration.ConfigurationManager.AppSettings("IMAGES")
            ' Resolves the Temp folder two levels above this page's folder.
            Login.TempPath = Server.MapPath("../../Temp")

            Login.Storage = System.Configuration.ConfigurationManager.AppSettings("STORAGE")
            Login.SMTP = System.Configuration.ConfigurationManager.AppSettings("SMTP")

            ConnessioneDB.ConnectionString = Login.DBString
            ConnessioneDB.Open()

            Dim QueryCM As String = "SELECT * FROM an_aziende"
            QueryCM = QueryCM & " WHERE STATO='' AND CODICE=?"

            Dim dbCMD As New System.Data.Odbc.OdbcCommand(QueryCM, ConnessioneDB)
            ' ODBC binds the "?" placeholder by position. A Nothing company code is sent as an
            ' empty string.
            dbCMD.Parameters.AddWithValue("@CODICE", If(Login.Azienda, ""))
            Dim dbCMDRead As System.Data.Odbc.OdbcDataReader = dbCMD.ExecuteReader()

            ' If several rows match, the last one's values remain; with no row these fields stay
            ' unset.
            Do While dbCMDRead.Read()

                Login.DBAziendaString = Utility.DecryptData(dbCMDRead("DB"))

                Login.DBGlobalString = Utility.DecryptData(dbCMDRead("GLOBAL"))
                Login.DBAzienda2String = Utility.DecryptData(dbCMDRead("DB2"))
                Login.DocPath = dbCMDRead("DOCPATH") & ""
                Login.ImagePath = dbCMDRead("IMAGESPATH") & ""
                Login.TemplatePath = dbCMDRead("TEMPLATEPATH") & ""
            Loop

            dbCMDRead.Close()
            ConnessioneDB.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        Finally
            ' Closes the connection when an exception skipped the Close above.
            If ConnessioneDB.State = ConnectionState.Open Then
                ConnessioneDB.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' dropzone.css is always added, then IconeGrandi.css for mobile or Desktop.css and
    ''' HtmlControlStyle.css otherwise. From applications/fileupload, "../../" resolves to the
    ''' folder of the page hosting the control. Header needs a server-side head; without one the
    ''' failure is only logged.
    ''' </summary>
    Private Sub LoadStyle(ByVal IsMobile As Boolean)
        Try
            Dim Link As New HtmlControls.HtmlGenericControl("LINK")
            Link.Attributes.Add("type", "text/css")
            Link.Attributes.Add("rel", "stylesheet")
            Link.Attributes.Add("href", "../../Style/dropzone.css")

            Header.Controls.Add(Link)

            If IsMobile Then
                Link = New HtmlControls.HtmlGenericControl("LINK")
                Link.Attributes.Add("type", "text/css")
                Link.Attributes.Add("rel", "stylesheet")
                Link.Attributes.Add("href", "../../Style/IconeGrandi.css")

                Header.Controls.Add(Link)
            Else
                Link = New HtmlControls.HtmlGenericControl("LINK")
                Link.Attributes.Add("type", "text/css")
                Link.Attributes.Add("rel", "stylesheet")
                Link.Attributes.Add("href", "../../Style/Desktop.css")

                Header.Controls.Add(Link)

                Link = New HtmlControls.HtmlGenericControl("LINK")
                Link.Attributes.Add("type", "text/css")
                Link.Attributes.Add("rel", "stylesheet")
                Link.Attributes.Add("href", "../../Style/HtmlControlStyle.css")

                Header.Controls.Add(Link)
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, "FileUpload")
        End Try
    End Sub

    Private Sub LoadScript(ByVal IsMobile As Boolean)
        Try

            ' Mobile scripts come from the "Scripts" folder and desktop scripts from "Script".
            Dim script As String = If(IsMobile, "Scripts", "Script")

            Dim JsScript As New HtmlControls.HtmlGenericControl("SCRIPT")
            JsScript.Attributes.Add("type", "text/javascript")
            JsScript.Attributes.Add("src", "../../" + script + "/AjaxClass.js")

            Header.Controls.Add(JsScript)

            ' dropzone.js is added after AjaxClass.js, so the head lists them in that order.
            JsScript = New HtmlControls.HtmlGenericControl("SCRIPT")
            JsScript.Attributes.Add("type", "text/javascript")
            JsScript.Attributes.Add("src", "../../" + script + "/dropzone.js")

            Header.Controls.Add(JsScript)

        Catch ex As Exception
            Utility.LogRecord(ex, "FileUpload")
        End Try
    End Sub
End Class
