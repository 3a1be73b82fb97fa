' Two ASP.NET server controls build popup windows for a background job: ResultWindow lists the
' job's outcome entries, and ProgressWindow shows its progress or its final state. Both take their
' settings through properties after construction and build everything in PreRender. There they
' load the WebWindow dictionary for the user's language, wrap their content in a WebWindow and add
' two KeyboardManager controls, one with the window ID and one with 'tool' plus the window ID. The
' close scripts pass those same two IDs to DeActivateActionKeyList and DeActivateFunctionKeyList,
' so the three must stay in step. ResultWindow groups entries by type into client-side toggles,
' while ProgressWindow turns a 'received-total' string into a percentage bar and can schedule an
' AJAX repost of the request to refresh itself.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data.Odbc
Imports System.Text.RegularExpressions
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions
Imports ControlliGrafici

''' <summary>
''' Popup listing a job's result entries (errors, warnings, info), with a count toggle per type and
''' optional buttons supplied by the caller through ButtonGenerator.
''' </summary>
Public Class ResultWindow
    Inherits Control

    ''' <summary>
    ''' Created from the login in the constructor; supplies the language dictionary, the admin check
    ''' used by GetInfoMessage, and error logging.
    ''' </summary>
    Private ReadOnly Utility As TelnoVan.TelnoVan
    Private ReadOnly Login As StrutturaLogin
    ''' <summary>
    ''' Filled in PreRender rather than in the constructor, so every Translate call on it (header
    ''' cells, row tooltips, toggle labels) must run after PreRender has loaded it.
    ''' </summary>
    Private Language As Dictionary(Of String, String)
    ''' <summary>
    ''' Caller-supplied dictionary, used only by GetInfoMessage to translate job codes and the
    ''' generic error messages.
    ''' </summary>
    Private ReadOnly LanguageApplicazione As Dictionary(Of String, String)
    Private ReadOnly ListaFunzioni As Dictionary(Of String, String)
    Private ReadOnly ContainerID As String
    Private ReadOnly ParentID As String
    Private ReadOnly CloneRequest As HttpRequest

#Region "Proprieta esposte"
    Private Altezza As Integer
    Private Larghezza As Integer
    Private TitleText As String
    Private ChiusuraScript As String
    Private Dettagli As String
    ''' <summary>
    ''' Must be set before PreRender; if it is Nothing, the Count check throws, the exception is
    ''' logged, and the window keeps only the details div, with no table and no buttons.
    ''' </summary>
    Private ListaJobResultInfo As List(Of jobResultInfo)
    ''' <summary>
    ''' Optional; when set, it is invoked once per render with flags that say whether errors or
    ''' warnings exist, and the buttons it returns go into a bottom bar.
    ''' </summary>
    Public ButtonGenerator As GeneraTasti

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

    Public Property OnCloseWindow As String
        Get
            Return ChiusuraScript
        End Get
        Set(value As String)
            ChiusuraScript = value
        End Set
    End Property

    ''' <summary>
    ''' Client script that closes this control's window: it deactivates the two key lists registered
    ''' in PreRender, then calls close on the element whose ID is this control's ID.
    ''' </summary>
    Public ReadOnly Property ButtonCloseUrl As String
        Get
            Return String.Format("DeActivateActionKeyList('{0}');DeActivateFunctionKeyList('tool{1}');$('", ID, ID) _
                   & ID & "').win.close();"
        End Get
    End Property

    Public Property Details As String
        Get
            Return Dettagli
        End Get
        Set(value As String)
            Dettagli = value
        End Set
    End Property

    Public Property JobResultInfo As List(Of jobResultInfo)
        Get
            Return ListaJobResultInfo
        End Get
        Set(value As List(Of jobResultInfo))
            ListaJobResultInfo = value
        End Set
    End Property
#End Region

#Region "Costruttori"
    ''' <summary>
    ''' Only stores its arguments; the default size is 450 by 306. ParentID is used only to build
    ''' the ScrollTable, and nothing is rendered until PreRender.
    ''' </summary>
    Public Sub New(LoginValue As StrutturaLogin, ListaFunzioniValue As Dictionary(Of String, String), _ParentID As String,
                   ID As String, _ContainerID As String, Request As HttpRequest, LanguageApp As Dictionary(Of String, String))
        Me.ID = ID
        ContainerID = _ContainerID
        ParentID = _ParentID
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
        CloneRequest = Request
        ListaFunzioni = ListaFunzioniValue
        Larghezza = 450
        Altezza = 306
        LanguageApplicazione = LanguageApp
    End Sub
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Building at PreRender means property values set after construction (title, size, details,
    ''' entries, generator) are all used. The window takes this control's ID, so the keyboard
    ''' managers and close scripts are keyed on it.
    ''' </summary>
    Private Sub ResultWindow_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        Language = Utility.GetDictionary(Login.Lingua, Page.Server.MapPath("Applications/WebWindow/Dictionary"), "application")
        Dim Window = New WebWindow(Login, ID, True, ContainerID) With {
            .Title = TitleText,
            .Width = Larghezza,
            .Height = Altezza
        }
        ' The key-list deactivation runs first, and the caller's OnCloseWindow script is appended
        ' after it.
        Window.OnCloseWindow = String.Format("DeActivateActionKeyList('{0}');DeActivateFunctionKeyList('tool{1}');", Window.ID, Window.ID) _
                & ChiusuraScript

        GeneraWindowRisultato_Tabella(Window)

        Controls.Add(Window)

        ' A Nothing action list is passed, cast so the overload taking KeyboardButtonsListAction
        ' is chosen; the next manager uses the Function list type with the 'tool' prefix.
        Dim GestoreTasti = New ControlliGrafici.KeyboardManager(Login, CType(Nothing, ControlliGrafici.KeyboardManager.KeyboardButtonsListAction), Window.ID)
        Controls.Add(GestoreTasti)

        Dim GestoreTastiTool = New ControlliGrafici.KeyboardManager(Login, CType(Nothing, ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction), String.Format("tool{0}", Window.ID))
        Controls.Add(GestoreTastiTool)
    End Sub
#End Region

#Region "Generazione finestra"
    ''' <summary>
    ''' Fills the window in this order: the details container, the type toggles, the scrolling
    ''' result table with its show/hide script, then the optional button bar. Every step shares
    ''' ListaTipoJobInfo, which holds the per-type counts.
    ''' </summary>
    Private Sub GeneraWindowRisultato_Tabella(ByRef Window As WebWindow)
        Dim Connessione = New OdbcConnection
        Try
            Connessione.ConnectionString = Login.DBString
            Connessione.Open()

            'Contenitore generale
            Dim DivContainer = New HtmlGenericControl("div") With {.ID = "ContainerDiv"}
            DivContainer.Attributes.Add("class", "result_win-container")
            Window.Controls.Add(DivContainer)

            Dim DivDetails = New System.Web.UI.HtmlControls.HtmlGenericControl("div")
            DivDetails.Attributes.Add("class", "result_win-details")
            ' Details is written as raw HTML. A blank or Nothing value becomes &nbsp; so the
            ' div is never empty.
            DivDetails.InnerHtml = If((If(Dettagli, "")).Trim <> "", (If(Dettagli, "")).Trim, "&nbsp;")
            DivContainer.Controls.Add(DivDetails)

            ' Holds the count for each type; it stays empty when there are no entries, which is
            ' why the button code checks ContainsKey before reading a count.
            Dim ListaTipoJobInfo As New Dictionary(Of jobResultType, Integer)
            If ListaJobResultInfo.Count > 0 Then

                ' This fixed order (Err, Warning, Info) sets the order in which the toggle buttons
                ' appear.
                For Each TipoErr As jobResultType In New List(Of jobResultType)({jobResultType.Err, jobResultType.Warning, jobResultType.Info})
                    ListaTipoJobInfo.Add(TipoErr, ListaJobResultInfo.Where(Function(r) r.Tipo = TipoErr).Count)
                Next

                Dim DivToggles As New HtmlGenericControl("div")
                DivToggles.Attributes.Add("class", "DivToggles")
                For Each TipoErr As jobResultType In ListaTipoJobInfo.Keys
                    ' A type with a zero count gets no toggle, so its rows, which start hidden,
                    ' cannot be shown.
                    If ListaTipoJobInfo(TipoErr) > 0 Then
                        DivToggles.Controls.Add(CreateButtonToggle(TipoErr, ListaTipoJobInfo(TipoErr)))
                    End If
                Next
                DivContainer.Controls.Add(DivToggles)

                ' Crea div scroll
                Dim DivScroll = New HtmlGenericControl("div") With {.ID = "divScroll"}
                ' The table ID is the window ID plus '_ScrollJobInfo', so result windows with
                ' different IDs do not clash.
                Dim TabellaScroll = New ScrollTable(Login, ParentID, Window.ID + "_ScrollJobInfo", 190, True, 0, True, False)
                DivScroll.Controls.Add(TabellaScroll)
                Window.Controls.Add(DivScroll)

                Dim TabellaHeader = New Table With {.CssClass = "CoolGrid"}
                'Crea riga dell'header
                Dim Riga = New TableRow With {.CssClass = "HeaderRow"}
                'Crea colonna Tipo
                Dim Colonna As TableCell = New TableHeaderCell With {
                    .Text = Language.Translate("tiporesult", ""),
                    .Width = Unit.Percentage(10)
                }
                Riga.Cells.Add(Colonna)
                'Crea colonna Codice
                Colonna = New TableHeaderCell With {
                    .Text = Language.Translate("codiceresult", ""),
                    .Width = Unit.Percentage(90)
                }
                Riga.Cells.Add(Colonna)
                'Aggiunge la riga alla tabella
                TabellaHeader.Rows.Add(Riga)
                TabellaScroll.Header = TabellaHeader

                Dim Tabella = New Table With {.CssClass = "CoolGridSmall"}
                For Each JobInfo In ListaJobResultInfo
                    ' Every row starts with 'hidden-row'; only the client script that reacts to
                    ' toggle clicks makes rows visible.
                    Riga = New TableRow With {.CssClass = "JobResultRow hidden-row"}
                    ' The enum is written as its numeric value; the toggle's data-target and the
                    ' script's selectors use the same number, and that is how rows are matched to
                    ' toggles.
                    Riga.Attributes.Add("type", JobInfo.Tipo)

                    Colonna = New TableCell With {
                        .Text = JobInfo.Tipo,
                        .Width = Unit.Percentage(10),
                        .HorizontalAlign = HorizontalAlign.Center
                    }
                    Dim LabelIcon As New HtmlInputButton
                    Select Case JobInfo.Tipo
                        Case jobResultType.Err
                            LabelIcon.Attributes.Add("class", "ButtonRedLight")
                        Case jobResultType.Info
                            LabelIcon.Attributes.Add("class", "ButtonGreenLight")
                        Case jobResultType.Warning
                            LabelIcon.Attributes.Add("class", "ButtonYellowLight")
                    End Select

                    ' Tooltip key is 'result_' plus the numeric type, so the dictionary needs one
                    ' entry per type value.
                    LabelIcon.Attributes.Add("title", Language.Translate("result_" & JobInfo.Tipo, ""))
                    Colonna.Controls.Add(LabelIcon)
                    Riga.Cells.Add(Colonna)

                    ' The text comes from GetInfoMessage and may contain HTML for admins; an empty
                    ' string is returned when building the message fails.
                    Colonna = New TableCell With {
                        .Text = GetInfoMessage(JobInfo),
                        .Width = Unit.Percentage(90)
                    }
                    Colonna.ToolTip = Colonna.Text
                    Riga.Cells.Add(Colonna)
                    Tabella.Rows.Add(Riga)
                Next

                TabellaScroll.Body = Tabella

                Dim ScriptDynamicLoad = New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
                ' Each ButtonToggle click flips its 'active' class, then adds or removes
                ' 'hidden-row' on every element whose type attribute equals the toggle's
                ' data-target, so rows show while their toggle is active.
                ScriptDynamicLoad.InnerHtml = "document.querySelectorAll('.ButtonToggle').forEach(div => { div.addEventListener('click', () => {   const targetType = div.dataset.target;   const rows = document.querySelectorAll(`[type=""${targetType}""]`);   const isActive = div.classList.toggle('active');   rows.forEach(row => {       row.classList.toggle('hidden-row', !isActive);   }); });});"
                ' These appended clicks choose what is visible at first: errors and warnings are
                ' shown when present, and info only when neither exists. Example: 2 errors, 0
                ' warnings, 5 info gives a click on the error toggle only, so just the 2 error
                ' rows are visible.
                If ListaTipoJobInfo.Item(jobResultType.Err) > 0 Then
                    ScriptDynamicLoad.InnerHtml += String.Format(" j(`.ButtonToggle[data-target=""{0}""]`).click();", CInt(jobResultType.Err))
                End If
                If ListaTipoJobInfo.Item(jobResultType.Warning) > 0 Then
                    ScriptDynamicLoad.InnerHtml += String.Format(" j(`.ButtonToggle[data-target=""{0}""]`).click();", CInt(jobResultType.Warning))
                End If
                If ListaTipoJobInfo.Item(jobResultType.Info) > 0 AndAlso (ListaTipoJobInfo.Item(jobResultType.Err) + ListaTipoJobInfo.Item(jobResultType.Warning)) = 0 Then
                    ScriptDynamicLoad.InnerHtml += String.Format(" j(`.ButtonToggle[data-target=""{0}""]`).click();", CInt(jobResultType.Info))
                End If

                ' The script goes into the window after the toggles and the scroll table, so
                ' it is placed after them in render order.
                Window.Controls.Add(ScriptDynamicLoad)
            End If

            'Gestione Bottoni
            If Not ButtonGenerator Is Nothing Then
                ' Grows the window by 43 pixels to fit the button bar; Window was sized from
                ' Altezza in PreRender, so the extra height applies to this render only.
                Window.Height += 43
                Dim DivButtons = New HtmlGenericControl("div")
                DivButtons.Attributes.Add("class", "result_win-buttons")

                ' With an empty result list the dictionary has no keys, so both flags are False
                ' rather than throwing.
                Dim Tasti = ButtonGenerator.Invoke(ListaTipoJobInfo.ContainsKey(jobResultType.Err) AndAlso ListaTipoJobInfo.Item(jobResultType.Err) > 0,
                                                   ListaTipoJobInfo.ContainsKey(jobResultType.Warning) AndAlso ListaTipoJobInfo.Item(jobResultType.Warning) > 0)
                For Each Tasto In Tasti
                    DivButtons.Controls.Add(Tasto)
                Next

                Window.Controls.Add(DivButtons)
            End If

            Connessione.Close()

        Catch ex As Exception
            ' Any failure is logged and not rethrown; controls already added to the window stay,
            ' so the window still renders, only partly filled.
            Utility.LogRecord(ex, Login.Utente)

        Finally
            ' Runs on both the success and the failure path, so the connection is closed whether
            ' or not Close was reached above.
            If Connessione.State <> ConnectionState.Closed Then
                Connessione.Close()
            End If

        End Try
    End Sub

    ''' <summary>
    ''' Builds one toggle: a div carrying the type in data-target, a coloured icon button and a
    ''' label 'translation (count)', e.g. '... (3)' for three entries. Returns Nothing if building
    ''' fails.
    ''' </summary>
    Private Function CreateButtonToggle(TargetType As jobResultType, Count As Integer) As HtmlGenericControl
        Try
            Dim result As New HtmlGenericControl("div")
            result.Attributes.Add("class", "ButtonToggle")
            ' Written as the enum's numeric value, which must match the rows' type attribute and
            ' the selectors in the script.
            result.Attributes.Add("data-target", TargetType)

            Dim IconButton As New HtmlInputButton
            Select Case TargetType
                Case jobResultType.Err
                    IconButton.Attributes.Add("class", "ButtonRedLight")
                Case jobResultType.Info
                    IconButton.Attributes.Add("class", "ButtonGreenLight")
                Case jobResultType.Warning
                    IconButton.Attributes.Add("class", "ButtonYellowLight")
            End Select
            result.Controls.Add(IconButton)
            ' The label key is 'resultbuttontoggle_' plus the numeric type; a missing key falls
            ' back to the empty default given to Translate.
            result.Controls.Add(New Label With {.Text = Language.Translate("resultbuttontoggle_" & TargetType, "") & " (" & Count & ")"})

            Return result
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Turns one entry into display text. Fixed-class codes are translated, with %Name%
    ''' placeholders filled from the entry's parameters; other codes show raw details to admins and
    ''' a generic message to everyone else. Returns an empty string on any exception, including a
    ''' failed deserialisation.
    ''' </summary>
    Private Function GetInfoMessage(JobResult As jobResultInfo) As String
        Try
            Dim result As String = ""
            ' Parametri holds the serialised parameter list; each item's Name fills a %Name%
            ' placeholder and its Value is the text put in its place.
            Dim Param = TelnoVan.EXEParamHelper.EXEParamHelper.Deserialize(Of List(Of TelnoVan.Exceptions.JobInfoParam))(JobResult.Parametri)
            If JobResult.Livello = jobResultLevel.ClassiFissate Then 'CLASSE
                result = LanguageApplicazione.Translate(JobResult.Codice, "")
                For Each p In Param
                    result = result.Replace(String.Format("%{0}%", p.Name), p.Value)
                Next

                If Utility.IsAdmin Then
                    ' Admins see the raw code in bold on a line above the translated text.
                    result = "CODE: <span class='BoldCell'>" & JobResult.Codice & "</span><br/>" & result
                End If
            Else    'APPLICAZIONE
                If Utility.IsAdmin Then
                    ' Admins get the code followed by every parameter as 'Name: Value'.
                    result = JobResult.Codice

                    If Param.Count > 0 Then
                        result &= " ("
                        For Each p In Param
                            result &= p.Name & ": " & p.Value & "; "
                        Next
                        ' Example: code X with A=1 and B=2 builds 'X (A: 1; B: 2; ', trimming
                        ' gives 'X (A: 1; B: 2', and the bracket completes 'X (A: 1; B: 2)'.
                        result = result.TrimEnd.TrimEnd(";"c) & ")"
                    End If
                Else
                    ' Non-admins get a generic message with placeholders. If any %placeholder% in
                    ' it has no parameter of the same name, the plain generic error is used
                    ' instead, so no unfilled placeholder is shown.
                    result = LanguageApplicazione.Translate("er_genericerror_param", "")
                    'INSERISCE NEL MESSAGGIO GLI ERRORI
                    'CONTROLLO PER PARAMETRI NON PASSATI, NEL CASO GENERA UN ERRORE GENERICO
                    If (From m As Match In Regex.Matches(result, "%([^%]+)%") Where Not Param.Any(Function(p) p.Name = m.Groups(1).Value)).Any Then
                        result = LanguageApplicazione.Translate("er_genericerror", "")
                    Else
                        For Each p In Param
                            result = result.Replace(String.Format("%{0}%", p.Name), p.Value)
                        Next
                    End If
                End If
            End If

            Return result

        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Signature for ButtonGenerator: it receives whether errors and whether warnings are present,
    ''' and returns the buttons to render in the bottom bar.
    ''' </summary>
    Public Delegate Function GeneraTasti(PresentiErrori As Boolean, PresentiWarning As Boolean) As List(Of HtmlInputButton)

#End Region

End Class

''' <summary>
''' Popup for a running job: it shows an icon and a progress bar while the job is queued or running,
''' and a message window or a caller callback once it is done, failed, locked or not found.
''' </summary>
Public Class ProgressWindow
    Inherits Control

#Region "Private Variables"
    Private Utility As TelnoVan.TelnoVan
    Private Login As StrutturaLogin
    Private Language As Dictionary(Of String, String)
    Private LanguageApplicazione As Dictionary(Of String, String)
    Private ListaFunzioni As Dictionary(Of String, String)
    Private ContainerID As String
#End Region

#Region "Public Properties"
    Private Altezza As Integer
    Private Larghezza As Integer
    Private TitleText As String
    Private ChiusuraScript As String
    Private Avanzamento As String
    Private Dettagli As String
    Private TipoIcona As IconType
    Private StatoJob As jobsState
    ''' <summary>
    ''' Left at zero unless set, and a zero interval schedules no reload.
    ''' </summary>
    Private RicaricaIntervallo As TimeSpan
    Private ColoreIcona As String
    ''' <summary>
    ''' Request that the reload script reposts through Utility.CloneHttpRequest to refresh this
    ''' window.
    ''' </summary>
    Private CloneRequest As HttpRequest

    ''' <summary>
    ''' Optional callbacks that receive this control; when set, each one replaces the default
    ''' message window for the completed, error and lock states.
    ''' </summary>
    Public OnError As Action(Of System.Web.UI.Control)
    Public OnLock As Action(Of System.Web.UI.Control)
    Public OnComplete As Action(Of System.Web.UI.Control)

    '------------------------------------
    'FINESTRA AVANZAMENTO       
    '------------------------------------
    Public Enum IconType
        ''' <summary>
        ''' Selects the icon's CSS class suffix: Generic gives 'Process', Upload gives 'Upload',
        ''' Download gives 'Download'.
        ''' </summary>
        Generic = 0
        Upload = 1
        Download = 2
    End Enum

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

    Public Property OnCloseWindow As String
        Get
            Return ChiusuraScript
        End Get
        Set(value As String)
            ChiusuraScript = value
        End Set
    End Property

    ''' <summary>
    ''' Expected as 'received-total', e.g. '30-120'; a value without a dash counts as zero progress.
    ''' </summary>
    Public Property Progress As String
        Get
            Return Avanzamento
        End Get
        Set(value As String)
            Avanzamento = value
        End Set
    End Property

    Public Property Details As String
        Get
            Return Dettagli
        End Get
        Set(value As String)
            Dettagli = value
        End Set
    End Property

    Public Property JobState As jobsState
        Get
            Return StatoJob
        End Get
        Set(value As jobsState)
            StatoJob = value
        End Set
    End Property

    Public Property Icon As IconType
        Get
            Return TipoIcona
        End Get
        Set(value As IconType)
            TipoIcona = value
        End Set
    End Property

    Public Property ReloadInterval As TimeSpan
        Get
            Return RicaricaIntervallo
        End Get
        Set(value As TimeSpan)
            RicaricaIntervallo = value
        End Set
    End Property

    Public Property IconColor As String
        Get
            Return ColoreIcona
        End Get
        Set(value As String)
            ColoreIcona = value
        End Set
    End Property
#End Region

#Region "Costruttori"
    ''' <summary>
    ''' Default size is 450 by 130, the icon defaults to Generic, and the icon colour is taken from
    ''' the login's ColoreArgomento.
    ''' </summary>
    Public Sub New(LoginValue As StrutturaLogin, ListaFunzioniValue As Dictionary(Of String, String), ID As String, _ContainerID As String, Request As HttpRequest, LanguageApp As Dictionary(Of String, String))
        Me.ID = ID
        ContainerID = _ContainerID
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
        CloneRequest = Request
        ListaFunzioni = ListaFunzioniValue
        Larghezza = 450
        Altezza = 130
        TipoIcona = IconType.Generic
        ColoreIcona = Login.ColoreArgomento
        LanguageApplicazione = LanguageApp 'language applicazione
    End Sub
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Chooses the output from JobState: a progress window for queued or running jobs, and a
    ''' PWWindow message or a callback for the other states. A state not listed adds nothing.
    ''' </summary>
    Private Sub ProgressWindow_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        Language = Utility.GetDictionary(Login.Lingua, Page.Server.MapPath("Applications/WebWindow/Dictionary"), "application")

        Select Case StatoJob
            Case jobsState.NonTrovato
                ' Job not found: shows the 'er_jobmonitor' message from the WebWindow dictionary.
                Controls.Add(New PWWindow(Login, Language, ListaFunzioni, "er_jobmonitor", CloneRequest, "", "", "", "", "", ""))

            Case jobsState.InElaborazione, jobsState.InCoda
                ' The window ID is fixed, unlike ResultWindow's; the keyboard managers and the
                ' close script below all use 'windowavanzamento'.
                Dim Window = New WebWindow(Login, "windowavanzamento", True, ContainerID) With {
                    .Title = TitleText,
                    .Width = Larghezza,
                    .Height = Altezza,
                    .OnCloseWindow = "DeActivateActionKeyList('windowavanzamento');DeActivateFunctionKeyList('toolwindowavanzamento');"
                }

                GeneraWindowAvanzamento_Tabella(Window)

                Controls.Add(Window)

                Dim GestoreTasti = New ControlliGrafici.KeyboardManager(Login, CType(Nothing, ControlliGrafici.KeyboardManager.KeyboardButtonsListAction), "windowavanzamento")
                Controls.Add(GestoreTasti)

                Dim GestoreTastiTool = New ControlliGrafici.KeyboardManager(Login, CType(Nothing, ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction), "toolwindowavanzamento")
                Controls.Add(GestoreTastiTool)

                ' Ricarica della finestra
                If ReloadInterval <> TimeSpan.MinValue AndAlso ReloadInterval.TotalMilliseconds > 0 Then
                    ' Schedules one AJAX POST of the cloned request into ContainerID after the
                    ' interval; the response renders a fresh window, which schedules the next
                    ' reload while the job is still queued or running.
                    Dim ScriptDynamicLoad = New System.Web.UI.HtmlControls.HtmlGenericControl("script")
                    ScriptDynamicLoad.InnerHtml +=
                        "setTimeout(""AjaxExecute('" & Utility.CloneHttpRequest(CloneRequest, Nothing) & "','" & ContainerID & "','POST','windowavanzamento',false);"","
                    ' The delay is the interval in milliseconds, e.g. a 2-second interval writes
                    ' 2000.
                    ScriptDynamicLoad.InnerHtml += ReloadInterval.TotalMilliseconds & ")"
                    Controls.Add(ScriptDynamicLoad)
                End If

            Case jobsState.Completato
                If OnComplete IsNot Nothing Then
                    OnComplete.Invoke(Me)
                Else
                    Controls.Add(New PWWindow(Login, Language, ListaFunzioni, "ok_processocompletato", CloneRequest, "", "", "", "", "", ""))
                End If

            Case jobsState.InErrore
                If OnError IsNot Nothing Then
                    OnError.Invoke(Me)
                Else
                    ' Error message: Details is passed in the slot that the other states fill with
                    ' a dictionary key, using the application dictionary when it is set and the
                    ' WebWindow one otherwise.
                    Controls.Add(New PWWindow(Login, If(LanguageApplicazione, Language), ListaFunzioni, Details, CloneRequest, "", "", "", "", "", ""))
                End If

            Case jobsState.SemaforoOccupato
                If OnLock IsNot Nothing Then
                    OnLock.Invoke(Me)
                Else
                    Controls.Add(New PWWindow(Login, Language, ListaFunzioni, "at_semaforooccupato", CloneRequest, "", "", "", "", "", ""))
                End If
        End Select
    End Sub
#End Region

#Region "Generazione finestra"

#Region "Avanzamento"
    ''' <summary>
    ''' Builds the icon column and the details-plus-progress column inside a container as tall as
    ''' the window; if building throws, the error is logged and the window is left without the
    ''' container.
    ''' </summary>
    Private Sub GeneraWindowAvanzamento_Tabella(ByRef Window As WebWindow)
        Try
            'Contenitore generale
            Dim DivContainer = New HtmlGenericControl("div")
            DivContainer.Style.Add("height", Altezza & "px")
            DivContainer.Attributes.Add("class", "progress_win-container")

            'Icona
            Dim DivIcon = New HtmlGenericControl("div")
            DivIcon.Attributes.Add("class", "progress_win-icon")

            Dim DivSvgIcon = New HtmlGenericControl("div")
            ' This local shares its name with the enum, which is why the cases below name the enum
            ' as ProgressWindow.IconType.
            Dim IconType As String = "Process"
            Select Case TipoIcona
                Case ProgressWindow.IconType.Generic
                    IconType = "Process"
                Case ProgressWindow.IconType.Upload
                    IconType = "Upload"
                Case ProgressWindow.IconType.Download
                    IconType = "Download"
            End Select
            DivSvgIcon.Attributes.Add("class", "progress_win-icon-svg progress_win-svg-" & IconType)
            ' A colour accepted by IsValidHexColor is used, with '#' added when missing, and is
            ' stored back in the field; anything else, including an empty value, gives black.
            If (If(ColoreIcona, "")).Trim <> "" AndAlso Utility.IsValidHexColor((If(ColoreIcona, "")).Trim) Then
                If Not ColoreIcona.StartsWith("#") Then ColoreIcona = "#" & ColoreIcona
                DivSvgIcon.Style.Add("background-color", (If(ColoreIcona, "")).Trim)
            Else
                DivSvgIcon.Style.Add("background-color", "#000")
            End If
            DivIcon.Controls.Add(DivSvgIcon)
            DivContainer.Controls.Add(DivIcon)

            Dim DivInfoProgressBar = New HtmlGenericControl("div")
            DivInfoProgressBar.Attributes.Add("class", "progress_win-info")

            Dim DivDetails = New HtmlGenericControl("div")
            DivDetails.InnerHtml = If((If(Dettagli, "")).Trim <> "", (If(Dettagli, "")).Trim, "&nbsp;")
            DivInfoProgressBar.Controls.Add(DivDetails)

            Dim DivProgress = New HtmlGenericControl("div")
            DivProgress.Attributes.Add("class", "progress_win-progress")

            Dim percentuale = 0.0
            ' Only the first two dash-separated parts are read; a part that is not a number throws
            ' and ends up in the catch below.
            If (If(Avanzamento, "")).Trim.Split("-"c).Count > 1 Then
                Dim TotaleRicevuto As Integer = CType((If(Avanzamento, "")).Trim.Split("-"c)(0), Integer)
                Dim Totale As Integer = CType((If(Avanzamento, "")).Trim.Split("-"c)(1), Integer)

                ' Example: '30-120' gives 30*100/120 = 25; a received or total of zero keeps the
                ' percentage at 0.
                If TotaleRicevuto > 0 AndAlso Totale > 0 Then percentuale = (TotaleRicevuto * 100) / Totale
            End If

            ' The rounded percentage sets how much of the bar's background fills, e.g. 25%.
            DivProgress.Style.Add("background-size", Integer.Parse(Math.Round(percentuale, 0)) & "%")
            ' At zero, the bar shows the 'inizializzazione' translation, or 'INIZIALIZZAZIONE'
            ' when the dictionary lacks that key; otherwise it shows the rounded percentage.
            If percentuale = 0.0 Then
                DivProgress.Attributes.Add("value", If(Language.ContainsKey("inizializzazione"), Language("inizializzazione"), "INIZIALIZZAZIONE"))
            Else
                DivProgress.Attributes.Add("value", Integer.Parse(Math.Round(percentuale, 0)) & "%")
            End If
            DivInfoProgressBar.Controls.Add(DivProgress)

            DivContainer.Controls.Add(DivInfoProgressBar)
            Window.Controls.Add(DivContainer)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

#End Region
End Class
