' Shows a closing screen and ends every server session that belongs to the current login.
' Page_Load reads the login object from the session and loads its language dictionary. It then
' adds the stylesheets and scripts it finds on disk to the header, draws an icon next to a
' localized message and a close button, and finally closes the PWNET session. When PWKernel
' reports success, each session in the application-wide "sessioniattive" map whose login has the
' same IDLogin is cleared and abandoned. Each step catches its own exceptions and logs them
' through Utility.LogRecord. ResetSession rebuilds a blank login object from appSettings.
Imports PWKernel
Imports System.Drawing
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.IO

Partial Public Class Chiusura
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Built per request from the session login and used here to load the dictionary, log errors
    ''' and decrypt the configured connection string.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Maps lowercase keys to localized text. Each lookup on this page falls back to the key itself
    ''' when the entry is missing.
    ''' </summary>
    Private Language As Generic.Dictionary(Of String, String)

    Private Sub Page_Init(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Init
        ' Gives the page a fixed ID during Init, before Load builds any controls.
        Me.ID = "Chiusura"
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Created before the Try so the Catch below can log through it.
        Utility = New TelnoVan.TelnoVan(Session("PWLOGIN"))
        Try
            ' The late-bound .Lingua access throws when the session holds no login. In that case
            ' rendering and session closing are both skipped, and the error is logged.
            Language = Utility.GetDictionary(Session("PWLOGIN").Lingua, Server.MapPath("Dictionary"), "dictionary")

            ' Header assets and the message table are built before the sessions are closed. If
            ' closing fails, the page still renders with its message and button.
            LoadStyle()
            LoadScript()
            StampaTabella()
            ChiusuraSessionePWNET()
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    Public Sub ChiusuraSessionePWNET()
        Try
            ' Requires a stored login with a non-blank IDLogin. Appending "" turns Nothing into an
            ' empty string so Trim cannot fail.
            If Session("PWLOGIN") IsNot Nothing AndAlso (Session("PWLOGIN").IDLogin & "").trim <> "" Then
                Dim FunzioniPegasoWeb As New PWKernel.FunzioniPegasoWeb(Session("PWLOGIN"))
                Dim Funzione As Boolean = FunzioniPegasoWeb.ChiusuraPWNET
                ' A False result throws with the "er_ChiusuraPWNET" key. The Catch below logs it,
                ' and no session is abandoned.
                If Funzione = False Then
                    Throw New Exception("er_ChiusuraPWNET")
                Else
                    ' Session IDs are collected while the lock is held and acted on after it is
                    ' released, so the enumeration finishes before any session is touched.
                    Dim idlistremove As New ArrayList

                    ' Application-level map of live sessions, keyed by session ID as the lookup
                    ' below shows. If the entry is missing, SyncLock on Nothing throws, and the
                    ' error is logged.
                    Dim sessioniattive As Generic.Dictionary(Of String, System.Web.SessionState.HttpSessionState) = CType(Application("sessioniattive"), Generic.Dictionary(Of String, System.Web.SessionState.HttpSessionState))
                    SyncLock sessioniattive
                        Dim enumerator As IEnumerator = sessioniattive.GetEnumerator()
                        While enumerator.MoveNext
                            ' Matches every session whose login has the same IDLogin, including
                            ' the current one. For example, if the same login is open in sessions
                            ' A and B, closing from A collects both IDs.
                            If enumerator.Current.value("PWLOGIN") IsNot Nothing AndAlso enumerator.Current.value("PWLOGIN").IDLogin = Session("PWLOGIN").IDLogin Then
                                idlistremove.Add(enumerator.Current.value.SessionID)
                            End If
                        End While
                    End SyncLock

                    For Each idremove As Object In idlistremove
                        ' Clears all stored values, cuts the timeout to one minute and marks the
                        ' session abandoned. The lookup relies on the map key being equal to
                        ' SessionID.
                        Application("sessioniattive")(idremove).RemoveAll()
                        Application("sessioniattive")(idremove).Timeout = 1
                        Application("sessioniattive")(idremove).Abandon()
                    Next

                End If
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    ''' <summary>
    ''' Builds a fresh login structure: connection and mail settings come from appSettings, folders
    ''' are mapped under the application, identity fields are blank, the language is "en" and the
    ''' timeout is 0. It stores the structure as PWLOGIN and then resets the navigator slots.
    ''' </summary>
    Public Sub ResetSession()
        Try
            Session("PWWINDOW") = System.Configuration.ConfigurationManager.AppSettings("WINDOW")
            Dim PWLoginStruct As New TelnoVan.TelnoVan.StrutturaLogin
            PWLoginStruct.DBString = Utility.DecryptData(System.Configuration.ConfigurationManager.AppSettings("PWDB"))
            PWLoginStruct.RootPath = System.Configuration.ConfigurationManager.AppSettings("ROOTPATH")
            PWLoginStruct.AliasWeb = System.Configuration.ConfigurationManager.AppSettings("ALIASWEB")
            PWLoginStruct.Image = System.Configuration.ConfigurationManager.AppSettings("IMAGES")
            PWLoginStruct.Storage = System.Configuration.ConfigurationManager.AppSettings("STORAGE")
            PWLoginStruct.SMTP = System.Configuration.ConfigurationManager.AppSettings("SMTP")
            PWLoginStruct.SMTPUser = System.Configuration.ConfigurationManager.AppSettings("SMTPUSER")
            PWLoginStruct.SMTPPassword = System.Configuration.ConfigurationManager.AppSettings("SMTPPASSWORD")
            ' The port is assigned only when the key exists; otherwise the structure keeps its
            ' default.
            If System.Configuration.ConfigurationManager.AppSettings("SMTPPORT") IsNot Nothing AndAlso System.Configuration.ConfigurationManager.AppSettings("SMTPPORT") IsNot DBNull.Value Then
                PWLoginStruct.SMTPPort = System.Configuration.ConfigurationManager.AppSettings("SMTPPORT")
            End If
            ' Parsed only when the value is non-blank. Boolean.Parse accepts "true" or "false" in
            ' any case and throws on anything else. That throw skips the assignment of PWLOGIN
            ' further down.
            If System.Configuration.ConfigurationManager.AppSettings("SMTPSSL") IsNot Nothing AndAlso System.Configuration.ConfigurationManager.AppSettings("SMTPSSL") IsNot DBNull.Value AndAlso (Not (System.Configuration.ConfigurationManager.AppSettings("SMTPSSL") & "").Trim = "") Then
                PWLoginStruct.SMTPSSL = Boolean.Parse(System.Configuration.ConfigurationManager.AppSettings("SMTPSSL") & "")
            End If
            If System.Configuration.ConfigurationManager.AppSettings("MAILSender") IsNot Nothing AndAlso System.Configuration.ConfigurationManager.AppSettings("MAILSender") IsNot DBNull.Value AndAlso (Not (System.Configuration.ConfigurationManager.AppSettings("MAILSender") & "").Trim = "") Then
                PWLoginStruct.MAILSender = System.Configuration.ConfigurationManager.AppSettings("MAILSender")
            End If
            PWLoginStruct.IndirizzoVecchiaPWNET = System.Configuration.ConfigurationManager.AppSettings("INDIRIZZOVECCHIAPWNET")
            PWLoginStruct.TempPath = Server.MapPath("Temp")
            PWLoginStruct.MessaggiIstantaneiPath = Server.MapPath("MessaggiIstantanei")
            PWLoginStruct.IDLogin = ""
            PWLoginStruct.Utente = ""
            PWLoginStruct.Azienda = ""
            PWLoginStruct.AliasAzienda = ""
            PWLoginStruct.ValutaAzienda = ""
            PWLoginStruct.IVAAzienda = ""
            PWLoginStruct.Gruppo = ""
            PWLoginStruct.DBGlobalString = ""
            PWLoginStruct.DBAziendaString = ""
            PWLoginStruct.DBAzienda2String = ""
            PWLoginStruct.DBArchivioString = ""
            ' Default language for a fresh session; the dictionary load in Page_Load uses this
            ' field.
            PWLoginStruct.Lingua = "en"
            PWLoginStruct.EMail = ""
            PWLoginStruct.Stampante = ""
            PWLoginStruct.TimeOut = 0
            PWLoginStruct.Menu = ""
            PWLoginStruct.DocPath = ""
            PWLoginStruct.ImagePath = ""
            PWLoginStruct.TemplatePath = ""
            PWLoginStruct.SessionID = ""
            PWLoginStruct.ApplicazioneDelTab = ""
            Page.Session("PWLOGIN") = PWLoginStruct

            ' Clears slots 0 through 9 inclusive, ten history entries and ten index entries.
            For index As Integer = 0 To 9
                Page.Session("PWNAVIGATORHISTORY_" & CStr(index)) = Nothing
                Page.Session("PWNAVIGATORINDEX_" & CStr(index)) = Nothing
            Next
            ' Stored as the string "true", not as a Boolean.
            Session("SESSIONIINIZIALIZZATE") = "true"
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    ''' <summary>
    ''' Adds one stylesheet link for each .css file in "style", then for each one in "style/themes".
    ''' The extension check is lowercased, so ".CSS" matches too. A missing folder throws, and every
    ''' link not yet added is skipped.
    ''' </summary>
    Private Sub LoadStyle()
        Try
            Dim arrofiles() As String = IO.Directory.GetFiles(MapPath("style"))
            For index As Integer = 0 To arrofiles.GetUpperBound(0)
                Dim file As New FileInfo(arrofiles(index))
                If file.Extension.ToLower = ".css" Then
                    Dim css As New HtmlGenericControl("LINK")
                    css.Attributes.Add("type", "text/css")
                    css.Attributes.Add("rel", "stylesheet")
                    css.Attributes.Add("href", "style/" & file.Name)
                    Header.Controls.Add(css)
                End If
            Next

            ' Theme sheets are linked after the base sheets, so in the cascade their rules win
            ' over base rules of equal specificity.
            arrofiles = IO.Directory.GetFiles(MapPath("style/themes"))
            For index As Integer = 0 To arrofiles.GetUpperBound(0)
                Dim file As New FileInfo(arrofiles(index))
                If file.Extension.ToLower = ".css" Then
                    Dim css As New HtmlGenericControl("LINK")
                    css.Attributes.Add("type", "text/css")
                    css.Attributes.Add("rel", "stylesheet")
                    css.Attributes.Add("href", "style/themes/" & file.Name)
                    Header.Controls.Add(css)
                End If
            Next
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    ''' <summary>
    ''' Adds a script tag for each .js file in "Script". Among other things, these scripts must
    ''' provide the SetFocus function that StampaTabella calls.
    ''' </summary>
    Private Sub LoadScript()
        Try
            Dim arrofiles() As String = IO.Directory.GetFiles(MapPath("Script"))
            For index As Integer = 0 To arrofiles.GetUpperBound(0)
                Dim file As New FileInfo(arrofiles(index))
                If file.Extension.ToLower = ".js" Then
                    Dim js As New HtmlGenericControl("SCRIPT")
                    js.Attributes.Add("type", "text/javascript")
                    js.Attributes.Add("src", "Script/" & file.Name)
                    Header.Controls.Add(js)
                End If
            Next
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    ''' <summary>
    ''' Builds one full-width row, 200 pixels high. A 30% cell holds the icon div with class
    ''' "IconDiv PEGASO", and a 70% cell holds the message table. The table goes into
    ''' ContainerChiusura, followed by an inline focus script.
    ''' </summary>
    Private Sub StampaTabella()
        Try
            Dim TableReport As Table = New Table
            Dim TableRowReport As TableRow
            Dim TableCellReport As TableCell

            TableReport.CellSpacing = 0
            TableReport.CellPadding = 0
            TableReport.Width = Unit.Percentage(100)
            TableReport.Height = Unit.Pixel(200)
            TableRowReport = New TableRow
            TableRowReport.Height = Unit.Percentage(100)
            TableRowReport.VerticalAlign = VerticalAlign.Middle

            TableCellReport = New TableCell
            TableCellReport.Width = Unit.Percentage(30)
            TableCellReport.Height = Unit.Percentage(100)
            TableCellReport.HorizontalAlign = HorizontalAlign.Center
            TableCellReport.VerticalAlign = VerticalAlign.Middle
            Dim iconDiv As New HtmlGenericControl("DIV")
            iconDiv.Attributes.Add("Class", "IconDiv PEGASO")
            TableCellReport.Controls.Add(iconDiv)
            TableRowReport.Cells.Add(TableCellReport)

            TableCellReport = New TableCell
            TableCellReport.Width = Unit.Percentage(70)
            TableCellReport.Height = Unit.Percentage(100)
            TableCellReport.HorizontalAlign = HorizontalAlign.Center
            TableCellReport.VerticalAlign = VerticalAlign.Middle
            ' If the message builder failed and returned Nothing, adding it throws. The whole
            ' table is then left out, and the error is logged.
            TableCellReport.Controls.Add(StampaTabella_MessaggioChiusura)
            TableRowReport.Cells.Add(TableCellReport)
            TableReport.Rows.Add(TableRowReport)

            ContainerChiusura.Controls.Add(TableReport)

            ' Placed after the table so the button already exists in the markup when the inline
            ' script runs.
            Dim script As HtmlGenericControl = New HtmlGenericControl("SCRIPT")
            script.InnerHtml = "SetFocus('ButtonConfermaChiusura');"
            ContainerChiusura.Controls.Add(script)
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    ''' <summary>
    ''' Returns a three-row table: the localized closing message, an empty spacer row, and a
    ''' centered button. The button closes the browser window on the client; it does not post back.
    ''' Returns Nothing if anything fails.
    ''' </summary>
    Private Function StampaTabella_MessaggioChiusura() As Table
        Try
            Dim TableReport As Table = New Table
            Dim TableRowReport As TableRow
            Dim TableCellReport As TableCell
            Dim Button As HtmlInputButton

            TableReport.CellPadding = 1
            TableReport.CellSpacing = 1
            TableRowReport = New TableRow

            TableCellReport = New TableCell
            TableCellReport.CssClass = "LabelBlueBold"
            ' Falls back to the key as text. A dictionary without "messaggiochiusurapwnet" shows
            ' that word literally.
            If Language.ContainsKey("messaggiochiusurapwnet") Then
                TableCellReport.Text = Language.Item("messaggiochiusurapwnet")
            Else
                TableCellReport.Text = "messaggiochiusurapwnet"
            End If

            TableRowReport.Cells.Add(TableCellReport)
            TableReport.Rows.Add(TableRowReport)

            TableRowReport = New TableRow
            TableCellReport = New TableCell
            ' Non-breaking space so the empty spacer row still has height.
            TableCellReport.Text = "&nbsp;"
            TableRowReport.Cells.Add(TableCellReport)
            TableReport.Rows.Add(TableRowReport)

            TableRowReport = New TableRow
            TableCellReport = New TableCell
            TableCellReport.HorizontalAlign = HorizontalAlign.Center
            Button = New HtmlInputButton
            ' Fixed ID that the SetFocus script in StampaTabella targets.
            Button.ID = "ButtonConfermaChiusura"
            Button.Attributes.Add("class", "ButtonBlue")
            Button.Attributes.Add("onclick", "window.close();")
            ' Same fallback as the message. A missing "chiudi" entry labels the button "chiudi".
            If Language.ContainsKey("chiudi") Then
                Button.Value = Language.Item("chiudi")
            Else
                Button.Value = "chiudi"
            End If

            TableCellReport.Controls.Add(Button)
            TableRowReport.Cells.Add(TableCellReport)
            TableReport.Rows.Add(TableRowReport)
            Return TableReport
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            ' The caller must handle Nothing, which is returned after the error has been logged.
            Return Nothing
        End Try
    End Function

End Class
